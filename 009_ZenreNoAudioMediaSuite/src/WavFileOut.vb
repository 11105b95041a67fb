' Writes a new WAVE file through the Windows multimedia I/O (mmio) API. The constructor creates
' the RIFF chunk of form type WAVE, writes the fmt chunk from the given WAVEFORMATEX, ascends out
' of it and then opens the data chunk, leaving the file positioned for sample bytes. WriteData
' appends bytes to that data chunk. CloseFile ascends out of the data chunk and then the RIFF
' chunk so mmio can fill in their sizes, and then closes the handle. Dispose calls it if the
' handle is still open, so the expected order is construct, write any number of times, then close
' or dispose.
Imports System.Runtime.InteropServices
Imports VelroTo.Common


Public Class WavFileOut
    Implements IDisposable

#Region "Native (managed stand-ins for kernel32's Global* functions, same signatures)"
    ''' <summary>
    ''' wFlags is ignored; AllocHGlobal returns a pointer that is usable directly and is released by
    ''' GlobalFree below.
    ''' </summary>
    Private Shared Function GlobalAlloc(ByVal wFlags As Integer, ByVal dwBytes As Integer) As IntPtr
        Return Marshal.AllocHGlobal(dwBytes)
    End Function

    ''' <summary>
    ''' Returns the handle unchanged, because AllocHGlobal memory needs no locking step.
    ''' </summary>
    Private Shared Function GlobalLock(ByVal hmem As IntPtr) As IntPtr
        Return hmem
    End Function

    ''' <summary>
    ''' Always returns zero; a failure in FreeHGlobal surfaces as an exception, not as a return
    ''' code.
    ''' </summary>
    Private Shared Function GlobalFree(ByVal hmem As IntPtr) As Integer
        Marshal.FreeHGlobal(hmem)
        Return 0
    End Function
#End Region

    ''' <summary>
    ''' CloseFile resets this to zero, and Dispose checks it so the handle is not closed twice.
    ''' </summary>
    Private _hmmio As IntPtr
    Private _filename As String
    ''' <summary>
    ''' Set only by GetDataChunk.
    ''' </summary>
    Private _dataOffset As Integer
    Private _dataLength As Integer
    Private _waveformat As New mmio.WAVEFORMATEX()
    ''' <summary>
    ''' mmioCreateChunk fills these records, and CloseFile needs the RIFF and data records to ascend
    ''' out of those chunks.
    ''' </summary>
    Private _mmckinfoRiff As New mmio.MMCKINFO()
    Private _mmckinfoFmt As New mmio.MMCKINFO()
    Private _mmckinfoData As New mmio.MMCKINFO()

    Public Sub New(ByVal filename As String, ByVal format As mmio.WAVEFORMATEX)
        _filename = filename
        _waveformat = format

        ' Refuses to write over a file that already exists.
        If (System.IO.File.Exists(filename)) Then
            Throw New System.IO.FileNotFoundException("File exists", filename)
        End If

        Dim mmioinfo As New mmio.mmioinfo()


        _hmmio = SafeNativeMethods.mmioOpen(filename, mmioinfo, 69634)
        ' No chunk exists yet, so there is nothing to close when the open fails.
        If (_hmmio = IntPtr.Zero) Then
            Throw New ApplicationException(String.Format("mmioOpen failed"))
        End If

        ' Only the form type is set; with MMIO_CREATERIFF the call writes the RIFF id itself, and
        ' the size is filled in when CloseFile ascends.
        _mmckinfoRiff.fccType = SafeNativeMethods.mmioStringToFOURCC("WAVE", 0)
        Dim mmioError As mmio.MMIOERROR = SafeNativeMethods.mmioCreateChunk(_hmmio, _mmckinfoRiff, mmio.MMIO_CREATERIFF)
        If (mmioError <> mmio.MMSYSERR_NOERROR) Then
            ' Every failure path in the constructor closes the handle first, because a constructor
            ' that throws leaves no object for Dispose to clean up.
            SafeNativeMethods.mmioClose(_hmmio, 0)
            Throw New ApplicationException("Failed to create RIFF header")

        End If

        _mmckinfoFmt.ckid = SafeNativeMethods.mmioStringToFOURCC("fmt", 0)
        ' The fmt chunk size is known in advance: the marshalled size of the format structure.
        _mmckinfoFmt.ckSize = Marshal.SizeOf(format)
        mmioError = SafeNativeMethods.mmioCreateChunk(_hmmio, _mmckinfoFmt, 0)
        If (mmioError <> mmio.MMSYSERR_NOERROR) Then
            SafeNativeMethods.mmioClose(_hmmio, 0)
            Throw New ApplicationException("Failed to create fmt header")
        End If

        Dim writeCount As Integer = SafeNativeMethods.mmioWriteFmt(_hmmio, format, Marshal.SizeOf(format))
        If (writeCount <> Marshal.SizeOf(format)) Then
            SafeNativeMethods.mmioClose(_hmmio, 0)
            Throw New ApplicationException("Failed to write fmt chunk")
        End If

        ' Ascending out of fmt makes the data chunk a sibling inside RIFF instead of nesting it in
        ' fmt.
        mmioError = SafeNativeMethods.mmioAscend(_hmmio, _mmckinfoFmt, 0)
        If (mmioError <> mmio.MMSYSERR_NOERROR) Then
            SafeNativeMethods.mmioClose(_hmmio, 0)
            Throw New ApplicationException("Failed to find RIFF chunk")
        End If

        _mmckinfoData.ckid = SafeNativeMethods.mmioStringToFOURCC("data", 0)
        ' The data chunk is created with no size set; its size is patched when CloseFile ascends,
        ' and the file is left positioned at the start of the sample data.
        mmioError = SafeNativeMethods.mmioCreateChunk(_hmmio, _mmckinfoData, 0)
        If (mmioError <> mmio.MMSYSERR_NOERROR) Then
            SafeNativeMethods.mmioClose(_hmmio, 0)
            Throw New ApplicationException("Failed to write data header")
        End If

    End Sub

    ''' <summary>
    ''' Copies the array into a temporary unmanaged buffer, writes it, and frees the buffer in
    ''' Finally even if the write throws.
    ''' </summary>
    Public Function WriteData(ByVal bytes() As Byte) As Integer
        Dim buff As IntPtr = GlobalAlloc(0, bytes.Length)
        Dim buff2 As IntPtr = GlobalLock(buff)
        Marshal.Copy(bytes, 0, buff2, bytes.Length)
        Try
            Return WriteData(buff2, bytes.Length)
        Finally
            GlobalFree(buff)
        End Try
    End Function

    Public Function WriteData(ByVal buff As IntPtr, ByVal writeSize As Integer) As Integer
        Dim writeCount As Integer = SafeNativeMethods.mmioWrite(_hmmio, buff, writeSize)
        ' A short write throws, so the returned count always equals writeSize; for example, if
        ' writeSize is 4096 and mmioWrite returns 4000, this throws.
        If (writeCount <> writeSize) Then
            Throw New Exception("Wrong number of bytes written")
        End If
        Return writeCount
    End Function

    Private Sub GetDataChunk(ByVal mmckinfoParentIn As mmio.MMCKINFO)
        Dim mmckinfoSubchunk As New mmio.MMCKINFO()
        mmckinfoSubchunk.ckid = SafeNativeMethods.mmioStringToFOURCC("data", 0)
        ' Searches the given parent chunk for a data subchunk; the position after descending is
        ' the first byte of the sample data.
        Dim mmioError As mmio.MMIOERROR = SafeNativeMethods.mmioDescend(_hmmio, mmckinfoSubchunk, mmckinfoParentIn, mmio.MMIO_FIND.MMIO_FINDCHUNK)
        If ((mmioError <> mmio.MMSYSERR_NOERROR)) Then
            CloseFile()
            Throw New ApplicationException("data chunk not found")
        End If
        _dataOffset = SafeNativeMethods.mmioSeek(_hmmio, 0, mmio.SEEK.SEEK_CUR)
        _dataLength = mmckinfoSubchunk.ckSize
    End Sub

    Public Sub CloseFile()
        Try
            ' The data chunk must be ascended before RIFF so that the RIFF size includes the
            ' completed data chunk.
            Dim mmioError As mmio.MMIOERROR = SafeNativeMethods.mmioAscend(_hmmio, _mmckinfoData, 0)
            If (mmioError <> mmio.MMSYSERR_NOERROR) Then
                Throw New Exception("Failed to assend out of data chunk")
            End If

            mmioError = SafeNativeMethods.mmioAscend(_hmmio, _mmckinfoRiff, 0)
            If (mmioError <> mmio.MMSYSERR_NOERROR) Then
                Throw New ApplicationException("Failed to ascent out of RIFF chunk")
            End If
        Catch ea As Exception
            If Log.Instance IsNot Nothing Then
                Log.General.WriteError(ea.ToString())
            End If
        Finally
            Dim retVal As Integer = SafeNativeMethods.mmioClose(_hmmio, 0)
            If (retVal <> 0) Then
                If (Log.Instance IsNot Nothing) Then
                    Log.General.WriteLine(String.Format(Globalization.CultureInfo.CurrentCulture, "mmioClose failed  - error {0}", retVal))
                End If
            End If
        End Try
        ' Zeroed so that a later Dispose skips CloseFile.
        _hmmio = IntPtr.Zero
    End Sub

    Public ReadOnly Property Filename() As String
        Get
            Return (_filename)
        End Get
    End Property


#Region "IDisposable Members"
    Private disposedValue As Boolean = False

    ' IDisposable
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        ' Any call after the first does nothing.
        If Not Me.disposedValue Then
            If (_hmmio <> IntPtr.Zero) Then
                CloseFile()
            End If
        End If
        Me.disposedValue = True
    End Sub

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region
End Class
