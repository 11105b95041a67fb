' Reorders incoming RTP packets by timestamp and releases them one frame at a time after an
' initial prefetch delay. Add groups packets that share a timestamp into one RTPFrame, kept in a
' sorted list ordered by a 32-bit wrap-aware comparer. GetCompleteFrame drops the oldest frames
' while the buffered span exceeds the maximum jitter, then hands out the oldest remaining frame.
' Both lock the sorted list, so one thread can add while another reads. Reset empties the buffer
' and restarts the prefetch.
Imports StreamCoders.Network
Imports VelroTo.Common

Public Class JitterBuffer
	Implements IDisposable

	''' <summary>
	''' Keyed by RTP timestamp, so the earliest frame sits at index 0.
	''' </summary>
	Private _JitterBuffer As New SortedList(Of UInteger, RTPFrame)(New RtpTimestampComparer)
    ''' <summary>
    ''' Arrival time of the first packet since construction or Reset. The default value means no
    ''' packet has arrived yet.
    ''' </summary>
    Private _RtpClockStart As Date
	Private _Prefetch As TimeSpan
    Private _MaxJitter As TimeSpan
	Private _TimeCodeSampleRate As UInteger
	Private _Description As String
    Private _DiscardedFrames As UInteger
    Private _MaxBuffers As Integer
    Private _MaximumAchievedJitter As TimeSpan

	Public Sub New(ByVal description As String, ByVal prefetch As TimeSpan, ByVal maxJitter As TimeSpan, ByVal timeCodeSampleRate As UInteger, ByVal maxBuffers As Integer)
		_Description = description
		_Prefetch = prefetch
        _MaxJitter = maxJitter
		_TimeCodeSampleRate = timeCodeSampleRate
        _MaxBuffers = maxBuffers
	End Sub

	Public Sub Add(ByVal packet As RTPPacket)

        Dim RtpPacketReceived As Date = Now

        If packet Is Nothing Then Exit Sub
		' Only the first packet starts the prefetch clock.
		If _RtpClockStart = Nothing Then
			_RtpClockStart = Now
		End If

		If AudioControl.LogRtpIn.Level >= TraceLevel.Verbose Then AudioControl.LogRtpIn.WriteVerbose("{0} - packet received (Payload:{1}, Seq:{2}, SSRC:{3}, Timestamp:{4}, Length:{5})", ToString, packet.PayloadType, packet.SequenceNumber, packet.SSRC, packet.Timestamp, packet.DataSize)

        SyncLock _JitterBuffer
            ' The check runs before insertion, so the list can hold one frame more than
            ' maxBuffers. Packets beyond that are counted as discarded, not queued.
            If _JitterBuffer.Count > _MaxBuffers Then
                AudioControl.LogRtpIn.WriteWarning("{0} - packet received - not adding to jitter buffer - too many packets (Payload:{1}, Seq:{2}, SSRC:{3}, Timestamp:{4}, Length:{5})", ToString, packet.PayloadType, packet.SequenceNumber, packet.SSRC, packet.Timestamp, packet.DataSize)
                _DiscardedFrames += 1
            Else
                Dim RtpFrame As RTPFrame = Nothing

                ' Packets with the same timestamp belong to one frame and are appended to it.
                If _JitterBuffer.TryGetValue(packet.Timestamp, RtpFrame) = True Then
                    RtpFrame.AddPacket(packet)
                Else
                    RtpFrame = New RTPFrame
                    RtpFrame.AddPacket(packet)
                    _JitterBuffer.Add(packet.Timestamp, RtpFrame)
                End If
            End If
        End SyncLock

        ' Timing starts before the lock, so this warning also covers time spent waiting for it.
        If Now - RtpPacketReceived > TimeSpan.FromMilliseconds(20) Then
            VelroTo.Common.Log.General.WriteWarning("{0} - Add - Excessive processing time after lock - {1}ms", ToString, (Now - RtpPacketReceived).TotalMilliseconds)
        End If

    End Sub

    Public Function GetCompleteFrame() As RTPFrame
        Dim GetFrame As Date = Now 'Debug - measure excessive time after lock aquired

        If _RtpClockStart = Nothing Then
            AudioControl.LogRtpIn.WriteVerbose("{0} - No jitter buffers received yet.", ToString, _JitterBuffer.Count, _Prefetch.TotalMilliseconds)
            Return Nothing
        ElseIf _RtpClockStart + _Prefetch > Now Then
            AudioControl.LogRtpIn.WriteVerbose("{0} - No jitter buffers available - prefetching. Frames in buffer:{1}. Jitter buffer prefetch:{2}ms", ToString, _JitterBuffer.Count, _Prefetch.TotalMilliseconds)
            Return Nothing
        End If

        SyncLock _JitterBuffer
            If Now - GetFrame > TimeSpan.FromMilliseconds(20) Then
                VelroTo.Common.Log.General.WriteWarning("{0} - GetCompleteFrame - Excessive processing time entering lock - {1}ms", ToString, (Now - GetFrame).TotalMilliseconds)
            End If

            Dim JitterSpan As TimeSpan = GetJitterSpan()
            If JitterSpan > _MaximumAchievedJitter Then _MaximumAchievedJitter = JitterSpan

            ' Drops the oldest frames until the span fits. The span becomes zero once one frame
            ' remains, so the loop ends as long as maxJitter is not negative.
            While JitterSpan > _MaxJitter
                Dim RtpFrame As RTPFrame
                Dim FirstTimestamp As UInteger = _JitterBuffer.Keys(0)
                RtpFrame = _JitterBuffer(FirstTimestamp)

                AudioControl.LogRtpIn.WriteWarning("{0} - Discarding frame:{2} SSRC:{1} ({3} frames/{4}ms in jitter buffer - exceeds max size of {5}ms)", ToString, RtpFrame.Peek.SSRC, RtpFrame.LowestSequenceNumber, _JitterBuffer.Count, JitterSpan.TotalMilliseconds, _MaxJitter.TotalMilliseconds)

                _JitterBuffer.Remove(FirstTimestamp)
                JitterSpan = GetJitterSpan()
                _DiscardedFrames += 1
            End While

            If _JitterBuffer.Count > 0 Then
                Dim ReturnTimestamp As UInteger = _JitterBuffer.Keys(0)
                Dim RtpFrame As RTPFrame = _JitterBuffer(ReturnTimestamp)
                _JitterBuffer.Remove(ReturnTimestamp)

                AudioControl.LogRtpIn.WriteVerbose("{0} - Frame retrieved from buffer (Size:{1}, Age:{2}). Remaining frames: {3}/{4}ms.", ToString, RtpFrame.TotalPayloadSize, RtpFrame.Age, _JitterBuffer.Count, JitterSpan.TotalMilliseconds)

                Return RtpFrame
            Else
                Return Nothing
            End If
        End SyncLock

    End Function

    Public ReadOnly Property DiscardedFrames() As UInteger
        Get
            Return _DiscardedFrames
        End Get
    End Property

    Public ReadOnly Property MaximumAchievedJitter() As TimeSpan
        Get
            Return _MaximumAchievedJitter
        End Get
    End Property

    ''' <summary>
    ''' The time between the oldest and newest buffered frames is their timestamp difference divided
    ''' by the clock rate. With a 48000 clock, a first timestamp of 2^32 - 960 and a last of 960
    ''' give 1920 ticks, which is 40 ms. With fewer than two frames the result is a zero span.
    ''' </summary>
    Private Function GetJitterSpan() As TimeSpan
        If _JitterBuffer.Count > 1 Then
            Dim RtpFrames(_JitterBuffer.Count - 1) As RTPFrame
            _JitterBuffer.Values.CopyTo(RtpFrames, 0)

            Dim FirstTimestamp As UInteger = RtpFrames(0).Timestamp
            Dim LastTimestamp As UInteger = RtpFrames(_JitterBuffer.Count - 1).Timestamp
            ' Keys are sorted in wrapping timestamp order, so the difference is taken modulo 2^32.
            Dim TimestampDiff As UInteger = CUInt((CLng(LastTimestamp) - CLng(FirstTimestamp)) And &HFFFFFFFFL)
            Dim Span As TimeSpan = TimeSpan.FromSeconds(TimestampDiff / _TimeCodeSampleRate)

            Return Span
        Else
            Return Nothing
        End If
    End Function

    Public Sub Reset()
        SyncLock _JitterBuffer
            AudioControl.LogRtpIn.WriteVerbose("{0} - Clear jitter", ToString)

            ' Clearing the start time makes GetCompleteFrame return Nothing until a new packet
            ' arrives and its prefetch period elapses.
            _RtpClockStart = Nothing

            _DiscardedFrames = Nothing
            _MaximumAchievedJitter = Nothing

            _JitterBuffer.Clear()
        End SyncLock
    End Sub

    Private Sub CleanUp()
        If _JitterBuffer Is Nothing = False Then
            _JitterBuffer.Clear()
            _JitterBuffer = Nothing
        End If
    End Sub

    Public Overrides Function ToString() As String
        Return String.Format("JitterBuffer {0}", _Description)
    End Function

    ''' <summary>
    ''' Orders RTP timestamps so that a timestamp past the 32-bit wrap sorts after older ones.
    ''' </summary>
    Private Class RtpTimestampComparer
        Implements IComparer(Of UInteger)

        ''' <summary>
        ''' Takes x - y modulo 2^32; a difference in the lower half of that range means x is later.
        ''' For example, x = 5 and y = 2^32 - 5 give 10, so x sorts after y. This ordering is
        ''' consistent only while all buffered timestamps lie within 2^31 of each other.
        ''' </summary>
        Public Function Compare(ByVal x As UInteger, ByVal y As UInteger) As Integer Implements IComparer(Of UInteger).Compare
            Dim Diff As Long = (CLng(x) - CLng(y)) And &HFFFFFFFFL
            If Diff = 0 Then Return 0
            If Diff < &H80000000L Then Return 1
            Return -1
        End Function
    End Class

#Region "IDisposable Support"
    Private disposedValue As Boolean = False        ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then CleanUp()
        End If
        Me.disposedValue = True
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region
End Class
