''' <summary>
''' A Sound Out
''' </summary>
Public MustInherit Class SoundOut
    Implements IDisposable

    ''' <summary>
    ''' Audio Level Event
    ''' </summary>
    Public Event Level As EventHandler(Of WaveLevelEventArgs)

    ''' <summary>
    ''' Clean up the channel
    ''' </summary>
    Protected MustOverride Sub CleanUp()

    ''' <summary>
    ''' Get the sample rate
    ''' </summary>
    Public MustOverride ReadOnly Property SampleRate As Integer

    ''' <summary>
    ''' Bits Per Sample
    ''' </summary>
    Public MustOverride ReadOnly Property BitsPerSample As Integer

    ''' <summary>
    ''' Reset
    ''' </summary>
    Public MustOverride Sub Reset()

    ''' <summary>
    ''' Enqueue a buffer
    ''' </summary>
    Public MustOverride Sub Enqueue(ByVal buffer() As Byte)

    ''' <summary>
    ''' Change the output device
    ''' </summary>
    Public MustOverride Sub ChangeOutput(ByVal deviceName As String, ByVal channel As Integer)

    ''' <summary>
    ''' Raise the Level event
    ''' </summary>
    Protected Sub OnLevel(ByVal sample As Short)
        ' Handlers run on the thread that calls Enqueue, so a slow handler delays queuing the
        ' audio.
        RaiseEvent Level(Me, New WaveLevelEventArgs(sample))
    End Sub

    Private disposedValue As Boolean = False        ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        ' CleanUp runs at most once, and only from an explicit Dispose.
        If Not Me.disposedValue Then
            If disposing Then
                CleanUp()
            End If
        End If
        ' Set even when disposing is False, so a later Dispose will not run CleanUp.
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

End Class
