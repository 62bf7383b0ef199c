''' <summary>
''' The rules of Comport's framed link protocol, against a raw peer.
''' </summary>
Public Class ComportTests
    ''' <summary>
    ''' Link codes are kept as hex strings because RawPeer's Write and Take take and return hex text
    ''' here.
    ''' </summary>
    Private Const Ack As String = "F9F8F7F6"
    Private Const Nack As String = "E1E0DFDE"

    <Fact>
    Public Sub FramesGoOneAtATimeAndNackResendsTheLast()
        Using peer As New RawPeer("COM50")
            Dim port As New Comport("COM50")
            port.Open()
            port.Send({1, 2, 3})
            port.Send({4})
            port.Send({5})
            ' The frame for {1, 2, 3} is the start mark, then sequence 1 as 0100 (low byte first),
            ' then length 3 as 0300, then the payload, then the sum 1+2+3 = 6 as 0600.
            Assert.Equal("FDFCFBFA" & "0100" & "0300" & "010203" & "0600", peer.Take())
            ' The port is not empty yet, because the frames for {4} and {5} wait in its queue
            ' until this frame is acknowledged.
            Assert.False(port.sendbuffEmpty)
            peer.Write(Ack)
            Dim second = peer.Take()
            Assert.Equal("FDFCFBFA" & "0200" & "0100" & "04" & "0400", second)
            peer.Write(Nack)
            ' A NACK makes the port resend the last frame byte for byte, with the same sequence
            ' number.
            Assert.Equal(second, peer.Take())
            peer.Write(Ack)
            Assert.Equal("FDFCFBFA" & "0300" & "0100" & "05" & "0500", peer.Take())
            peer.Write(Ack)
            RunningProgram.WaitUntil(Function() port.sendbuffEmpty)
            port.Close()
        End Using
    End Sub

    <Fact>
    Public Sub ValidFrameIsAcknowledgedAndDeliveredWithItsChecksum()
        Using peer As New RawPeer("COM51")
            Dim port As New Comport("COM51")
            Dim message As Byte() = Nothing
            AddHandler port._ReceivedEvent, Sub(e) message = e.Message
            port.Open()
            ' The payload FF 02 sums to 255 + 2 = 257 = 0x0101, which is written low byte first as
            ' 0101.
            peer.Write("FDFCFBFA" & "0100" & "0200" & "FF02" & "0101")
            Assert.Equal(Ack, peer.Take())
            ' The delivered message holds the payload followed by its two checksum bytes.
            Assert.Equal(New Byte() {&HFF, 2, 1, 1}, message)
            ' Two frames arrive in one write and each gets its own ACK. The message seen last is
            ' payload 08 with checksum 08 00.
            peer.Write("FDFCFBFA" & "0200" & "0100" & "07" & "0700" & "FDFCFBFA" & "0300" & "0100" & "08" & "0800")
            Assert.Equal(Ack & Ack, peer.Take())
            Assert.Equal(New Byte() {8, 8, 0}, message)
            port.Close()
        End Using
    End Sub

    <Fact>
    Public Sub SequenceNumbersWrapFrom65535ToZero()
        Using peer As New RawPeer("COM53")
            Dim port As New Comport("COM53")
            Dim received = 0
            AddHandler port._ReceivedEvent, Sub(e) received += 1
            port.Open()
            ' Frame i carries i as its sequence number, low byte first and masked to 16 bits, so
            ' 65535 is FFFF and 65536 becomes 0000, the wrap to zero.
            peer.Write(String.Concat(Enumerable.Range(1, 65536).Select(Function(i) "FDFCFBFA" & (i And &HFF).ToString("X2") & (i >> 8 And &HFF).ToString("X2") & "0100" & "01" & "0100")))
            RunningProgram.WaitUntil(Function() received = 65536, 60)
            ' Every frame was acknowledged, which gives 65536 ACKs of eight hex characters each.
            Assert.Equal(65536 * Ack.Length, peer.Take().Length)
            port.Close()
        End Using
        Using device As New Scanner("COM54")
            Dim delivered = 0
            ' Payload byte 1 is not printable, so the scanner prints each delivery in hex as 01.
            AddHandler device.Printed, Sub(line) If line = "01" Then delivered += 1
            Dim port As New Comport("COM54")
            port.Open()
            For i = 1 To 65536
                port.Send({1})
            Next
            RunningProgram.WaitUntil(Function() delivered = 65536, 120)
            port.Close()
        End Using
    End Sub

    ''' <summary>
    ''' The three cases are a checksum of 7 where the bytes sum to 6, sequence 2 where 1 is due, and
    ''' a length of 65535.
    ''' </summary>
    <Theory>
    <InlineData("FDFCFBFA" & "0100" & "0300" & "010203" & "0700")>
    <InlineData("FDFCFBFA" & "0200" & "0300" & "010203" & "0600")>
    <InlineData("FDFCFBFA" & "0100" & "FFFF")>
    Public Sub BadFrameRaisesErrorAndClosesThePort(frame As String)
        Using peer As New RawPeer("COM52")
            Dim port As New Comport("COM52")
            Dim errored As New ManualResetEventSlim
            AddHandler port._ErrorEvent, Sub(e) errored.Set()
            port.Open()
            peer.Write(frame)
            Assert.True(errored.Wait(5000))
            ' After the error the port is closed, so this send puts nothing on the line.
            port.Send({1})
            Assert.Equal("", peer.Take())
        End Using
    End Sub
End Class
