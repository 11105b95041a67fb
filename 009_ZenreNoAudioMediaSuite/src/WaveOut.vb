' Plays 16-bit mono audio at 48 kHz on one channel of an output device through a StreamCoders
' WaveOutput, queueing the buffers passed to Enqueue. Queue limits come from the constructor's
' durations. Buffers are dropped while the queue is over the maximum, and after Reset playback
' stays paused until enough samples are queued. Each accepted buffer also passes one randomly
' picked sample to OnLevel. Reset runs at the end of construction, so a new instance starts
' paused.
Imports VelroTo.Common

Partial Class WaveOut
    Inherits SoundOut

    Private _Wout As StreamCoders.Wave.WaveOutput

    Private _SampleSizeBytes As Integer
    Private _Cleared As Boolean = True
    Private _DeviceName As String
    Private _Channel As Integer
    Private _MaxQueueSamples As Integer
    Private _PrequeueSamples As Integer
    Private _RandomSample As New System.Random

    Public Sub New(ByVal deviceName As String, ByVal channel As Integer, ByVal maxBufferSize As TimeSpan, ByVal prequeue As TimeSpan)

        _DeviceName = deviceName
        _Channel = channel
        _Wout = New StreamCoders.Wave.WaveOutput
        _Wout.Channels = 1
        ' A mask with one bit set selects the device channel, so channel 2 gives 2^2 = 4. Channel
        ' is zero-based, and ToString shows it one-based.
        _Wout.ChannelMask = Math.Pow(2, channel)
        _Wout.SampleRate = 48000
        _Wout.BitsPerSample = 16

        ' A failed Init and a failed open both throw ApplicationException. An empty or Nothing
        ' device name skips OpenDevice.
        If _Wout.Init = False Then
            _Wout = Nothing
            Throw New ApplicationException(String.Format("WaveOutput could not be initalised - {0}", deviceName))
        End If


        If String.IsNullOrEmpty(deviceName) = False AndAlso _Wout.OpenDevice(deviceName) = False Then
            _Wout.Dispose()
            _Wout = Nothing
            Throw New ApplicationException(String.Format("Device '{0}' could not be opened. Check it is not in use by another application or ASIO driver.", deviceName))
        End If

        ' With 16 bits and one channel this is 2 bytes per sample, used to turn buffer lengths
        ' into sample counts in the logs.
        _SampleSizeBytes = _Wout.BitsPerSample * _Wout.Channels / 8
        ' Durations convert to sample counts at 48000 per second, so a 0.5 s maximum gives 24000
        ' and a 0.1 s prequeue gives 4800.
        _MaxQueueSamples = _Wout.SampleRate * maxBufferSize.TotalSeconds
        _PrequeueSamples = _Wout.SampleRate * prequeue.TotalSeconds


        Reset()

    End Sub


    Public Overrides ReadOnly Property BitsPerSample() As Integer
        Get
            Return _Wout.BitsPerSample
        End Get
    End Property

    Public Sub UnprepareBuffers()
        _Wout.UnprepareBuffers()
    End Sub

    Private _Paused As Boolean

    Public Overrides Sub Enqueue(ByVal buffer As Byte())

        ' Queue depth is read once, before this buffer is added. The drop, underrun and resume
        ' checks all use this value.
        Dim samplesInQueue As UInt32 = _Wout.QueuedSamples

        ' Over the limit the buffer is discarded without being queued, and UnprepareBuffers is
        ' called on the output.
        If samplesInQueue > _MaxQueueSamples Then
            AudioControl.LogWaveOut.WriteLine(String.Format("{0} - Dropping {1} samples, samples in queue {2}/{3} max, pos {4} ({5:0.000} sec)", ToString, buffer.Length / _SampleSizeBytes, samplesInQueue, _MaxQueueSamples, _Wout.CurrentSampleOffset, _Wout.CurrentTimeOffset))
            _Wout.UnprepareBuffers()
        Else


            If buffer IsNot Nothing AndAlso buffer.Length > 1 Then
                ' Picks an even byte offset so that two bytes form one whole sample. For a
                ' 960-byte buffer, 959/2 is 479.5 and rounds to 480, so Next returns 0 to 479 and
                ' i ranges from 0 to 958, keeping i+1 inside the buffer.
                Dim i As Integer = _RandomSample.Next(0, ((buffer.Length - 1) / 2)) * 2
                Dim smp As Byte() = New Byte(1) {}
                smp(0) = buffer(i)
                smp(1) = buffer(i + 1)

                Dim p As Int16 = BitConverter.ToInt16(smp, 0)

                OnLevel(p)
            End If

            _Wout.Enqueue(buffer)

            ' An empty queue before this buffer means playback ran dry. _Cleared stays True from
            ' Reset until the first buffer, so a fresh start is not reported.
            If _Cleared = False AndAlso samplesInQueue <= 0 Then
                'an underrun
                AudioControl.LogWaveOut.WriteWarning(String.Format("{0} -  Enqueued {1} samples, queue empty, pos {2} ({3:0.000} sec)", ToString, buffer.Length / _SampleSizeBytes, _Wout.CurrentSampleOffset, _Wout.CurrentTimeOffset))
            Else
                If AudioControl.LogWaveOut.Level >= TraceLevel.Verbose Then AudioControl.LogWaveOut.WriteVerbose(String.Format("{0} - Enqueued {1} samples, samples in queue {2}({4:0}ms)/{3} max, pos {5} ({6:0.000} sec)", ToString, buffer.Length / _SampleSizeBytes, samplesInQueue, _MaxQueueSamples, samplesInQueue / 96, _Wout.CurrentSampleOffset, _Wout.CurrentTimeOffset))
            End If
            _Cleared = False

        End If


        ' This also runs when the buffer was dropped. Because depth is measured before the buffer
        ' is added, the prequeue samples must already be queued. For example, with a prequeue of
        ' 4800 and 480-sample buffers, the eleventh Enqueue after Reset sees 4800 queued and
        ' resumes.
        If _Paused AndAlso samplesInQueue >= _PrequeueSamples Then
            'We are playing from a pause state, resume
            AudioControl.LogWaveOut.WriteVerbose("Resume playback - {0} samples in queue", samplesInQueue)
            _Wout.Resume()
            _Paused = False
        End If
    End Sub

    ''' <summary>
    ''' Clears the device queue and returns to the paused, cleared state, so the next playback waits
    ''' for the prequeue again.
    ''' </summary>
    Public Overrides Sub Reset()
        _Wout.ResetDevice()
        UnprepareBuffers()
        _Cleared = True
        _Wout.Pause()
        _Paused = True
    End Sub
    ''' <summary>
    ''' Reopens the same WaveOutput with a new channel mask and keeps the sample rate and bit depth
    ''' set in the constructor. If the new device cannot be opened it throws and the output stays
    ''' closed.
    ''' </summary>
    Public Overrides Sub ChangeOutput(ByVal deviceName As String, ByVal channel As Integer)
        _Wout.CloseDevice()
        _Wout.Channels = 1
        _Wout.ChannelMask = Math.Pow(2, channel)
        If _Wout.OpenDevice(deviceName) = False Then
            Throw New ApplicationException(String.Format("Device '{0}' could not be opened", deviceName))
        End If
    End Sub

    Protected Overrides Sub CleanUp()
        Try
            If _Wout IsNot Nothing Then
                _Wout.ResetDevice()
                ' An AccessViolationException from CloseDevice is ignored so that Dispose still
                ' runs and the field is cleared.
                Try : _Wout.CloseDevice() : Catch ex As AccessViolationException : End Try
                _Wout.Dispose()
                _Wout = Nothing
            End If
        Catch ex As Exception
            If Log.Instance IsNot Nothing Then AudioControl.Log.WriteError(ex.ToString)
        End Try
    End Sub

    Public Overrides Function ToString() As String
        Return String.Format("WOUT '{0}'(Channel {1})", _DeviceName, _Channel + 1)
    End Function


    Public Overrides ReadOnly Property SampleRate() As Integer
        Get
            Return _Wout.SampleRate
        End Get
    End Property

End Class
