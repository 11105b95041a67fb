Imports StreamCoders.Network
Imports ZenreNo.Audio
Imports ZenreNo.Audio.MediaSuite
Imports Xunit

''' <summary>The rules call audio rests on: the RTP port pool and the jitter buffer.</summary>
Public Class RtpRulesTests
    Public Sub New()
        ResetAudio()
    End Sub

    ''' <summary>Every second port from the low end, handed out from the front, freed ports back at the end, each once.</summary>
    <Fact>
    Public Sub PortPoolHandsOutEvenStepsAndReusesFreedPortsLast()
        Dim pool As New AudioControl.FreeRtpPorts(31100, 31107)
        Assert.Equal({31100, 31102, 31104, 31106}, Enumerable.Range(0, 4).Select(Function(i) pool.GetPort("test")).ToArray())
        Assert.Throws(Of InvalidOperationException)(Function() pool.GetPort("test"))
        pool.FreePort("test", 31102)
        pool.FreePort("test", 31102)
        pool.FreePort("test", 31108)
        pool.FreePort("test", 31100)
        Assert.Equal(31102, pool.PeekPort())
        Assert.Equal({31102, 31100}, {pool.GetPort("test"), pool.GetPort("test")})
        Assert.Throws(Of InvalidOperationException)(Function() pool.PeekPort())
    End Sub

    Private Shared Function Packet(ByVal sequence As Integer, ByVal timestamp As UInteger) As RTPPacket
        Return New RTPPacket With {.SequenceNumber = CUShort(sequence), .Timestamp = timestamp, .PayloadType = 8, .SSRC = 1, .DataPointer = New Byte(159) {}}
    End Function

    ''' <summary>Frames come out in timestamp order, also across its wrap, packets of one timestamp together, the oldest dropped past the jitter allowed.</summary>
    <Fact>
    Public Sub JitterBufferReordersGroupsAndDropsTheOldest()
        Using buffer As New JitterBuffer("test", TimeSpan.Zero, TimeSpan.FromMilliseconds(40), 8000, 100)
            For Each p As RTPPacket In {Packet(3, 480), Packet(1, 160), Packet(2, 320), Packet(4, 320)}
                buffer.Add(p)
            Next
            Dim frame As RTPFrame = buffer.GetCompleteFrame()
            Assert.Equal(1, CInt(frame.LowestSequenceNumber))
            frame = buffer.GetCompleteFrame()
            Assert.Equal({2, 2}, {CInt(frame.LowestSequenceNumber), frame.PacketCount})
            Assert.Equal(3, CInt(buffer.GetCompleteFrame().LowestSequenceNumber))
            Assert.Null(buffer.GetCompleteFrame())

            ' 60 ms from the oldest to the newest is more than the 40 ms allowed: the oldest goes.
            For Each p As RTPPacket In {Packet(8, 1120), Packet(5, 640), Packet(7, 960), Packet(6, 800)}
                buffer.Add(p)
            Next
            Assert.Equal(6, CInt(buffer.GetCompleteFrame().LowestSequenceNumber))
            Assert.Equal(1UI, buffer.DiscardedFrames)
        End Using

        ' Two frames 20 ms apart either side of the 32-bit timestamp wrap: in order, none dropped.
        Using buffer As New JitterBuffer("test", TimeSpan.Zero, TimeSpan.FromMilliseconds(40), 8000, 100)
            buffer.Add(Packet(2, 64UI))
            buffer.Add(Packet(1, UInteger.MaxValue - 95UI))
            Assert.Equal({1, 2}, {CInt(buffer.GetCompleteFrame().LowestSequenceNumber), CInt(buffer.GetCompleteFrame().LowestSequenceNumber)})
            Assert.Equal(0UI, buffer.DiscardedFrames)
        End Using
    End Sub
End Class
