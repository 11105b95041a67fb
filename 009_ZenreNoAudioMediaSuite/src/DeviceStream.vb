' Connects one sound input device, and an optional output device, to a list of calls. A
' high-priority thread buffers microphone data and, once per encoder packet interval, takes a
' frame from that buffer. It decodes each call's incoming RTP into a mix that goes to the output
' device, then encodes and sends outgoing audio to every call; with several calls, each one also
' hears the others. Queued DTMF samples are mixed into the microphone frame, and a second thread
' writes microphone/playback frame pairs to a record file. The expected order is construct,
' AddCall, then optionally StartRecordingThread, then StartStream; StopStream pauses, and Dispose
' also aborts the streaming thread.
Imports System.Threading
Imports StreamCoders.Network
Imports ZenreNo.Audio
Imports Resampler
Imports System.IO

Friend Class DeviceStream
	Implements IDisposable

	Private _WaveIn As SoundIn
	''' <summary>
	''' Calls served by this device. Every method that walks this list locks it, and the streaming
	''' thread takes _StreamLock before locking it.
	''' </summary>
	Private _RtpCall As New List(Of AudioDeviceCallMediaSuite)
	Private _WaveOut As SoundOut
	Private _Streaming As Thread
	Private _RunStream As New ManualResetEvent(False)
	Private _StreamLock As New Object
	''' <summary>
	''' Time the next packet is due. Nothing (DateTime.MinValue) means the clock has not started,
	''' which RunStream checks before producing output.
	''' </summary>
	Private _WaveInClockTime As DateTime
	Private _WaveInBuffer As ByteStreamBuffer
	Private _Name As String
	Private _RecordFileName As String
	Private _RecordFileStream As FileStream
	Private _Filler As Byte()
	''' <summary>
	''' When set, the raw microphone, playback and encoded RTP frames are appended to files under
	''' the application data audio folder.
	''' </summary>
	Public OutputDebugAudio As Boolean
	''' <summary>
	''' Resampled DTMF samples waiting to be mixed into the microphone feed. It is created by
	''' StartStream and dropped by StopStream, and SendDTMF and SendRTP lock it, so it must exist
	''' while they run.
	''' </summary>
	Private _ToneData As Queue(Of Single)
	Private _ToneDataResampler As libresampleInterface

	''' <summary>
	''' Pairs of microphone and playback frames handed from RunStream to the recording thread,
	''' locked on each enqueue and dequeue.
	''' </summary>
	Private _CallRecordingBuffer As New Queue(Of CallRecordingBufferObjects)
	Private _CallRecordingBufferThread As New Thread(AddressOf ProcessCallRecordingBuffer) With {.IsBackground = True}
	Private _CallRecordingBufferSignal As New AutoResetEvent(False)

	Sub New(name As String, waveIn As SoundIn, waveOut As SoundOut, recordFile As String, prefetch As TimeSpan, maxWaveInMinBufferSize As TimeSpan)
		_Name = name
		_WaveIn = waveIn
		_WaveOut = waveOut
		_RecordFileName = recordFile
		' Buffer size is bytes per second: SampleRate × BitsPerSample / 8, so 48000 Hz at 16 bits
		' gives 96000. Prefetch is passed both as the prefetch time and as the last argument.
		_WaveInBuffer = New ByteStreamBuffer(ToString & " wave in", (_WaveIn.SampleRate * _WaveIn.BitsPerSample / 8), prefetch, maxWaveInMinBufferSize, prefetch)

		' The recording thread starts here even without a file, but RunStream only enqueues frames
		' while _RecordFileStream is set.
		_CallRecordingBufferThread.Start()

		_Streaming = New Thread(AddressOf RunStream) With {.IsBackground = True}
		_Streaming.Name = ToString & " streaming"
		_Streaming.Priority = ThreadPriority.Highest
		_Streaming.Start()

	End Sub

	''' <summary>
	''' Drains the recording queue, writing each pair as a combined buffer, then waits up to one
	''' second for RunStream's signal before checking again. An exception inside the drain loop is
	''' logged and the wait loop resumes; only an abort or an error outside it ends the thread.
	''' </summary>
	Private Sub ProcessCallRecordingBuffer()
		Dim signaled As Boolean
		Dim item As CallRecordingBufferObjects
		Dim mixedBuffer As Byte()

		Try
			While (True)
				Try
					While (True)
						item = Nothing
						' The queue can fill between a timed-out wait and this check, so frames
						' are also taken when no signal was seen.
						If _CallRecordingBuffer.Count > 0 Then
							If Not signaled Then
								'Received an incomming message in the queue but was not signaled to read from
								'the queue
								signaled = True

								AudioControl.Log.WriteVerbose("ProcessIncomingCommandQueue {0} - message(s) waiting but not signaled")
							End If
							SyncLock _CallRecordingBuffer
								item = _CallRecordingBuffer.Dequeue
							End SyncLock
						Else
							Exit While
						End If
						If item IsNot Nothing Then
							AudioControl.Log.WriteVerbose("{0} - starting to write bytes to call recording IO stream", ToString)

							mixedBuffer = Pan.GetJointStereo(16, item.WaveInBuffer, item.WaveOutBuffer)

							_RecordFileStream.Write(mixedBuffer, 0, mixedBuffer.Length)
							AudioControl.Log.WriteVerbose("{0} - finished writing {1}  bytes to call recording IO stream", ToString, mixedBuffer.Length)
						End If
					End While
				Catch ex As Exception
					AudioControl.Log.WriteError("{0} - error occurred processing the call recording buffer - {1}", ToString, ex.Message)
				End Try
				' If frames are still queued after an error or a race, skip the wait and drain
				' again right away.
				If _CallRecordingBuffer.Count = 0 Then
					AudioControl.Log.WriteVerbose("No incoming call recording buffers - waiting up to 1 second")
					signaled = _CallRecordingBufferSignal.WaitOne(1000, False)
					AudioControl.Log.WriteVerbose("Signal received to unblock call recording write thread")
				Else
					signaled = True
					AudioControl.Log.WriteVerbose("New incoming call recording buffers received - queue processing starting ...")
				End If
			End While
		Catch ta As ThreadAbortException
			AudioControl.Log.WriteVerbose("Incoming call recording buffer processor stopped.")
		Catch ex As Exception
			AudioControl.Log.WriteError("{0} - ProcessCallRecordingBuffer loop exited due to exception - {1}", ToString, ex.Message)
		End Try
	End Sub

	''' <summary>
	''' The new call takes part from the next frame RunStream processes.
	''' </summary>
	Sub AddCall(pc As AudioDeviceCallMediaSuite)
		SyncLock _RtpCall
			_RtpCall.Add(pc)
		End SyncLock
	End Sub

	''' <summary>
	''' Done under the list lock so the streaming thread cannot use the detector or generator while
	''' they are being disposed.
	''' </summary>
	Sub RemoveCall(pc As AudioDeviceCallMediaSuite)
		SyncLock _RtpCall
			_RtpCall.Remove(pc)
			If pc.DtmfDetector IsNot Nothing Then
				pc.DtmfDetector.Dispose()
				pc.DtmfDetector = Nothing
			End If
			If pc.DtmfGenerator IsNot Nothing Then
				pc.DtmfGenerator.Dispose()
				pc.DtmfGenerator = Nothing
			End If
		End SyncLock
	End Sub

	''' <summary>
	''' Generates the tone with the first call's generator, which is created on first use at 16000
	''' Hz. The 16-bit output is converted to float, passed through the shared resampler and
	''' appended to _ToneData. Throws ApplicationException if the generator will not initialise.
	''' With no calls, nothing is queued. It locks _RtpCall and then _ToneData, the same order
	''' SendRTP uses.
	''' </summary>
	Sub SendDTMF(tone As SByte, duration As UInt32, volume As UInt32)
		SyncLock _RtpCall
			Dim data As Byte()
			Dim resampled As Single()
			For Each pc As AudioDeviceCallMediaSuite In _RtpCall
				If pc.DtmfGenerator Is Nothing Then
					pc.DtmfGenerator = New StreamCoders.Signals.DTMFGenerator
					pc.DtmfGenerator.SampleFrequency = 16000
					If Not pc.DtmfGenerator.Init Then Throw New ApplicationException("DtmfGenerator could not be initalized")
				End If
				If _ToneDataResampler Is Nothing Then
					_ToneDataResampler = New libresampleInterface(3.0)
				End If
				data = pc.DtmfGenerator.Generate(tone, duration, volume)
				resampled = _ToneDataResampler.Resample(Helper.Convert16bitToFloatData(data))
				SyncLock _ToneData
					For Each sample As Single In resampled
						_ToneData.Enqueue(sample)
					Next
				End SyncLock
				' The tone is mixed into the shared microphone feed, so it is queued once.
				Exit For
			Next

		End SyncLock
	End Sub

	''' <summary>
	''' Closes any previous record file and stops the current recording thread, dropping frames it
	''' had not written. It then creates or overwrites the file named at construction and starts a
	''' fresh writer thread. Failures are logged, not thrown, which leaves recording off.
	''' </summary>
	Sub StartRecordingThread()
		If _RecordFileStream IsNot Nothing Then
			_RecordFileStream.Dispose()
		End If

		If _CallRecordingBufferThread IsNot Nothing Then
			_CallRecordingBufferThread.Abort()
			_CallRecordingBufferThread = Nothing
			_CallRecordingBuffer.Clear()
		End If

		'Set up record file if required
		Try
			If Not String.IsNullOrEmpty(_RecordFileName) Then
				_RecordFileStream = New FileStream(_RecordFileName, FileMode.Create, FileAccess.Write)

				'Start the thread to read & write the buffers for the call recording
				_CallRecordingBufferThread = New Thread(AddressOf ProcessCallRecordingBuffer) With {.IsBackground = True}
				_CallRecordingBufferThread.Start()
			End If
		Catch ex As Exception
			VelroTo.Common.Log.General.WriteError("{0} - Creating record file stream - {1}", ToString, ex.ToString)
		End Try
	End Sub

	''' <summary>
	''' Clears all per-session state: the tone queue, the packet clock, each call's jitter buffer,
	''' playback and buffered microphone data. It then starts the device and releases the streaming
	''' thread, which is blocked on _RunStream.
	''' </summary>
	Sub StartStream()
		VelroTo.Common.Log.General.WriteLine("{0} - Starting stream", ToString)
		_ToneData = New Queue(Of Single)
		_WaveInClockTime = Nothing
		SyncLock _RtpCall
			For Each pc As AudioDeviceCallMediaSuite In _RtpCall
				pc.RtpIn.Reset()
			Next
		End SyncLock
		If _WaveOut IsNot Nothing Then _WaveOut.Reset()
		_WaveInBuffer.Clear()
		_WaveIn.Start()
		_RunStream.Set()
		VelroTo.Common.Log.General.WriteLine("{0} - Started device stream", ToString)
	End Sub

	''' <summary>
	''' Streaming loop. Each pass buffers any new microphone data. When a packet is due, it takes a
	''' packet-sized frame, builds the playback mix, sends RTP, queues playback, and queues the
	''' frame pair for recording. It then sleeps until the next packet time or until samples arrive.
	''' </summary>
	Private Sub RunStream()
		Try
			Dim slept As TimeSpan
			Dim localClock As TimeSpan
			While (True)
				' Blocks here while StopStream has reset the event. Because StopStream holds
				' _StreamLock, a pass already in progress finishes first.
				_RunStream.WaitOne()
				Try
					Dim waveIn48k As Byte()
					Dim wavein8 As Byte()
					SyncLock _StreamLock
						If _WaveIn.SamplesAvailable Then
							waveIn48k = _WaveIn.GetData
							If waveIn48k IsNot Nothing Then
								_WaveInBuffer.Add(waveIn48k)
							End If
						End If
						SyncLock _RtpCall
						' Every call uses the first call's encoder packet size for framing. While
						' the clock is unset (MinValue), this time test always passes.
						If Now >= _WaveInClockTime AndAlso _RtpCall.Count > 0 Then
							slept = _RtpCall(0).Encoder.PacketSize
							wavein8 = Nothing
							If Not _WaveInBuffer.Prefetching Then
								' Frame bytes are SampleRate × packet seconds × 2 bytes per
								' sample. For example, 48000 Hz × 0.02 s × 2 = 1920 bytes.
								wavein8 = _WaveInBuffer.GetData((_WaveIn.SampleRate * _RtpCall(0).Encoder.PacketSize.TotalSeconds) * 2)
								If wavein8 Is Nothing Then
									AudioControl.LogWaveIn.WriteWarning("{0} - Insufficient wave in data buffered (required:{1} bytes, available:{2} bytes) - filling", ToString, (_WaveIn.SampleRate * _RtpCall(0).Encoder.PacketSize.TotalSeconds) * 2, _WaveInBuffer.BufferCount)
									' On underrun, a silent frame is used and the clock restarts
									' from now, so later packets are not sent in a burst to catch
									' up.
									ReDim wavein8(CInt(_WaveIn.SampleRate * _RtpCall(0).Encoder.PacketSize.TotalSeconds * 2) - 1)
									_WaveInClockTime = Now
								Else
									AudioControl.LogWaveIn.WriteVerbose("{0} - got {1} bytes from wave in buffer. {2} more bytes waiting in wave in stream buffer", ToString, wavein8.Length, _WaveInBuffer.BufferCount)
									If _WaveInClockTime = Nothing Then
										_WaveInClockTime = Now
										AudioControl.Log.WriteVerbose("{0} - Starting wave in clock at {1:HH:mm:ss.fff}", ToString, _WaveInClockTime)
									End If
								End If
								' The due time advances by exactly one packet, so the schedule
								' follows the buffer rather than loop timing.
								_WaveInClockTime = _WaveInClockTime.Add(_RtpCall(0).Encoder.PacketSize)
							Else
								' While the buffer is still prefetching, a silent frame is used
								' and the clock is not advanced.
								ReDim wavein8(CInt(_WaveIn.SampleRate * _RtpCall(0).Encoder.PacketSize.TotalSeconds * 2) - 1)
							End If

							' Nothing is sent or played until the clock has started from real
							' microphone data.
							If _WaveInClockTime > Nothing Then
								Dim cleanMix As Single()
								Dim waveOut48k As Byte()
								' Must run before SendRTP. It fills each call's
								' LastReceivedBuffer48kPCMFloat, which SendRTP uses for bridging
								' and then clears.
								cleanMix = CreateCleanFeeds()
								SendRTP(wavein8)
								If cleanMix Is Nothing Then
									AudioControl.Log.WriteVerbose("{0} - No wave out mix - filling", ToString)
									' Silent playback is sized to the microphone frame so the
									' output keeps pace with input.
									ReDim waveOut48k(wavein8.Length - 1)
								Else
									waveOut48k = Helper.ConvertFloatTo16bitData(cleanMix)
								End If
								If _WaveOut IsNot Nothing Then
									_WaveOut.Enqueue(waveOut48k)
								End If
								If OutputDebugAudio Then My.Computer.FileSystem.WriteAllBytes(VelroTo.Common.Log.CommonApplicationData & "\audio\waveout" & _Name & ".48k", waveOut48k, True)
								If _RecordFileStream IsNot Nothing Then
									SyncLock _CallRecordingBuffer
										_CallRecordingBuffer.Enqueue(New CallRecordingBufferObjects(wavein8, waveOut48k))
									End SyncLock
									_CallRecordingBufferSignal.Set()
								End If
							End If
						End If
						End SyncLock
					End SyncLock
					' A positive value is the time left until the next packet is due; a negative
					' one means the loop is running late.
					localClock = _WaveInClockTime - Now
					If _WaveIn.SamplesAvailable Then
						AudioControl.Log.WriteVerbose("{0} - More samples available", ToString)
					ElseIf _WaveInClockTime = Nothing Then
						AudioControl.Log.WriteVerbose("{0} - Clock time not set", ToString)
						' Each wait uses at least 1 ms and returns early if samples arrive, so the
						' loop neither spins nor misses incoming data.
						_WaveIn.WaitSamplesAvailable(TimeSpan.FromMilliseconds(1))
					ElseIf localClock.TotalMilliseconds > 0 Then
						AudioControl.Log.WriteVerbose("{0} - Sleeping for upto {1}ms (until {2:HH:mm:ss.fff}) (Packet size:{3}ms)", ToString, localClock.TotalMilliseconds, _WaveInClockTime, slept.TotalMilliseconds)
						_WaveIn.WaitSamplesAvailable(TimeSpan.FromMilliseconds(Math.Max(localClock.TotalMilliseconds, 1)))
					Else
						AudioControl.Log.WriteVerbose("{0} - Sleeping for upto {1}ms (running late for clock {2:HH:mm:ss.fff}) (Packet size:{3}ms)", ToString, 1, _WaveInClockTime, slept.TotalMilliseconds)
						_WaveIn.WaitSamplesAvailable(TimeSpan.FromMilliseconds(1))
					End If
				Catch ex As ThreadAbortException
				Catch ex As Exception
					VelroTo.Common.Log.General.WriteError(ex.ToString)
				End Try
			End While
		Catch ex As ThreadAbortException
		Catch ex As Exception
			VelroTo.Common.Log.General.WriteError(ex.ToString)
		End Try
	End Sub

	''' <summary>
	''' Mixes any pending DTMF into the microphone frame, then encodes and sends one frame per call.
	''' With two or more calls, each call receives the microphone mix plus every other call's last
	''' decoded frame, but never its own. ResamplerFromNative converts each call's audio before
	''' encoding.
	''' </summary>
	Private Sub SendRTP(waveIn48k As Byte())
		Dim cnt As Integer
		Try
			If waveIn48k IsNot Nothing Then
				SyncLock _RtpCall
					If OutputDebugAudio Then My.Computer.FileSystem.WriteAllBytes(VelroTo.Common.Log.CommonApplicationData & "\audio\wavein" & _Name & ".48k", waveIn48k, True)

					Dim waveInFloat48k As Single() = Helper.Convert16bitToFloatData(waveIn48k)
					SyncLock _ToneData
						If _ToneData.Count > 0 Then
							Using tempMix As New Mixer
								tempMix.AddBuffer(waveInFloat48k)
								Dim upperBound As Integer
								' Takes at most one frame of tone samples, e.g. 960 queued against
								' a 1920-sample frame takes 960; the rest of the tone stays queued
								' for the next frames.
								If waveInFloat48k.Length > _ToneData.Count Then
									upperBound = _ToneData.Count
								Else
									upperBound = waveInFloat48k.Length
								End If
								Dim tempData(upperBound - 1) As Single
								For i As Integer = 0 To upperBound - 1
									tempData(i) = _ToneData.Dequeue
								Next
								tempMix.AddBuffer(tempData)
								waveInFloat48k = tempMix.GetMix()
							End Using
						End If
					End SyncLock

					For Each pc As AudioDeviceCallMediaSuite In _RtpCall
						' Bridged case: a call with no decoded frame this interval is logged and
						' left out of the others' mixes.
						If _RtpCall.Count > 1 Then
							'Get a mix of all other participants in the bridge for this participant
							Using mix As New Mixer
								mix.AddBuffer(waveInFloat48k)
								For Each otherPc As AudioDeviceCallMediaSuite In _RtpCall
									If otherPc Is pc Then
										'Do not add the output from this participant into the mix for this participant
									ElseIf otherPc.LastReceivedBuffer48kPCMFloat IsNot Nothing Then
										mix.AddBuffer(otherPc.LastReceivedBuffer48kPCMFloat)
									Else
										AudioControl.Log.WriteLine("{0} - No received data from {1} to add to mix for {2}", ToString, otherPc.ToString, pc.ToString)
									End If
								Next

								'Prepare audio for encoding
								Dim waveOut48kfloat As Single() = mix.GetMix()
								Dim waveOut8bit As Single() = pc.ResamplerFromNative.Resample(waveOut48kfloat)
								Dim waveOut8bit16 As Byte() = Helper.ConvertFloatTo16bitData(waveOut8bit)

								'Encode the audio to an RTP frame
								Using rtpFrame As RTPFrame = pc.Encoder.EncodeToFrame(waveOut8bit16)
									' A Nothing frame means the encoder is still buffering input,
									' so nothing is sent this interval.
									If rtpFrame Is Nothing Then
										'Codec not ready to send yet
										AudioControl.Log.WriteVerbose("{0} - encoder returned no packet", ToString)
									Else
										If OutputDebugAudio Then My.Computer.FileSystem.WriteAllBytes(VelroTo.Common.Log.CommonApplicationData & "\audio\rtpout" & _Name & "-" & cnt & ".enc", rtpFrame.Peek.DataPointer, True)
										pc.RtpOut.Send(rtpFrame)
									End If
								End Using
							End Using
						Else
							'Get the clean feed for this participant
							Dim waveOut48kfloat As Single() = pc.ResamplerFromNative.Resample(waveInFloat48k)
							Dim waveOut8bit16 As Byte() = Helper.ConvertFloatTo16bitData(waveOut48kfloat)
							Using rtpFrame As RTPFrame = pc.Encoder.EncodeToFrame(waveOut8bit16)
								If rtpFrame Is Nothing Then
									'Codec not ready to send yet
									AudioControl.LogRtpOut.WriteVerbose("{0} - encoder returned no packet", ToString)
								Else
									If OutputDebugAudio Then My.Computer.FileSystem.WriteAllBytes(VelroTo.Common.Log.CommonApplicationData & "\audio\rtpout" & _Name & "-" & cnt & ".enc", rtpFrame.Peek.DataPointer, True)
									pc.RtpOut.Send(rtpFrame)
								End If
							End Using
						End If
						' The counter only numbers the debug output files.
						cnt += 1
					Next
					' Clears last frames so audio a call did not send this interval is not mixed
					' again next time.
					For Each pc As AudioDeviceCallMediaSuite In _RtpCall
						pc.LastReceivedBuffer48kPCMFloat = Nothing
					Next
				End SyncLock
			Else
				VelroTo.Common.Log.General.WriteLine("{0} - no WaveIn samples read", ToString)
			End If
		Catch ex As ThreadAbortException
		Catch ex As Exception
			VelroTo.Common.Log.General.WriteError(ex.ToString)
		End Try
	End Sub

	''' <summary>
	''' For each call, takes one packet's worth of decoded samples, e.g. 48000 × 0.02 = 960. If not
	''' enough is decoded, it pulls the next jitter-buffer entry, decodes all its packets and
	''' retries, until a frame is ready or the jitter buffer is empty. The returned mix feeds
	''' playback; RunStream substitutes silence if it is Nothing.
	''' </summary>
	Private Function CreateCleanFeeds() As Single()
		Dim cnt As Integer
		Dim rtpIn As RTPFrame
		Using cleanMix As New Mixer
			SyncLock _RtpCall
				For Each pc As AudioDeviceCallMediaSuite In _RtpCall
					Dim localBuf As Single() = Nothing
					Do
						localBuf = pc.GetRTPBuffer48kFloat(_WaveIn.SampleRate * _RtpCall(0).Encoder.PacketSize.TotalSeconds)
						If localBuf Is Nothing Then
							rtpIn = pc.RtpIn.GetNextBuffer
							If rtpIn Is Nothing Then Exit Do
							Dim pcmBytesDecoded As Integer = 0
							Do
								Dim packet As IRTPPacket = rtpIn.GetNextPacket
								If packet Is Nothing Then Exit Do
								pcmBytesDecoded = pc.AddEncodedBuffer(packet.DataPointer)
								AudioControl.LogRtpIn.WriteVerbose("{0} - {1} - packet {2} taken from jitter buffer and added {3} samples to internal buffer.", ToString, pc.ToString, packet.SequenceNumber, pcmBytesDecoded)
								If OutputDebugAudio Then My.Computer.FileSystem.WriteAllBytes(VelroTo.Common.Log.CommonApplicationData & "\audio\rtpin" & _Name & "-" & cnt & ".enc", packet.DataPointer, True)
							Loop
						End If
					Loop While (localBuf Is Nothing)
					If localBuf IsNot Nothing Then
						pc.LastReceivedBuffer48kPCMFloat = localBuf
						cleanMix.AddBuffer(localBuf)
					Else
						AudioControl.Log.WriteVerbose("{0} - insufficient samples available in RTP in stream buffer ({1} requested)", ToString, CInt(_WaveIn.SampleRate * _RtpCall(0).Encoder.PacketSize.TotalSeconds))
						' Cleared so SendRTP does not bridge a stale frame from this call.
						pc.LastReceivedBuffer48kPCMFloat = Nothing
					End If
					cnt += 1
				Next
			End SyncLock

			Return cleanMix.GetMix
		End Using

	End Function

	''' <summary>
	''' Used as the prefix of log messages and thread names, so _Name must be set before the
	''' constructor builds those.
	''' </summary>
	Public Overrides Function ToString() As String
		Return String.Format("DeviceStream {0}", _Name)
	End Function

	''' <summary>
	''' Holds _StreamLock so the streaming loop is between passes when devices are stopped and
	''' shared state is torn down. The loop then blocks on the reset event until StartStream.
	''' </summary>
	Sub StopStream()
		SyncLock _StreamLock
			VelroTo.Common.Log.General.WriteLine("{0} - stop stream", ToString)
			_RunStream.Reset()
			_WaveIn.Stop()
			If _WaveOut IsNot Nothing Then _WaveOut.Reset()

			'Abort the call recording buffer thread if it is currently running; the packets it
			'had not written yet go into the file before it closes
			If _CallRecordingBufferThread IsNot Nothing Then
				' Joined before draining so the writer thread and this code never dequeue or write
				' to the file at the same time.
				_CallRecordingBufferThread.Abort()
				_CallRecordingBufferThread.Join()
				_CallRecordingBufferThread = Nothing
				While _RecordFileStream IsNot Nothing AndAlso _CallRecordingBuffer.Count > 0
					Dim item As CallRecordingBufferObjects = _CallRecordingBuffer.Dequeue
					Dim mixedBuffer As Byte() = Pan.GetJointStereo(16, item.WaveInBuffer, item.WaveOutBuffer)
					_RecordFileStream.Write(mixedBuffer, 0, mixedBuffer.Length)
				End While
				_CallRecordingBuffer.Clear()
			End If

			'Tear down record file if required
			If _RecordFileStream IsNot Nothing Then
				_RecordFileStream.Flush()
				_RecordFileStream.Dispose()
				_RecordFileStream = Nothing
			End If

			' Pending tones are discarded; StartStream creates a new queue.
			If _ToneData IsNot Nothing Then
				_ToneData.Clear()
				_ToneData = Nothing
			End If

			If _ToneDataResampler IsNot Nothing Then
				_ToneDataResampler.Dispose()
				_ToneDataResampler = Nothing
			End If

			VelroTo.Common.Log.General.WriteLine("{0} - Wave in - discarded {1} bytes", ToString, _WaveInBuffer.DiscardedBytes)
		End SyncLock
	End Sub

	''' <summary>
	''' StopStream must run first so the streaming thread is blocked or between passes before it is
	''' aborted.
	''' </summary>
	Private Sub CleanUp()
		StopStream()
		If _Streaming IsNot Nothing Then
			_Streaming.Abort()
			_Streaming = Nothing
		End If
	End Sub

	Private disposedValue As Boolean = False        ' To detect redundant calls

	' IDisposable
	Protected Overridable Sub Dispose(ByVal disposing As Boolean)
		' Later calls do nothing, because CleanUp has already stopped the streams.
		If Not Me.disposedValue Then
			If disposing Then
				CleanUp()
			End If
		End If
		Me.disposedValue = True
	End Sub

#Region " IDisposable Support "
	' Do not change or add Overridable to these methods.
	' Put cleanup code in Dispose(ByVal disposing As Boolean) above.
	Public Sub Dispose() Implements IDisposable.Dispose
		Dispose(True)
		GC.SuppressFinalize(Me)
	End Sub
#End Region

End Class
