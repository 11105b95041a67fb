''' <summary>
''' A Sound In
''' </summary>
Public MustInherit Class SoundIn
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
    ''' Start the channel
    ''' </summary>
    Public MustOverride Sub Start()

    ''' <summary>
    ''' Stop the channel
    ''' </summary>
    Public MustOverride Sub [Stop]()

    ''' <summary>
    ''' Get the current audio data buffer
    ''' </summary>
    Public MustOverride Function GetData() As Byte()

    ''' <summary>
    ''' Get if samples are available
    ''' </summary>
    Public MustOverride ReadOnly Property SamplesAvailable As Boolean

    ''' <summary>
    ''' Wait for samples to be available
    ''' </summary>
    Public MustOverride Function WaitSamplesAvailable(ByVal timeout As TimeSpan) As Boolean

    ''' <summary>
    ''' Buffer Size
    ''' </summary>
    Public MustOverride ReadOnly Property InputBufferSize As TimeSpan

    ''' <summary>
    ''' Add a buffer of silence
    ''' </summary>
    Public MustOverride Sub FillInputWithSilence()

    ''' <summary>
    ''' Raise the Level Event
    ''' </summary>
    Protected Sub OnLevel(ByVal sample As Short)
        ' Handlers run on the thread that calls GetData, so a slow handler delays returning
        ' the audio.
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
