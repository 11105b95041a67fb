' Resamples blocks of float audio by a fixed ratio through the native libresample library. The
' constructor opens a resampler in high-quality mode with the minimum and maximum factor both set
' to the chosen ratio. Resample passes each block through it and always returns input length times
' the factor samples. Dispose closes the native handle.
Imports System.Runtime.InteropServices

Public Class libresampleInterface : Implements IDisposable

    Private _RS As IntPtr
    Private _Factor As Double

    <DllImport("libresample", _
    CharSet:=CharSet.Ansi, _
    EntryPoint:="resample_open", _
    ExactSpelling:=True, _
    SetLastError:=True)> _
    Private Shared Function Resample_Open(ByVal highQuality As Integer, ByVal minFactor As Double, ByVal maxFactor As Double) As IntPtr
    End Function

    <DllImport("libresample", _
               CharSet:=CharSet.Ansi, _
               EntryPoint:="resample_process", _
               ExactSpelling:=True, _
               SetLastError:=True)> _
    Private Shared Function Resample_Process(ByVal handle As IntPtr, ByVal factor As Double, ByVal inBuffer() As Single, ByVal inBufferLen As Integer, ByVal lastFlag As Integer, ByRef inBufferUsed As Integer, ByVal outBuffer() As Single, ByVal outBufferLen As Integer) As Integer
    End Function

    <DllImport("libresample", _
           CharSet:=CharSet.Ansi, _
           EntryPoint:="resample_close", _
           ExactSpelling:=True, _
           SetLastError:=True)> _
    Private Shared Sub Resample_Close(ByVal handle As IntPtr)
    End Sub

    <DllImport("libresample", _
CharSet:=CharSet.Ansi, _
EntryPoint:="resample_get_filter_width", _
ExactSpelling:=True, _
SetLastError:=True)> _
    Private Shared Function Resample_Get_Filter_Width(ByVal handle As IntPtr) As Integer
    End Function

    Sub New(ByVal factor As Double)
        _Factor = factor
        _RS = Resample_Open(1, factor, factor)
    End Sub

    Public Function Resample(ByVal buffer() As Single) As Single()
        Dim used As Integer
        ' Output length is input length times the factor; for example, 160 samples at factor 6
        ' give 960.
        Dim res(((buffer.Length * _Factor) - 1)) As Single
        Dim Processed As Integer = Resample_Process(_RS, _Factor, buffer, buffer.Length, 0, used, res, res.Length)

        ' A short result is moved to the end of a zero-filled array of full length. With 900 of
        ' 960 samples produced, the first 60 samples are silence.
        If Processed < buffer.Length * _Factor Then
            Dim res2(((buffer.Length * _Factor) - 1)) As Single
            Array.Copy(res, 0, res2, res.Length - Processed, Processed)

            Return res2
        Else
            Return res
        End If
    End Function

    Private Sub Close()
        ' Zeroing the handle makes any later call do nothing.
        If _RS <> Nothing Then Resample_Close(_RS)
        _RS = Nothing
    End Sub

#Region "IDisposable Support"
    Private disposedValue As Boolean = False        ' To detect redundant calls

    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        ' Closes the native handle whether or not disposing is True.
        If Not Me.disposedValue Then Close()
        Me.disposedValue = True
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

End Class
