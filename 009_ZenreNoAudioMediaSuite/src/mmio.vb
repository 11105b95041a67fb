Imports System.ComponentModel
Imports System.Runtime.InteropServices
Imports VelroTo.Common

Public NotInheritable Class mmio
    ''' <summary>
    ''' The field order must match the native chunk-info structure, because it is passed ByRef
    ''' to mmioDescend and filled in by it.
    ''' </summary>
    Public Structure MMCKINFO
        Public ckid As Integer '4 char code identifying the chunk e.g. "RIFF" or "fmt " returned
        Public ckSize As Integer ' size in bytes of chunk
        Public fccType As Integer 'sub type
        ' or list type of chunk in the case of a RIFF or LIST chunk
        Public dwDataOffset As Integer ' offset in file of start of chunk data
        ' NOT the offset of the id or size fields
        Public dwFlags As Integer ' MMIO_DIRTY, others
    End Structure

    Public Enum MMIOERROR
        ''' <summary>
        ''' Error codes are offsets from MMIOERR_BASE (256). For example, MMIOERR_CHUNKNOTFOUND
        ''' is 265.
        ''' </summary>
        MMIOERR_FILENOTFOUND = MMIOERR_BASE + 1
        MMIOERR_OUTOFMEMORY = MMIOERR_BASE + 2
        MMIOERR_CANNOTOPEN = MMIOERR_BASE + 3
        MMIOERR_CANNOTCLOSE = MMIOERR_BASE + 4
        MMIOERR_CANNOTREAD = MMIOERR_BASE + 5
        MMIOERR_CANNOTWRITE = MMIOERR_BASE + 6
        MMIOERR_CANNOTSEEK = MMIOERR_BASE + 7
        MMIOERR_CANNOTEXPAND = MMIOERR_BASE + 8
        MMIOERR_CHUNKNOTFOUND = MMIOERR_BASE + 9
        MMIOERR_UNBUFFERED = MMIOERR_BASE + 10
        MMIOERR_PATHNOTFOUND = MMIOERR_BASE + 11
        MMIOERR_ACCESSDENIED = MMIOERR_BASE + 12
        MMIOERR_SHARINGVIOLATION = MMIOERR_BASE + 13
        MMIOERR_NETWORKERROR = MMIOERR_BASE + 14
        MMIOERR_TOOMANYOPENFILES = MMIOERR_BASE + 15
        MMIOERR_INVALIDFILE = MMIOERR_BASE + 16
    End Enum

    Public Enum MMIO_FIND
        MMIO_FINDCHUNK = &H10
        MMIO_FINDRIFF = &H20
        MMIO_FINDLIST = &H40
    End Enum

    Public Enum SEEK
        SEEK_SET = 0
        SEEK_CUR = 1
        SEEK_END = 2
    End Enum

    <Flags()> _
    Public Enum MMSYSERR
        MMSYSERR_NOERROR = 0
        MMSYSERR_ERROR = 1
        MMSYSERR_BADDEVICEID = 2
        MMSYSERR_NOTENABLED = 3
        MMSYSERR_ALLOCATED = 4
        MMSYSERR_INVALHANDLE = 5
        MMSYSERR_NODRIVER = 6
        MMSYSERR_NOMEM = 7
        MMSYSERR_NOTSUPPORTED = 8
        MMSYSERR_BADERRNUM = 9
        MMSYSERR_INVALFLAG = 10
        MMSYSERR_INVALPARAM = 11
        MMSYSERR_HANDLEBUSY = 12
        MMSYSERR_INVALIDALIAS = 13
        MMSYSERR_LASTERROR = 13
    End Enum

    Public Enum MM_WOM As Short
        MM_WOM_DONE = 957
        MM_WOM_CLOSE = 956
        MM_WOM_OPEN = 955
    End Enum

    ' waveform audio error return values
    Private Const WAVERR_BASE As Integer = 32
    ''' <summary>
    ''' Wave error codes start at 32. WAVERR_SYNC and WAVERR_LASTERROR share the value 35.
    ''' </summary>
    Public Const WAVERR_BADFORMAT As Integer = WAVERR_BASE + 0
    ' unsupported wave format
    Public Const WAVERR_LASTERROR As Integer = WAVERR_BASE + 3
    ' last error in range
    Public Const WAVERR_STILLPLAYING As Integer = WAVERR_BASE + 1
    ' still something playing
    Public Const WAVERR_SYNC As Integer = WAVERR_BASE + 3
    ' device is synchronous
    Public Const WAVERR_UNPREPARED As Integer = WAVERR_BASE + 2
    ' header not prepared

    ' MMIO open file flags
    Public Const MMIO_READ As Integer = &H0
    ' open file for reading only
    Public Const MMIO_WRITE As Integer = &H1
    ' open file for writing only
    Public Const MMIO_READWRITE As Integer = &H2
    ' Open file for reading and writing
    Public Const MMIO_CREATE As Integer = &H1000
    ' create and truncate file

    Public Const MMIO_ALLOCBUF As Integer = &H10000
    ' Read/write buffer is allocated

    ' Call back function defines
    Public Const CALLBACK_WINDOW As Integer = &H10000 '      /* dwCallback is a HWND */
    ''' <summary>
    ''' Callback flags and MMIO open flags belong to different APIs, so CALLBACK_WINDOW and
    ''' MMIO_ALLOCBUF can share the value &amp;H10000.
    ''' </summary>
    Public Const CALLBACK_FUNCTION As Integer = &H30000 ' /* dwCallback is a FARPROC       */


    ' MMIO chunk flags
    Public Const MMIO_CREATERIFF As Integer = &H20

    ''' <summary>
    ''' Zero means success and is compared against the MMIOERROR results from mmioDescend.
    ''' </summary>
    Public Const MMSYSERR_NOERROR As Integer = 0


    Private Const MMIOERR_BASE As Integer = 256
    Private Const MMSYSERR_BASE As Short = 0

    ''' <summary>
    ''' The private constructor keeps this holder of constants and structures from being
    ''' instantiated.
    ''' </summary>
    Private Sub New()

    End Sub

    <StructLayout(LayoutKind.Sequential)> _
    Public Structure WAVEFORMATEX
        ''' <summary>
        ''' The field order and widths must match the native WAVEFORMATEX, because mmioRead
        ''' fills this structure directly.
        ''' </summary>
        Public wFormatTag As Short
        Public nChannels As Short
        Public nSamplesPerSec As Integer
        Public nAvgBytesPerSec As Integer
        Public nBlockAlign As Short
        Public wBitsPerSample As Short
        Public cbSize As Short
    End Structure


    <StructLayout(LayoutKind.Sequential)> _
    Public Structure WAVEHDR
        Public lpData As IntPtr ' pointer to locked data buffer (lpData) 
        Public dwBufferLength As Integer '   length of data buffer (dwBufferLength) 
        Public dwBytesRecorded As Integer '  used for input only (dwBytesRecorded) 
        Public dwUser As Integer '   for client's use (dwUser) 
        Public dwFlags As Integer '   assorted flags (dwFlags) 
        Public dwLoops As Integer '   loop control counter (dwLoops) 
        Public lpNext As IntPtr ' PWaveHdr, reserved for driver (lpNext) 
        Public Reserved As Integer '      reserved for driver (reserved) 
    End Structure

    Public Delegate Sub WaveDelegate(ByVal hwo As IntPtr, ByVal uMsg As mmio.MM_WOM, ByVal dwInstance As Integer, ByRef wavhdr As mmio.WAVEHDR, ByVal dwParam2 As Integer)

    <System.Runtime.InteropServices.StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Ansi)> _
    Public Structure mmioinfo

        ' general fields
        Public dwFlags As Integer
        Public fccIOProc As Integer
        Public pIOProc As Integer ' pointer to function
        Public wErrorRet As Integer
        Public htask As Integer

        ' fields maintained by MMIO functions during buffered I/O
        Public cchBuffer As Integer
        Public pchBuffer As String
        Public pchNext As String
        Public pchEndRead As String
        Public pchEndWrite As String
        Public lBufOffset As Integer
        Public lDiskOffset As Integer

        ' fields maintained by MMIO functions during DOS file I/O
        <System.Runtime.InteropServices.MarshalAs(UnmanagedType.ByValArray, SizeConst:=4)> _
        Public adwInfo() As Integer

        ' other fields maintained by MMIO
        Public dwReserved1 As Integer
        Public dwReserved2 As Integer
        Public hmmio As Integer ' handle to the open Mmio

    End Structure
