' Runs a background thread that starts a SoundIn and reads its available samples on a 10 ms clock,
' without passing them on anywhere. StartStream creates the thread, and StopStream or Dispose
' aborts it. The timing loop matches the one used by the music-on-hold stream.
Imports VelroTo.Common

Friend Class WaveInLevelStream
    Implements IDisposable


    Private _WaveIn As SoundIn
    Private _Streaming As Threading.Thread

    ''' <summary>
    ''' Next tick target; moves on 10 ms per pass.
    ''' </summary>
    Private _ClockTime As Date

    Public Sub New(ByVal samplesIn As SoundIn)
        _WaveIn = samplesIn
    End Sub

    ''' <summary>
    ''' Throws if a thread is already running; StopStream clears _Streaming so this can run again.
    ''' </summary>
    Public Sub StartStream()
        If _Streaming IsNot Nothing Then Throw New ApplicationException("Already streaming")

        _Streaming = New Threading.Thread(AddressOf RunStream) With {.IsBackground = True}
        _Streaming.Name = (ToString() & " streaming")
        _Streaming.Priority = Threading.ThreadPriority.Highest
        _ClockTime = Now
        _Streaming.Start()
    End Sub

    ''' <summary>
    ''' Errors inside one tick are logged and the loop goes on; an abort from StopStream ends the
    ''' loop and logs that the stream stopped.
    ''' </summary>
    Private Sub RunStream()
        Try
            _WaveIn.Start()

            While True
                Try

                    ' GetData is called only when samples are reported available.
                    If _WaveIn.SamplesAvailable Then
                        Dim d As Byte() = _WaveIn.GetData()
                    End If

                Catch tx As Threading.ThreadAbortException
                Catch ex As Exception
                    Log.General.WriteError(ex.ToString())
                End Try

                'Clocking adjustments
                _ClockTime = _ClockTime.Add(TimeSpan.FromMilliseconds(10))
                Dim ts As TimeSpan = _ClockTime - Now
                ' Waits until the 10 ms target or until samples arrive. When behind, it skips the
                ' wait to catch up.
                If ts.TotalMilliseconds > 0 Then _WaveIn.WaitSamplesAvailable(ts)

            End While

        Catch tx As Threading.ThreadAbortException
        Catch ex As Exception
            Log.General.WriteError(ex.ToString())
        Finally
            If Log.Instance IsNot Nothing Then
                Log.General.WriteLine("Stream stopped")
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Unlike the music-on-hold stream, this returns without waiting for the thread to end.
    ''' </summary>
    Public Sub StopStream()
        If _Streaming IsNot Nothing Then
            _Streaming.Abort()
            _Streaming = Nothing
        End If
    End Sub

#Region "IDispose pattern"

    Private Sub CleanUp()
        StopStream()
    End Sub
    Private disposedValue As Boolean = False        ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        ' CleanUp runs at most once.
        If Not Me.disposedValue Then
            If disposing Then
                CleanUp()
            End If
        End If
        Me.disposedValue = True
    End Sub

#Region " IDisposable Support "
    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region


#End Region
End Class
