' Streams a 16-bit mono WAVE file in 20 ms chunks of bytes, optionally looping back to the start.
' The constructor opens the file through WavFileIn, rejects other formats, sizes the chunk and
' allocates one unmanaged buffer that every read reuses. GetNextBytes reads into that buffer and
' copies each chunk into a fresh managed array. Dispose closes the file and frees the buffer, so
' it must come after the last read.
Imports System.Runtime.InteropServices

Public Class FileIn
    Implements IDisposable

    Private _BufferSize As Integer

    Private hmem2 As IntPtr
    Private pmem2 As IntPtr

    Private _WavFile As WavFileIn

    Private _PlayLoop As Boolean

#Region "Memory (managed stand-ins for kernel32's Global* functions, same signatures)"

    ''' <summary>
    ''' The flags argument is ignored, and the block must be released with GlobalFree.
    ''' </summary>
    Private Shared Function GlobalAlloc(ByVal wFlags As Integer, ByVal dwBytes As Integer) As IntPtr
        Return Marshal.AllocHGlobal(dwBytes)
    End Function

    ''' <summary>
    ''' Memory from GlobalAlloc here is fixed, so its handle is already its address.
    ''' </summary>
    Private Shared Function GlobalLock(ByVal hmem As IntPtr) As IntPtr
        Return hmem
    End Function

    Private Shared Function GlobalFree(ByVal hmem As IntPtr) As Integer
        Marshal.FreeHGlobal(hmem)
        Return 0
    End Function

#End Region

    Sub New(ByVal filename As String, ByVal playLoop As Boolean)

        _WavFile = New WavFileIn(filename)

        If _WavFile.Format.nChannels <> 1 OrElse _WavFile.Format.wBitsPerSample <> 16 Then
            _WavFile.Dispose()
            _WavFile = Nothing
            Throw New ApplicationException("Only 16 bit PCM mono WAVE files are supported")
        End If

        ' This is bytes per second times 0.02, which is 20 ms of audio. Only mono passes the check
        ' above, so the channel factor is 1. At 8000 Hz with 2-byte blocks this gives 320 bytes.
        _BufferSize = ((_WavFile.Format.nSamplesPerSec * _WavFile.Format.nBlockAlign) * _WavFile.Format.nChannels) * 0.02
        ' Trims the size to whole sample blocks: at 11025 Hz, 441 bytes becomes 440.
        _BufferSize -= _BufferSize Mod _WavFile.Format.nBlockAlign
        hmem2 = GlobalAlloc(0, _BufferSize)
        pmem2 = GlobalLock(hmem2)

        _PlayLoop = playLoop

    End Sub

    Public ReadOnly Property SampleRate() As Integer
        Get
            Return _WavFile.Format.nSamplesPerSec
        End Get
    End Property

    ''' <summary>
    ''' Returns Nothing at end of data only when not looping. Otherwise it returns up to one chunk,
    ''' and when looping it tops up a short read from the start of the file.
    ''' </summary>
    Public Function GetNextBytes() As Byte()
        If _WavFile.DataRemaining = 0 Then
            If _PlayLoop = False Then
                Return Nothing
            Else
                _WavFile.CurrentPosition = 0
            End If
        End If

        Dim bc As Integer = _WavFile.Read(pmem2, _BufferSize)

        Dim retVal(bc - 1) As Byte

        Marshal.Copy(pmem2, retVal, 0, bc)

        If bc < _BufferSize Then

            If _PlayLoop = True Then
                _WavFile.CurrentPosition = 0
                ' The remainder is read into the same unmanaged buffer, overwriting its start.
                ' That no longer matters because the first part was already copied into retVal.
                Dim bc2 As Integer = _WavFile.Read(pmem2, _BufferSize - bc)
                If bc2 > 0 Then ReDim Preserve retVal(bc + bc2 - 1)
                Try
                    Marshal.Copy(pmem2, retVal, bc, bc2)
                Catch : End Try
            Else
                ReDim Preserve retVal(bc - 1)
            End If
        End If

        Return retVal
    End Function

    Public ReadOnly Property EOF() As Boolean
        Get
            Return _WavFile.DataRemaining = 0
        End Get

    End Property

    Private Sub CleanUp()
        If _WavFile Is Nothing = False Then _WavFile.Dispose()
        GlobalFree(hmem2)
    End Sub


#Region "IDisposable Support"
    Private disposedValue As Boolean = False        ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then CleanUp()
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