End Class

''' <summary>
''' Managed stand-ins for winmm's mmio functions, which Mono does not have, with the same
''' signatures: a handle is a number standing for an open file stream, and RIFF chunks are found,
''' created and closed as mmio does.
''' </summary>
Friend NotInheritable Class SafeNativeMethods
    Private Const MMIO_DIRTY As Integer = &H10000000
    Private Shared _Files As New Dictionary(Of IntPtr, IO.FileStream)
    Private Shared _NextHandle As Integer

    Private Shared Function GetFile(ByVal hmmio As IntPtr) As IO.FileStream
        SyncLock _Files
            Return _Files(hmmio)
        End SyncLock
    End Function

    Public Shared Function mmioOpen(ByRef szFileName As String, ByRef lpmmioinfo As mmio.mmioinfo, ByVal dwOpenFlags As Integer) As IntPtr
        Try
            Dim stream As IO.FileStream
            If (dwOpenFlags And mmio.MMIO_CREATE) <> 0 Then
                stream = New IO.FileStream(szFileName, IO.FileMode.Create, IO.FileAccess.ReadWrite)
            ElseIf (dwOpenFlags And (mmio.MMIO_WRITE Or mmio.MMIO_READWRITE)) <> 0 Then
                stream = New IO.FileStream(szFileName, IO.FileMode.Open, IO.FileAccess.ReadWrite)
            Else
                stream = New IO.FileStream(szFileName, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.ReadWrite)
            End If
            SyncLock _Files
                _NextHandle += 1
                _Files.Add(New IntPtr(_NextHandle), stream)
                Return New IntPtr(_NextHandle)
            End SyncLock
        Catch ex As Exception
            Return IntPtr.Zero
        End Try
    End Function

    Public Shared Function mmioClose(ByVal hmmio As IntPtr, ByVal uFlags As Integer) As Integer
        Dim stream As IO.FileStream = Nothing
        SyncLock _Files
            If Not _Files.TryGetValue(hmmio, stream) Then Return mmio.MMSYSERR.MMSYSERR_INVALHANDLE
            _Files.Remove(hmmio)
        End SyncLock
        stream.Dispose()
        Return 0
    End Function

    Public Shared Function mmioDescend(ByVal hmmio As IntPtr, ByRef lpck As mmio.MMCKINFO, ByRef lpckParent As mmio.MMCKINFO, ByVal uFlags As mmio.MMIO_FIND) As mmio.MMIOERROR
        Return Descend(GetFile(hmmio), lpck, lpckParent.dwDataOffset + lpckParent.ckSize, uFlags)
    End Function

    Public Shared Function mmioDescendParent(ByVal hmmio As IntPtr, ByRef lpck As mmio.MMCKINFO, ByVal x As Integer, ByVal uFlags As mmio.MMIO_FIND) As mmio.MMIOERROR
        Dim stream As IO.FileStream = GetFile(hmmio)
        Return Descend(stream, lpck, stream.Length, uFlags)
    End Function

    ''' <summary>
    ''' Reads chunk headers from the current position up to the end given, stops at the one asked
    ''' for and leaves the file at its data (after the form type of a RIFF or LIST chunk).
    ''' </summary>
    Private Shared Function Descend(ByVal stream As IO.FileStream, ByRef lpck As mmio.MMCKINFO, ByVal parentEnd As Long, ByVal uFlags As mmio.MMIO_FIND) As mmio.MMIOERROR
        Dim reader As New IO.BinaryReader(stream)
        While stream.Position + 8 <= parentEnd
            Dim ckid As Integer = reader.ReadInt32()
            Dim ckSize As Integer = reader.ReadInt32()
            Dim dataOffset As Long = stream.Position
            Dim fccType As Integer = 0
            Dim listChunk As Boolean = ckid = mmioStringToFOURCC("RIFF", 0) OrElse ckid = mmioStringToFOURCC("LIST", 0)
            If listChunk AndAlso ckSize >= 4 Then fccType = reader.ReadInt32()
            Dim found As Boolean
            Select Case uFlags
                Case mmio.MMIO_FIND.MMIO_FINDRIFF
                    found = ckid = mmioStringToFOURCC("RIFF", 0) AndAlso fccType = lpck.fccType
                Case mmio.MMIO_FIND.MMIO_FINDLIST
                    found = ckid = mmioStringToFOURCC("LIST", 0) AndAlso fccType = lpck.fccType
                Case Else
                    found = ckid = lpck.ckid
            End Select
            If found Then
                lpck.ckid = ckid
                lpck.ckSize = ckSize
                lpck.fccType = fccType
                lpck.dwDataOffset = CInt(dataOffset)
                lpck.dwFlags = 0
                If listChunk AndAlso uFlags = mmio.MMIO_FIND.MMIO_FINDCHUNK Then stream.Position = dataOffset
                Return 0
            End If
            ' Chunks are word aligned, so an odd size is followed by a pad byte.
            stream.Position = dataOffset + ckSize + (ckSize And 1)
        End While
        Return mmio.MMIOERROR.MMIOERR_CHUNKNOTFOUND
    End Function

    ''' <summary>
    ''' Four characters, padded with spaces, packed low byte first: "fmt" gives "fmt ".
    ''' </summary>
    Public Shared Function mmioStringToFOURCC(ByRef sz As String, ByVal uFlags As Integer) As Integer
        Dim text As String = sz.PadRight(4).Substring(0, 4)
        Return AscW(text(0)) Or (AscW(text(1)) << 8) Or (AscW(text(2)) << 16) Or (AscW(text(3)) << 24)
    End Function

    Public Shared Function mmioReadFmt(ByVal hmmio As IntPtr, ByRef pch As mmio.WAVEFORMATEX, ByVal cch As Integer) As Integer
        Dim bytes(Marshal.SizeOf(pch) - 1) As Byte
        Dim count As Integer = GetFile(hmmio).Read(bytes, 0, Math.Min(cch, bytes.Length))
        Dim handle As GCHandle = GCHandle.Alloc(bytes, GCHandleType.Pinned)
        Try
            pch = CType(Marshal.PtrToStructure(handle.AddrOfPinnedObject(), GetType(mmio.WAVEFORMATEX)), mmio.WAVEFORMATEX)
        Finally
            handle.Free()
        End Try
        Return count
    End Function

    Public Shared Function mmioRead(ByVal hmmio As IntPtr, ByVal pch As IntPtr, ByVal cch As Integer) As Integer
        Dim bytes(cch - 1) As Byte
        Dim count As Integer = GetFile(hmmio).Read(bytes, 0, cch)
        Marshal.Copy(bytes, 0, pch, count)
        Return count
    End Function

    ''' <summary>
    ''' Moves past the end of the chunk, first writing its size when it was created here.
    ''' </summary>
    Public Shared Function mmioAscend(ByVal hmmio As IntPtr, ByRef lpck As mmio.MMCKINFO, ByVal uFlags As UInteger) As mmio.MMIOERROR
        Dim stream As IO.FileStream = GetFile(hmmio)
        If (lpck.dwFlags And MMIO_DIRTY) <> 0 Then
            lpck.ckSize = CInt(stream.Position - lpck.dwDataOffset)
            Dim endPosition As Long = stream.Position
            stream.Position = lpck.dwDataOffset - 4
            stream.Write(BitConverter.GetBytes(lpck.ckSize), 0, 4)
            stream.Position = endPosition
            If (lpck.ckSize And 1) <> 0 Then stream.WriteByte(0)
            lpck.dwFlags = lpck.dwFlags And Not MMIO_DIRTY
        Else
            stream.Position = lpck.dwDataOffset + lpck.ckSize + (lpck.ckSize And 1)
        End If
        Return 0
    End Function

    Public Shared Function mmioSeek(ByVal hmmio As IntPtr, ByVal lOffset As Integer, ByVal iOrigin As mmio.SEEK) As Integer
        Return CInt(GetFile(hmmio).Seek(lOffset, CType(iOrigin, IO.SeekOrigin)))
    End Function

    Public Shared Function mmioCreateChunk(ByVal hmmio As IntPtr, ByRef lpck As mmio.MMCKINFO, ByVal uFlags As UInteger) As mmio.MMIOERROR
        Dim stream As IO.FileStream = GetFile(hmmio)
        If (uFlags And mmio.MMIO_CREATERIFF) <> 0 Then lpck.ckid = mmioStringToFOURCC("RIFF", 0)
        stream.Write(BitConverter.GetBytes(lpck.ckid), 0, 4)
        stream.Write(BitConverter.GetBytes(lpck.ckSize), 0, 4)
        lpck.dwDataOffset = CInt(stream.Position)
        If (uFlags And mmio.MMIO_CREATERIFF) <> 0 Then stream.Write(BitConverter.GetBytes(lpck.fccType), 0, 4)
        lpck.dwFlags = MMIO_DIRTY
        Return 0
    End Function

    Public Shared Function mmioWrite(ByVal hmmio As IntPtr, ByVal pch As IntPtr, ByVal length As Integer) As mmio.MMIOERROR
        Dim bytes(length - 1) As Byte
        Marshal.Copy(pch, bytes, 0, length)
        GetFile(hmmio).Write(bytes, 0, length)
        Return CType(length, mmio.MMIOERROR)
    End Function

    Public Shared Function mmioWriteFmt(ByVal hmmio As IntPtr, ByRef pch As mmio.WAVEFORMATEX, ByVal length As Integer) As Integer
        Dim bytes(Marshal.SizeOf(pch) - 1) As Byte
        Dim handle As GCHandle = GCHandle.Alloc(bytes, GCHandleType.Pinned)
        Try
            Marshal.StructureToPtr(pch, handle.AddrOfPinnedObject(), False)
        Finally
            handle.Free()
        End Try
        GetFile(hmmio).Write(bytes, 0, length)
        Return length
    End Function

    Private Sub New()

    End Sub
End Class

Public Class WavFileIn
    Implements IDisposable

    Private _hmmio As IntPtr
    Private _filename As String
    Private _dataOffset, _dataLength As Integer
    Private _waveformat As New mmio.WAVEFORMATEX()

    ''' <summary>
    ''' Opens a WAV file and locates its RIFF WAVE, fmt and data chunks, leaving the file
    ''' positioned at the start of the sample data.
    ''' </summary>
    Public Sub New(ByVal filename As String)
        _filename = filename
        Dim mmckinfoParent As New mmio.MMCKINFO()
        ' Checking first gives a FileNotFoundException, because mmioOpen only reports failure
        ' as a zero handle.
        If Not IO.File.Exists(filename) Then
            Throw New IO.FileNotFoundException("File not found", filename)
        End If
        Dim mmioinf As New mmio.mmioinfo

        _hmmio = SafeNativeMethods.mmioOpen(filename, mmioinf, mmio.MMIO_READ Or mmio.MMIO_ALLOCBUF)
        If _hmmio = IntPtr.Zero Then
            Throw New ApplicationException(String.Format("mmioOpen failed"))
        End If
        Dim riff As mmio.MMIOERROR
        mmckinfoParent.fccType = SafeNativeMethods.mmioStringToFOURCC("WAVE", 0)

        riff = SafeNativeMethods.mmioDescendParent(_hmmio, mmckinfoParent, 0, mmio.MMIO_FIND.MMIO_FINDRIFF)
        If riff <> mmio.MMSYSERR_NOERROR Then
            ' Each failure closes the handle before throwing. A constructor that throws
            ' returns no object for the caller to dispose.
            CloseFile()
            Throw New ApplicationException("Not a Wav file")
        End If
        ' The fmt chunk is read before the data chunk because chunk searches move forward and
        ' data normally follows fmt.
        GetFormatChunk(mmckinfoParent)
        GetDataChunk(mmckinfoParent)
    End Sub

    Private Sub GetFormatChunk(ByVal mmckinfoParentIn As mmio.MMCKINFO)
        Dim err As Integer
        Dim mmckinfoSubChunk As New mmio.MMCKINFO()
        Dim fmtSize As Integer

        ' The three-character id is padded with a space to match the "fmt " chunk id.
        mmckinfoSubChunk.ckid = SafeNativeMethods.mmioStringToFOURCC("fmt", 0)
        err = SafeNativeMethods.mmioDescend(_hmmio, mmckinfoSubChunk, mmckinfoParentIn, mmio.MMIO_FIND.MMIO_FINDCHUNK)
        If err <> 0 Then
            CloseFile()
            Throw New ApplicationException("fmt chunk not found")
        End If

        fmtSize = mmckinfoSubChunk.ckSize
        ' At most the marshaled structure size is read. A 16-byte PCM fmt chunk leaves cbSize
        ' at zero, and longer chunks are cut to fit.
        If fmtSize > Marshal.SizeOf(_waveformat) Then
            fmtSize = Marshal.SizeOf(_waveformat)

        End If
        err = SafeNativeMethods.mmioReadFmt(_hmmio, _waveformat, fmtSize)

        ' mmioRead returns -1 on error. A short read is not treated as an error.
        If err = -1 Then
            CloseFile()
            Throw New ApplicationException("Error reading from file")
        End If
        ' Move past the end of the fmt chunk so the data chunk search starts at a chunk header.
        SafeNativeMethods.mmioAscend(_hmmio, mmckinfoSubChunk, 0)
    End Sub


    Private Sub GetDataChunk(ByVal mmckinfoParentIn As mmio.MMCKINFO)
        Dim mmckinfoSubChunk As New mmio.MMCKINFO()
        Dim err As mmio.MMIOERROR
        mmckinfoSubChunk.ckid = SafeNativeMethods.mmioStringToFOURCC("data", 0)
        err = SafeNativeMethods.mmioDescend(_hmmio, mmckinfoSubChunk, mmckinfoParentIn, mmio.MMIO_FIND.MMIO_FINDCHUNK)
        If err <> mmio.MMSYSERR_NOERROR Then
            CloseFile()
            Throw New ApplicationException("data chunk not found")
        End If
        ' After the descent the file sits at the first data byte. This offset is the base for
        ' CurrentPosition and DataRemaining.
        _dataOffset = SafeNativeMethods.mmioSeek(_hmmio, 0, mmio.SEEK.SEEK_CUR)
        _dataLength = mmckinfoSubChunk.ckSize

    End Sub
    Public Sub CloseFile()
        Dim err As Integer = SafeNativeMethods.mmioClose(_hmmio, 0)
        If err <> 0 Then
            Log.General.WriteLine(String.Format(System.Globalization.CultureInfo.CurrentCulture, "mmioClose failed  - error {0}", err))
        End If
        ' A zero handle marks the file as closed so Dispose does not close it again.
        _hmmio = IntPtr.Zero
    End Sub
    Public Property CurrentPosition() As Integer
        Get
            Return SafeNativeMethods.mmioSeek(_hmmio, 0, mmio.SEEK.SEEK_CUR) - _dataOffset
        End Get
        Set(ByVal value As Integer)
            ' The value is an offset within the data chunk. For example, with data starting at
            ' byte 44, a value of 1000 seeks to file byte 1044.
            SafeNativeMethods.mmioSeek(_hmmio, _dataOffset + value, mmio.SEEK.SEEK_SET)
        End Set
    End Property
    Public Function Read(ByVal pch As IntPtr, ByVal bufferSize As Integer) As Integer
        ' mmioRead is not bounded by the data chunk. Callers limit bufferSize with
        ' DataRemaining to stop at its end.
        Dim datasize As Integer = SafeNativeMethods.mmioRead(_hmmio, pch, bufferSize)
        If datasize < 0 Then
            Throw New ApplicationException("Error reading from file")
        End If
        Return datasize
    End Function
    Public ReadOnly Property DataRemaining() As Integer
        Get
            ' For example, with data at offset 44, a length of 88200 and the file at byte
            ' 1044, 87244 bytes remain.
            Return CInt(_dataOffset + _dataLength - SafeNativeMethods.mmioSeek(_hmmio, 0, mmio.SEEK.SEEK_CUR))
        End Get
    End Property
    Public ReadOnly Property Format() As mmio.WAVEFORMATEX
        Get
            Return _waveformat
        End Get
    End Property
    Public ReadOnly Property Filename() As String
        Get
            Return _filename
        End Get
    End Property

    Private disposedValue As Boolean = False        ' To detect redundant calls

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        If Not Me.disposedValue Then
            ' The handle is closed whether or not disposing is True, and only while it is
            ' still open.
            If _hmmio <> IntPtr.Zero Then
                CloseFile()
            End If
        End If
        Me.disposedValue = True
    End Sub

#Region " IDisposable Support "
    ' Do not change or add Overridable to these methods.
    ' Put cleanup code in Dispose(ByVal disposing As Boolean).
    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region


End Class
