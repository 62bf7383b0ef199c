' Stand-in for one handheld scanner on a USB cable. Plugging in makes a pseudo-terminal pair (socat)
' whose one end is linked as COMn in the current folder, and writes COMn.pnp for the host stand-in;
' the device then speaks the device side of the link protocol on the other end.
' Usage: ScannerDevice.exe COMn [serial] [version] [hardware id], then commands on standard input:
' scan TEXT, connect, send TEXT, disconnect, suspend, unplug, plug, quit.
Imports System.IO
Imports System.Text
Imports System.Threading

Public Class ScannerDevice
    Private Shared ReadOnly START_MARK As Byte() = {&HFD, &HFC, &HFB, &HFA}
    Private Shared ReadOnly ACK As Byte() = {&HF9, &HF8, &HF7, &HF6}
    Private Shared ReadOnly NACK As Byte() = {&HE1, &HE0, &HDF, &HDE}
    Private Shared ReadOnly DISCONNECT_REQ As Byte() = {&HF5, &HF4, &HF3, &HF2}
    Private Shared ReadOnly SUSPEND_REQ As Byte() = {&HF1, &HF0, &HEF, &HEE}
    Private Shared ReadOnly CodeNames As New Dictionary(Of String, String) From {
        {"F9F8F7F6", "ACK"}, {"E1E0DFDE", "NACK"}, {"F5F4F3F2", "DISCONNECT_REQ"}, {"F1F0EFEE", "SUSPEND_REQ"},
        {"EDECEBEA", "KEEP_CONNECTION_REQ"}, {"E9E8E7E6", "SUSPEND_ACK"}, {"E5E4E3E2", "DISCONNECT_ACK"}}

    Public ReadOnly PortName As String
    Public ReadOnly SerialNo As String
    Public ReadOnly Version As String
    Public ReadOnly HardwareID As String

    ''' <summary>
    ''' Each received data payload (as text, or hex where it is not printable ASCII) and each
    ''' received 4-byte code by its name.
    ''' </summary>
    Public Event Printed(line As String)

    Private socat As Process
    Private deviceEnd As String
    Private writer As FileStream
    Private ReadOnly sendLock As New Object
    Private ReadOnly sendQueue As New Queue(Of Byte())
    Private sendSeqNo As UShort
    Private waitingAck As Boolean
    Private lastFrame As Byte()
    Private connectMessage As String

    Public Sub New(portName As String, Optional serialNo As String = Nothing, Optional version As String = Nothing, Optional hardwareID As String = Nothing)
        Me.PortName = portName
        Me.SerialNo = If(serialNo, "SN" & portName.Substring(3))
        Me.Version = If(version, "TH15J12U")
        Me.HardwareID = If(hardwareID, "USB\VID_065A&PID_A002&REV_5000")
    End Sub

    Public Shared Sub Main(args As String())
        Dim device = New ScannerDevice(args(0), args.ElementAtOrDefault(1), args.ElementAtOrDefault(2), args.ElementAtOrDefault(3))
        AddHandler device.Printed, AddressOf Console.WriteLine
        device.Plug()
        Do
            Dim words = (If(Console.ReadLine(), "quit") & " ").Split(New Char() {" "c}, 2)
            Select Case words(0)
                Case "scan" : device.Scan(words(1).Trim())
                Case "connect" : device.Connect()
                Case "send" : device.Send(Encoding.ASCII.GetBytes(words(1).TrimEnd()))
                Case "disconnect" : device.Disconnect()
                Case "suspend" : device.Suspend()
                Case "unplug" : device.Unplug()
                Case "plug" : device.Plug()
                Case "quit" : Exit Do
            End Select
        Loop
        device.Unplug()
    End Sub

    Public Sub Plug()
        deviceEnd = Path.Combine(Path.GetTempPath(), "scanner-" & Guid.NewGuid().ToString("N"))
        socat = Process.Start(New ProcessStartInfo("socat", $"pty,raw,echo=0,link={PortName} pty,raw,echo=0,link={deviceEnd}") With {.UseShellExecute = False})
        Do Until File.Exists(PortName) AndAlso File.Exists(deviceEnd)
            Thread.Sleep(10)
        Loop
        Dim reader As New FileStream(deviceEnd, FileMode.Open, FileAccess.Read, FileShare.ReadWrite, 1)
        writer = New FileStream(deviceEnd, FileMode.Open, FileAccess.Write, FileShare.ReadWrite, 1)
        SyncLock sendLock
            sendSeqNo = 0
            waitingAck = False
            sendQueue.Clear()
        End SyncLock
        Dim readThread As New Thread(Sub() ReadLoop(reader)) With {.IsBackground = True}
        readThread.Start()
        File.WriteAllLines(PortName & ".tmp", {$"Name=USB Serial Device ({PortName})", "ClassGuid={4d36e978-e325-11ce-bfc1-08002be10318}", $"DeviceID={HardwareID}\{SerialNo}", $"HardwareID={HardwareID}"})
        File.Move(PortName & ".tmp", PortName & ".pnp")
    End Sub

    Public Sub Unplug()
        If socat Is Nothing Then Return
        File.Delete(PortName & ".pnp")
        socat.Kill()
        socat.WaitForExit()
        socat = Nothing
        writer.Dispose()
        File.Delete(PortName)
        File.Delete(deviceEnd)
    End Sub

    ''' <summary>
    ''' What the camera reads from a QR code: a bridge code is answered with the connect message.
    ''' </summary>
    Public Sub Scan(text As String)
        If text.StartsWith("BRIDGEUSBM:") OrElse text.StartsWith("BRIDGEUSBT:") Then
            connectMessage = "CONNUSB" & text.Substring(9, 1) & ":" & text.Substring(11) & ":" & SerialNo & ":" & Version & vbLf
            Connect()
        End If
    End Sub

    Public Sub Connect()
        If connectMessage IsNot Nothing Then Send(Encoding.ASCII.GetBytes(connectMessage))
    End Sub

    Public Sub Disconnect()
        Write(DISCONNECT_REQ)
    End Sub

    Public Sub Suspend()
        Write(SUSPEND_REQ)
    End Sub

    ''' <summary>
    ''' Queues a data frame: start mark, sequence number from 1, length, payload, 16-bit byte sum.
    ''' </summary>
    Public Sub Send(payload As Byte())
        SyncLock sendLock
            sendSeqNo += 1US
            Dim frame As New List(Of Byte)(START_MARK)
            frame.AddRange(BitConverter.GetBytes(sendSeqNo))
            frame.AddRange(BitConverter.GetBytes(CUShort(payload.Length)))
            frame.AddRange(payload)
            frame.AddRange(BitConverter.GetBytes(CUShort(payload.Sum(Function(b) CInt(b)) And &HFFFF)))
            sendQueue.Enqueue(frame.ToArray())
            SendNext()
        End SyncLock
    End Sub

    Private Sub SendNext()
        If Not waitingAck AndAlso sendQueue.Count > 0 Then
            lastFrame = sendQueue.Dequeue()
            waitingAck = True
            Write(lastFrame)
        End If
    End Sub

    Private Sub Write(data As Byte())
        SyncLock writer
            writer.Write(data, 0, data.Length)
            writer.Flush()
        End SyncLock
    End Sub

    Private Sub ReadLoop(reader As FileStream)
        Dim buffer As New List(Of Byte)
        Dim chunk(8191) As Byte
        Try
            Do
                Dim n = reader.Read(chunk, 0, chunk.Length)
                If n <= 0 Then Exit Do
                buffer.AddRange(chunk.Take(n))
                Do While TakeFrame(buffer)
                Loop
            Loop
        Catch ex As IOException
            ' Unplugged.
        Finally
            reader.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Takes one 4-byte code or one data frame off the front of the buffer; False while more bytes
    ''' are needed. A valid frame is acknowledged with ACK, one with a bad sum with NACK.
    ''' </summary>
    Private Function TakeFrame(buffer As List(Of Byte)) As Boolean
        If buffer.Count < 4 Then Return False
        Dim code = String.Concat(buffer.Take(4).Select(Function(b) b.ToString("X2")))
        If code <> "FDFCFBFA" Then
            buffer.RemoveRange(0, 4)
            Dim name = If(CodeNames.ContainsKey(code), CodeNames(code), code)
            SyncLock sendLock
                If name = "ACK" Then
                    waitingAck = False
                    SendNext()
                ElseIf name = "NACK" AndAlso waitingAck Then
                    Write(lastFrame)
                End If
            End SyncLock
            RaiseEvent Printed(name)
            Return True
        End If
        If buffer.Count < 8 Then Return False
        Dim length = buffer(6) + buffer(7) * 256
        If buffer.Count < 10 + length Then Return False
        Dim payload = buffer.GetRange(8, length).ToArray()
        Dim sum = buffer(8 + length) + buffer(9 + length) * 256
        buffer.RemoveRange(0, 10 + length)
        If sum <> (payload.Sum(Function(b) CInt(b)) And &HFFFF) Then
            Write(NACK)
            RaiseEvent Printed("bad checksum")
        Else
            Write(ACK)
            RaiseEvent Printed(If(payload.All(Function(b) b >= &H20 AndAlso b < &H7F), Encoding.ASCII.GetString(payload), BitConverter.ToString(payload)))
        End If
        Return True
    End Function
End Class
