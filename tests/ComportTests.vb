''' <summary>
''' The rules of Comport's framed link protocol, against a raw peer.
''' </summary>
Public Class ComportTests
    Private Const Ack As String = "F9F8F7F6"
    Private Const Nack As String = "E1E0DFDE"

    <Fact>
    Public Sub FramesGoOneAtATimeAndNackResendsTheLast()
        Using peer As New RawPeer("COM50")
            Dim port As New Comport("COM50")
            port.Open()
            port.Send({1, 2, 3})
            port.Send({4})
            Assert.Equal("FDFCFBFA" & "0100" & "0300" & "010203" & "0600", peer.Take())
            Assert.False(port.sendbuffEmpty)
            peer.Write(Ack)
            Dim second = peer.Take()
            Assert.Equal("FDFCFBFA" & "0200" & "0100" & "04" & "0400", second)
            peer.Write(Nack)
            Assert.Equal(second, peer.Take())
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
            peer.Write("FDFCFBFA" & "0100" & "0200" & "FF02" & "0101")
            Assert.Equal(Ack, peer.Take())
            Assert.Equal(New Byte() {&HFF, 2, 1, 1}, message)
            port.Close()
        End Using
    End Sub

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
            port.Send({1})
            Assert.Equal("", peer.Take())
        End Using
    End Sub
End Class
