' Bridges two USB serial devices, a master and a target, so data can be relayed between them.
' UpdatePhase walks a phase machine: wait for a first port, show a QR code carrying a random
' session ID, and accept the master's CONNUSBM reply if it echoes that ID. The same steps then run
' for the target with CONNUSBT, after which BridgeReady relays data in both directions.
' ComportMngr raises connected, disconnected, error and received events, and each handler branches
' on BridgePhase, which only UpdatePhase assigns. Error dialogs are deferred through a timer, and
' two nested classes animate the progress label and blink the device labels.
Imports System.Threading
Imports ThoughtWorks.QRCode.Codec

Public Class Form1
    ''' <summary>
    ''' When True, Form1_Load opens Form3, and ComportMngr_ReceivedEvent appends a timestamped line
    ''' to Form3.TextBox1 for each target disconnect request.
    ''' </summary>
    Public Shared showLogWindow As Boolean = False

    ''' <summary>
    ''' Master and target labels have their own colors. The connect, progress, restart, transmit and
    ''' button colors hold the same value but are separate fields, so each can be changed on its
    ''' own.
    ''' </summary>
    Private Shared colorDeviceMaster As Color = Color.FromArgb(118, 157, 33)
    Private Shared colorDeviceTarget As Color = Color.FromArgb(241, 147, 25)
    Private Shared colorConnect As Color = Color.FromArgb(79, 129, 189)
    Private Shared colorProgress As Color = Color.FromArgb(79, 129, 189)
    Private Shared colorRestart As Color = Color.FromArgb(79, 129, 189)
    Private Shared colorTransmit As Color = Color.FromArgb(79, 129, 189)
    Public Shared colorButton As Color = Color.FromArgb(79, 129, 189)

    ''' <summary>
    ''' WithEvents lets the Handles clauses below bind to the manager's Connected, Disconnected,
    ''' Error and Received events.
    ''' </summary>
    Private WithEvents ComportMngr As ComportManager
    ''' <summary>
    ''' Members are listed in the order a normal session passes through them.
    ''' WaitReconnectionAfterUpdate is entered only from BridgeReady.
    ''' </summary>
    Private Enum phase
        DetectUSBFromMaster
        WaitConnMsgFromMaster
        DetectUSBFromTarget
        WaitConnMsgFromTarget
        WaitReconnectionAfterUpdate
        BridgeReady
    End Enum
    Private progressDisplay As progress
    Private LB_MasterEffector As TextEffector
    Private LB_TargetEffector As TextEffector
    Private BridgePhase As phase
    Private MasterPort As Comport
    ''' <summary>
    ''' A random 16-bit ID shown in both the master and target QR codes. A CONNUSBM or CONNUSBT
    ''' reply is accepted only when its parsed session equals this value, so the target must echo
    ''' the master's ID.
    ''' </summary>
    Private MasterSessionID As UInt16
    Private MasterSerialNo As String = ""
    Private MasterVer As String = ""
    ''' <summary>
    ''' Both reconnect flags are used only in WaitReconnectionAfterUpdate. Whichever device re-sends
    ''' its connect message second, after its partner's flag is already True, restores BridgeReady.
    ''' </summary>
    Private MasterReconnected As Boolean
    Private TargetPort As Comport
    Private TargetSerialNo As String = ""
    Private TargetVer As String = ""
    Private TargetReconnected As Boolean
    ''' <summary>
    ''' Holds the text between ErrorDialog and TimerErrorDialog_Tick. A second ErrorDialog call
    ''' before the tick overwrites it.
    ''' </summary>
    Private errorMsg As String

    ' デバイス変化イベント
    Const WM_DEVICECHANGE As UInt32 = &H219

    ''' <summary>
    ''' The EULA check runs before any setup. If the form closes here, ComportMngr is never created,
    ''' which is why WndProc tests it for Nothing.
    ''' </summary>
    Private Sub Form1_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Dim EULA As Form2

        If showLogWindow Then
            Form3.Show()
        End If

        If My.Settings.AcceptEULA = False Then
            EULA = New Form2
            EULA.ShowDialog()
            ' Any result other than OK closes the form and skips all remaining initialisation.
            If EULA.DialogResult <> DialogResult.OK Then
                Close()
                Exit Sub
            End If
            EULA.Dispose()
        End If

        LB_MasterDevice.ForeColor = colorDeviceMaster
        LB_TargetDevice.ForeColor = colorDeviceTarget
        BT_Exit.ForeColor = colorButton

        ' Setting the minimum and maximum size to the current size prevents resizing. The centred
        ' positions computed below are calculated only once and rely on this.
        Me.MaximumSize = Me.Size
        Me.MinimumSize = Me.Size

        ' Centres the label horizontally. The "/" operator yields a Double that VB rounds to an
        ' Integer using banker's rounding. For example, a panel 301 wide and a label 100 wide give
        ' 201 / 2 = 100.5, which rounds to 100.
        LB_MasterDevice.Location = New Point((PanelMaster.Width - LB_MasterDevice.Width) / 2, 0)
        LB_TargetDevice.Location = New Point((PanelTarget.Width - LB_TargetDevice.Width) / 2, 0)
        ' Centres the label vertically, then moves it up 8 pixels.
        LB_Master.Location = New Point(LB_Master.Location.X, (PanelMaster.Height - LB_Master.Height) / 2 - 8)
        LB_Target.Location = New Point(LB_Target.Location.X, (PanelTarget.Height - LB_Target.Height) / 2 - 8)
        ' Serial-number labels sit centred, 32 pixels above the bottom of their panel.
        LB_MasterSN.Location = New Point((PanelMaster.Width - LB_MasterSN.Width) / 2, PanelMaster.Height - 32)
        LB_TargetSN.Location = New Point((PanelTarget.Width - LB_TargetSN.Width) / 2, PanelTarget.Height - 32)

        LB_MasterSN.ForeColor = colorConnect
        LB_TargetSN.ForeColor = colorConnect

        ' ガイダンスメッセージ領域
        LB_Guidance.Location = New Point(10, LB_Guidance.Location.Y)
        ' With AutoSize off, the guidance label keeps a fixed 80-pixel height and a 10-pixel
        ' margin on each side, so long messages wrap instead of widening the form.
        LB_Guidance.AutoSize = False
        LB_Guidance.Size = New Size(Me.ClientSize.Width - 20, 80)

        LB_MasterEffector = New TextEffector(LB_Master)
        LB_TargetEffector = New TextEffector(LB_Target)

        progressDisplay = New progress(LB_Progress)

        ' The manager must exist before UpdatePhase, which calls RemovePort and ForceUpdatePorts
        ' on it.
        ComportMngr = New ComportManager(Me)
        ComportMngr.EnableUsb = True

        ' Starting phase. It also asks the manager to re-read the port list right away.
        UpdatePhase(phase.DetectUSBFromMaster)

        Thread.CurrentThread.Priority = ThreadPriority.AboveNormal
    End Sub

    Private Sub BT_Exit_Click(sender As Object, e As EventArgs) Handles BT_Exit.Click
        Me.Close()
    End Sub

    ''' <summary>
    ''' Opens the same Form2 used as the EULA dialog, but modeless through its default instance.
    ''' </summary>
    Private Sub Label1_Click(sender As Object, e As EventArgs) Handles Label1.Click
        Form2.Show()
    End Sub


    ''' <summary>
    ''' Each case releases the ports the new phase no longer owns, rebuilds the labels and QR
    ''' images, and then records the phase. The timer is switched off first, so any phase change
    ''' cancels a pending reconnection timeout. Only WaitReconnectionAfterUpdate re-arms it.
    ''' </summary>
    Private Sub UpdatePhase(newPhase As phase)
        TimerWaitReconnection.Enabled = False

        Select Case newPhase
            Case phase.DetectUSBFromMaster
                ' Both ports are handed back through RemovePort and forgotten, so the next
                ' handshake starts with no port adopted.
                If MasterPort IsNot Nothing Then
                    ComportMngr.RemovePort(MasterPort.portName)
                    MasterPort = Nothing
                End If
                If TargetPort IsNot Nothing Then
                    ComportMngr.RemovePort(TargetPort.portName)
                    TargetPort = Nothing
                End If
                ' Asks the manager to re-read the port list now instead of waiting for the next
                ' device-change message.
                ComportMngr.ForceUpdatePorts()

                BT_Exit.Enabled = True

                HideStateDisplay()

                LB_Guidance.Text = My.Resources.Resource1.MsgConnectUsbCable

                PanelTarget.Enabled = False
                PB_Target.Visible = False
                LB_TargetEffector.Visible = False
                LB_TargetSN.Visible = False

                PB_Master.Visible = False
                LB_Master.Text = "Waiting USB..."
                LB_Master.Location = New Point((PanelMaster.Width - LB_Master.Width) / 2, LB_Master.Location.Y)
                LB_Master.ForeColor = colorDeviceMaster
                LB_MasterEffector.Visible = True
                LB_MasterEffector.Blink = True
                PanelMaster.Enabled = True
                LB_MasterSN.Visible = False

                progressDisplay.ProgressStop()

                BridgePhase = phase.DetectUSBFromMaster

            ' A new session ID is drawn on every entry, including re-entry from
            ' ComportMngr_ErrorEvent. This invalidates any QR code scanned earlier.
            Case phase.WaitConnMsgFromMaster
                If MasterPort IsNot Nothing Then
                    ComportMngr.RemovePort(MasterPort.portName)
                    MasterPort = Nothing
                End If
                If TargetPort IsNot Nothing Then
                    ComportMngr.RemovePort(TargetPort.portName)
                    TargetPort = Nothing
                End If

                HideStateDisplay()

                BT_Exit.Enabled = True

                LB_Guidance.Text = My.Resources.Resource1.MsgScanQRbyMasterDevice

                PanelTarget.Enabled = False
                PB_Target.Visible = False
                LB_TargetEffector.Visible = False
                LB_TargetSN.Visible = False

                PanelMaster.Enabled = True
                LB_MasterEffector.Visible = False
                LB_MasterSN.Visible = False

                Dim rand As New Random
                ' Masking with 65535 keeps the low 16 bits, a range of 0 to 65535 that fits a
                ' UInt16. For example, 123456789 And 65535 = 52501 (hex CD15), so the QR text
                ' becomes "BRIDGEUSBM:CD15". The X04 format always gives four uppercase hex
                ' digits.
                MasterSessionID = rand.Next() And 65535
                Dim qrdata As String = "BRIDGEUSBM:" + MasterSessionID.ToString("X04")
                DrawQR(qrdata, PB_Master)
                ' DrawQR has just resized the picture box to the image, so its size is final by
                ' this point and the box can be centred in the panel.
                PB_Master.Location = New Point((PanelMaster.Width - PB_Master.Width) / 2, (PanelMaster.Height - PB_Master.Height) / 2)
                PB_Master.Visible = True

                progressDisplay.ProgressStop()

                BridgePhase = phase.WaitConnMsgFromMaster

            ' Keeps MasterPort and releases only the target port.
            Case phase.DetectUSBFromTarget
                If TargetPort IsNot Nothing Then
                    ComportMngr.RemovePort(TargetPort.portName)
                    TargetPort = Nothing
                End If
                ' With the master already adopted, a count of two or more means another port is
                ' present. The code then skips straight to showing the target QR code.
                If ComportMngr.count >= 2 Then
                    UpdatePhase(phase.WaitConnMsgFromTarget)
                    Exit Sub
                End If

                BT_Exit.Enabled = True

                LB_Guidance.Text = My.Resources.Resource1.MsgConnectUsbCableWithTargetDevice

                PanelMaster.Enabled = True
                PB_Master.Visible = False
                LB_Master.Text = "Connected"
                LB_Master.Location = New Point((PanelMaster.Width - LB_Master.Width) / 2, LB_Master.Location.Y)
                LB_Master.ForeColor = colorConnect
                LB_MasterEffector.Blink = False
                LB_MasterEffector.Visible = True
                ' The serial text uses a full-width colon after "S/N".
                LB_MasterSN.Text = "(S/N：" + MasterSerialNo + ")"
                LB_MasterSN.Visible = True

                PB_Target.Visible = False
                LB_Target.Text = "Waiting USB..."
                LB_TargetEffector.Blink = True
                LB_Target.Location = New Point((PanelTarget.Width - LB_Target.Width) / 2, LB_Target.Location.Y)
                LB_Target.ForeColor = colorDeviceTarget
                LB_TargetEffector.Visible = True
                PanelTarget.Enabled = True
                LB_TargetSN.Visible = False

                BridgePhase = phase.DetectUSBFromTarget

                progressDisplay.ProgressStop()

            ' The target QR code uses the BRIDGEUSBT prefix with the master's session ID, so both
            ' devices are tied to the same session.
            Case phase.WaitConnMsgFromTarget
                If TargetPort IsNot Nothing Then
                    ComportMngr.RemovePort(TargetPort.portName)
                    TargetPort = Nothing
                End If

                BT_Exit.Enabled = True
                LB_Guidance.Text = My.Resources.Resource1.MsgScanQRbyTargetDevice

                PanelMaster.Enabled = True
                PB_Master.Visible = False
                LB_Master.Text = "Connected"
                LB_Master.Location = New Point((PanelMaster.Width - LB_Master.Width) / 2, LB_Master.Location.Y)
                LB_Master.ForeColor = colorConnect
                LB_MasterEffector.Blink = False
                LB_MasterEffector.Visible = True
                LB_MasterSN.Text = "(S/N：" + MasterSerialNo + ")"
                LB_MasterSN.Visible = True

                PanelTarget.Enabled = True
                LB_TargetEffector.Visible = False

                Dim qrdata As String = "BRIDGEUSBT:" + MasterSessionID.ToString("X04")
                DrawQR(qrdata, PB_Target)
                PB_Target.Location = New Point((PanelTarget.Width - PB_Target.Width) / 2, (PanelTarget.Height - PB_Target.Height) / 2)
                PB_Target.Visible = True
                LB_TargetSN.Visible = False

                progressDisplay.ProgressStop()

                BridgePhase = newPhase

            ' Exit is disabled while relaying. Only a disconnect or error handler that leaves this
            ' phase enables it again.
            Case phase.BridgeReady
                HideStateDisplay()

                BT_Exit.Enabled = False

                StateDisplay(My.Resources.Resource1.MsgCloningInProgress)
                LB_State.Location = New Point((Size.Width - LB_State.Width) / 2, LB_State.Location.Y)

                LB_Guidance.Text = ""

                PanelMaster.Enabled = True
                PB_Master.Visible = False
                LB_Master.Text = "Connected"
                LB_Master.Location = New Point((PanelMaster.Width - LB_Master.Width) / 2, LB_Master.Location.Y)
                LB_Master.ForeColor = colorConnect
                LB_MasterEffector.Blink = False
                LB_MasterEffector.Visible = True
                LB_MasterSN.Text = "(S/N：" + MasterSerialNo + ")"
                LB_MasterSN.Visible = True

                PanelTarget.Enabled = True
                PB_Target.Visible = False
                LB_Target.Text = "Connected"
                LB_Target.Location = New Point((PanelTarget.Width - LB_Target.Width) / 2, LB_Target.Location.Y)
                LB_Target.ForeColor = colorConnect
                LB_TargetEffector.Blink = False
                LB_TargetEffector.Visible = True
                LB_TargetSN.Text = "(S/N：" + TargetSerialNo + ")"
                LB_TargetSN.Visible = True

                progressDisplay.ProgressStart()

                BridgePhase = newPhase

            ' No port is released here. The SuspendReqEvent branch in ComportMngr_ReceivedEvent
            ' clears TargetPort, and clears MasterPort depending on the master's version. The
            ' progress display switches to blinking dots.
            Case phase.WaitReconnectionAfterUpdate
                LB_Target.Text = "Updating..."
                LB_Target.Location = New Point((PanelTarget.Width - LB_Target.Width) / 2, LB_Target.Location.Y)
                LB_Target.ForeColor = colorRestart
                LB_TargetEffector.Visible = True
                LB_TargetEffector.Blink = True
                progressDisplay.ProgressPause()

                ' Versions are compared as strings, so the first differing character decides. For
                ' example, "TH15J13A" >= "TH15J12U" because '3' sorts after '2'. At or above the
                ' threshold, the master must send CONNUSBM again. Below it, the master counts as
                ' already reconnected.
                If MasterVer >= "TH15J12U" Then
                    MasterReconnected = False
                Else
                    MasterReconnected = True
                End If
                TargetReconnected = False
                With TimerWaitReconnection
                    ' Timer intervals are in milliseconds, so the wait is 43 seconds or 113
                    ' seconds depending on the target's version string.
                    If TargetVer >= "TH15J12U" Then
                        .Interval = 43000
                    Else
                        .Interval = 113000
                    End If
                    .Enabled = True
                End With

                BridgePhase = newPhase

        End Select
    End Sub

    ''' <summary>
    ''' Runs once per arming. A stale tick after the phase has changed does nothing. If the master
    ''' had come back, only the target has to be reattached; otherwise the whole flow restarts.
    ''' </summary>
    Private Sub TimerWaitReconnection_Tick(sender As Object, e As EventArgs) Handles TimerWaitReconnection.Tick
        TimerWaitReconnection.Enabled = False
        If BridgePhase = phase.WaitReconnectionAfterUpdate Then
            ErrorDialog(My.Resources.Resource1.MsgTimeoutError + vbCrLf + My.Resources.Resource1.MsgCloningFailed)
            If MasterReconnected Then
                UpdatePhase(phase.DetectUSBFromTarget)
            Else
                UpdatePhase(phase.DetectUSBFromMaster)
            End If
        End If
    End Sub

    Private Sub StateDisplay(msg As String)
        LB_State.Text = msg
        ' Centres against the client width, recalculated each call because the message length
        ' changes the label width.
        LB_State.Location = New Point((Me.ClientSize.Width - LB_State.Width) / 2, LB_State.Location.Y)
        LB_State.Visible = True
    End Sub

    Private Sub HideStateDisplay()
        LB_State.Visible = False
    End Sub

    ''' <summary>
    ''' The base handler runs first. Device-change messages are then forwarded; the manager can be
    ''' Nothing before Form1_Load creates it or when the EULA was declined.
    ''' </summary>
    Protected Overrides Sub WndProc(ByRef m As Message)
        MyBase.WndProc(m)

        If m.Msg = WM_DEVICECHANGE Then
            'デバイス変化が起きた時に得られるメッセージが WM_DEVICECHANGE です。
            If ComportMngr IsNot Nothing Then
                ComportMngr.onDeviceChanged(m)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Only the two USB-detection phases advance on a new port. In WaitConnMsgFromTarget the
    ''' handler just hides the state text, such as the success message left by StateDisplay after a
    ''' finished clone.
    ''' </summary>
    Private Sub ComportMngr_ConectedEvent(sender As Object, e As ConnectionEventArgs) Handles ComportMngr.ConnectedEvent
        Select Case BridgePhase
            Case phase.DetectUSBFromMaster
                UpdatePhase(phase.WaitConnMsgFromMaster)
            Case phase.DetectUSBFromTarget
                HideStateDisplay()
                UpdatePhase(phase.WaitConnMsgFromTarget)
            Case phase.WaitConnMsgFromTarget
                HideStateDisplay()
        End Select
    End Sub

    ''' <summary>
    ''' While waiting for the master's reply, the app returns to USB detection only when no ports
    ''' remain. In the target phases, losing the master port restarts everything, and losing the
    ''' target port returns to waiting for its cable.
    ''' </summary>
    Private Sub ComportMngr_DisconectedEvent(sender As Object, e As ConnectionEventArgs) Handles ComportMngr.DisconnectedEvent
        Select Case BridgePhase
            Case phase.WaitConnMsgFromMaster
                If ComportMngr.count = 0 Then
                    UpdatePhase(phase.DetectUSBFromMaster)
                End If
            Case phase.DetectUSBFromTarget
                If MasterPort IsNot Nothing Then
                    If MasterPort.PortID = e.Port.PortID Then
                        UpdatePhase(phase.DetectUSBFromMaster)
                    End If
                End If
            Case phase.WaitConnMsgFromTarget
                If MasterPort IsNot Nothing Then
                    If MasterPort.PortID = e.Port.PortID Then
                        UpdatePhase(phase.DetectUSBFromMaster)
                        Exit Sub
                    End If
                End If
                ' Fewer than two ports means the master is alone, so the target QR code is no
                ' longer useful.
                If ComportMngr.count < 2 Then
                    UpdatePhase(phase.DetectUSBFromTarget)
                End If
            Case phase.BridgeReady
                If MasterPort IsNot Nothing Then
                    If MasterPort.PortID = e.Port.PortID Then
                        ErrorDialog(My.Resources.Resource1.MsgComErrorWithMaster + vbCrLf + My.Resources.Resource1.MsgCloningFailed)
                        UpdatePhase(phase.DetectUSBFromMaster)
                        Exit Sub
                    End If
                End If
                If TargetPort IsNot Nothing Then
                    If TargetPort.PortID = e.Port.PortID Then
                        ' The master is asked to keep its connection open before the failure is
                        ' reported. Only the target is then sought again.
                        If MasterPort IsNot Nothing Then
                            MasterPort.SendKeepConnectReq()
                        End If
                        ErrorDialog(My.Resources.Resource1.MsgComErrorWithTarget + vbCrLf + My.Resources.Resource1.MsgCloningFailed)
                        HideStateDisplay()
                        UpdatePhase(phase.DetectUSBFromTarget)
                    End If
                End If
            ' Only a port that has already re-sent its connect message is checked. Until then, a
            ' drop is expected while the device restarts.
            Case phase.WaitReconnectionAfterUpdate
                If MasterReconnected Then
                    If MasterPort.PortID = e.Port.PortID Then
                        ErrorDialog(My.Resources.Resource1.MsgComErrorWithMaster + vbCrLf + My.Resources.Resource1.MsgCloningFailed)
                        UpdatePhase(phase.DetectUSBFromMaster)
                    End If
                End If
                If TargetReconnected Then
                    If TargetPort.PortID = e.Port.PortID Then
                        ErrorDialog(My.Resources.Resource1.MsgComErrorWithTarget + vbCrLf + My.Resources.Resource1.MsgCloningFailed)
                        UpdatePhase(phase.DetectUSBFromMaster)
                    End If
                End If
        End Select
    End Sub

    ''' <summary>
    ''' Unlike a disconnect, a master error in the handshake phases redraws the master QR code with
    ''' a fresh session ID instead of going back to USB detection. A target error redraws the target
    ''' QR code.
    ''' </summary>
    Private Sub ComportMngr_ErrorEvent(sender As Object, e As ControlEventArgs) Handles ComportMngr.ErrorEvent
        Select Case BridgePhase
            Case phase.WaitConnMsgFromMaster
                If MasterPort IsNot Nothing Then
                    If MasterPort.PortID = e.Port.PortID Then
                        UpdatePhase(phase.WaitConnMsgFromMaster)
                    End If
                End If

            Case phase.DetectUSBFromTarget
                If MasterPort IsNot Nothing Then
                    If MasterPort.PortID = e.Port.PortID Then
                        UpdatePhase(phase.WaitConnMsgFromMaster)
                    End If
                End If

            Case phase.WaitConnMsgFromTarget
                If MasterPort IsNot Nothing Then
                    If MasterPort.PortID = e.Port.PortID Then
                        UpdatePhase(phase.WaitConnMsgFromMaster)
                        Exit Sub
                    End If
                End If
                If TargetPort IsNot Nothing Then
                    If TargetPort.PortID = e.Port.PortID Then
                        UpdatePhase(phase.WaitConnMsgFromTarget)
                    End If
                End If

            Case phase.BridgeReady
                If MasterPort IsNot Nothing Then
                    If MasterPort.PortID = e.Port.PortID Then
                        ErrorDialog(My.Resources.Resource1.MsgComErrorWithMaster + vbCrLf + My.Resources.Resource1.MsgCloningFailed)
                        UpdatePhase(phase.DetectUSBFromMaster)
                        Exit Sub
                    End If
                End If
                If TargetPort IsNot Nothing Then
                    If TargetPort.PortID = e.Port.PortID Then
                        If MasterPort IsNot Nothing Then
                            MasterPort.SendKeepConnectReq()
                        End If
                        ErrorDialog(My.Resources.Resource1.MsgComErrorWithTarget + vbCrLf + My.Resources.Resource1.MsgCloningFailed)
                        HideStateDisplay()
                        UpdatePhase(phase.DetectUSBFromTarget)
                    End If
                End If
        End Select
    End Sub

    ''' <summary>
    ''' Handshake messages are ASCII text: a 9-character prefix, CONNUSBM: or CONNUSBT:, followed by
    ''' session:serial:version and a line feed. A matching session adopts the port, advances the
    ''' phase and replies "ACK:". A mismatch replies "NAC:". Event types other than DataEvent are
    ''' ignored until BridgeReady.
    ''' </summary>
    Private Sub ComportMngr_ReceivedEvent(sender As Object, e As ReceivedEventArgs) Handles ComportMngr.ReceivedEvent
        Dim tempSession As UInt16
        Dim tempMsg As String = ""

        If BridgePhase = phase.WaitConnMsgFromMaster Then
            Select Case e.EventType
                Case Comport.receivedEventType.DataEvent
                    tempMsg = System.Text.Encoding.ASCII.GetString(e.Message)
                    If tempMsg.StartsWith("CONNUSBM:") Then
                        tempMsg = tempMsg.Substring(9)
                        ' The serial and version are written straight into the stored fields, even
                        ' when the session then fails to match. A parse failure leaves the session
                        ' at 0 and both strings empty.
                        ParseConnectMessage(tempMsg, tempSession, MasterSerialNo, MasterVer)
                        If tempSession = MasterSessionID Then
                            ' MasterPort is set before UpdatePhase, so the DetectUSBFromTarget
                            ' case keeps it. That case releases only TargetPort and checks the
                            ' port count.
                            MasterPort = e.Port
                            UpdatePhase(phase.DetectUSBFromTarget)
                            e.Port.Send(System.Text.Encoding.ASCII.GetBytes("ACK:"))
                        Else
                            e.Port.Send(System.Text.Encoding.ASCII.GetBytes("NAC:"))
                        End If
                    End If
            End Select
        ElseIf BridgePhase = phase.WaitConnMsgFromTarget Then
            Select Case e.EventType
                Case Comport.receivedEventType.DataEvent
                    tempMsg = System.Text.Encoding.ASCII.GetString(e.Message)
                    If tempMsg.StartsWith("CONNUSBT:") Then
                        tempMsg = tempMsg.Substring(9)
                        ParseConnectMessage(tempMsg, tempSession, TargetSerialNo, TargetVer)
                        If tempSession = MasterSessionID Then
                            TargetPort = e.Port
                            ' The phase changes before the ACK is sent, so data that follows the
                            ' ACK is handled by the relay branch.
                            UpdatePhase(phase.BridgeReady)
                            e.Port.Send(System.Text.Encoding.ASCII.GetBytes("ACK:"))
                        Else
                            e.Port.Send(System.Text.Encoding.ASCII.GetBytes("NAC:"))
                        End If
                    End If
            End Select
        ElseIf BridgePhase = phase.WaitReconnectionAfterUpdate Then
            Select Case e.EventType
                Case Comport.receivedEventType.DataEvent
                    tempMsg = System.Text.Encoding.ASCII.GetString(e.Message)
                    If tempMsg.StartsWith("CONNUSBM:") Then
                        tempMsg = tempMsg.Substring(9)
                        ParseConnectMessage(tempMsg, tempSession, MasterSerialNo, MasterVer)
                        If tempSession = MasterSessionID Then
                            MasterPort = e.Port
                            MasterReconnected = True
                            ' If the master reconnects first, nothing is sent until the target
                            ' also returns. Both ports are then acknowledged together.
                            If TargetReconnected Then
                                UpdatePhase(phase.BridgeReady)
                                MasterPort.Send(System.Text.Encoding.ASCII.GetBytes("ACK:"))
                                TargetPort.Send(System.Text.Encoding.ASCII.GetBytes("ACK:"))
                            End If
                        Else
                            e.Port.Send(System.Text.Encoding.ASCII.GetBytes("NAC:"))
                        End If
                    ElseIf tempMsg.StartsWith("CONNUSBT:") Then
                        tempMsg = tempMsg.Substring(9)
                        ParseConnectMessage(tempMsg, tempSession, TargetSerialNo, TargetVer)
                        If tempSession = MasterSessionID Then
                            TargetPort = e.Port
                            TargetReconnected = True
                            If MasterReconnected Then
                                UpdatePhase(phase.BridgeReady)
                                ' A master below the threshold version never re-sent CONNUSBM,
                                ' because MasterReconnected was preset to True, so it gets no ACK.
                                If MasterVer >= "TH15J12U" Then
                                    MasterPort.Send(System.Text.Encoding.ASCII.GetBytes("ACK:"))
                                End If
                                TargetPort.Send(System.Text.Encoding.ASCII.GetBytes("ACK:"))
                            End If
                        Else
                            e.Port.Send(System.Text.Encoding.ASCII.GetBytes("NAC:"))
                        End If
                    End If
            End Select
        ElseIf BridgePhase = phase.BridgeReady Then
            ' Relay branch: master data is forwarded to the target and target data to the master,
            ' using SendEx. The target can also send a disconnect request when cloning finishes,
            ' or a suspend request before it restarts.
            If e.Port.PortID = MasterPort.PortID Then
                If TargetPort IsNot Nothing Then
                    Select Case e.EventType
                        Case Comport.receivedEventType.DataEvent
                            TargetPort.SendEx(e.Message)
                    End Select
                End If
            ElseIf e.Port.PortID = TargetPort.PortID AndAlso MasterPort IsNot Nothing Then
                Select Case e.EventType
                    Case Comport.receivedEventType.DataEvent
                        MasterPort.SendEx(e.Message)
                    Case Comport.receivedEventType.DisconnectReqEvent
                        MasterPort.SendKeepConnectReq()
                        TargetPort.SendDisconnectAck()
                        ' The count is read before UpdatePhase releases the finishing target. More
                        ' than two therefore means a third port is already waiting besides the
                        ' master and that target.
                        If ComportMngr.count > 2 Then
                            UpdatePhase(phase.WaitConnMsgFromTarget)
                        Else
                            UpdatePhase(phase.DetectUSBFromTarget)
                        End If
                        ' Shown after UpdatePhase, because neither target phase hides it.
                        ' ComportMngr_ConectedEvent clears it when the next target is plugged in.
                        StateDisplay(My.Resources.Resource1.MsgCloningSucceeded)
                        If showLogWindow Then
                            ' "hh" formats the hour on a 12-hour clock.
                            Form3.TextBox1.Text += Now.ToString("hh:mm:ss.fff : ") + e.Port.portName + " : DisconnectReq ============" + vbCrLf
                        End If
                    Case Comport.receivedEventType.SuspendReqEvent
                        ' The phase changes first, which arms the reconnection timeout. The
                        ' keep-connect request must then be fully sent, so the loop spins on
                        ' sendbuffEmpty before the master reference may be dropped.
                        UpdatePhase(phase.WaitReconnectionAfterUpdate)
                        If MasterPort IsNot Nothing Then
                            MasterPort.SendKeepConnectReq()
                            Do
                            Loop While MasterPort.sendbuffEmpty = False

                            'v1.1.1.0以降の場合、マスタの接続を切れなし
                            If MasterVer >= "TH15J12U" Then
                                MasterPort = Nothing
                            End If
                        End If
                        ' The target is acknowledged and then forgotten. Its CONNUSBT message
                        ' after the restart adopts whichever port it reappears on.
                        TargetPort.SendSuspendAck()
                        TargetPort = Nothing
                End Select
            End If
        End If
    End Sub

    ''' <summary>
    ''' Expects "hex session:serial:version" followed by a line feed. For example,
    ''' "1A2B:SN001:TH15J12U" plus a line feed gives session 6699, serial "SN001" and version
    ''' "TH15J12U". Input shorter than 7 characters, a missing colon or line feed, non-hex digits,
    ''' or a value above FFFF all throw or fall through and reset the three outputs to 0 and empty.
    ''' </summary>
    Private Sub ParseConnectMessage(msg As String, ByRef session As UInt16, ByRef serial As String, ByRef version As String)
        Try
            If msg.Length >= 7 Then
                session = Convert.ToUInt16(msg.Substring(0, msg.IndexOf(":")), 16)
                msg = msg.Substring(msg.IndexOf(":") + 1)
                serial = msg.Substring(0, msg.IndexOf(":"))
                msg = msg.Substring(msg.IndexOf(":") + 1)
                version = msg.Substring(0, msg.IndexOf(vbLf))
            Else
                session = 0
                serial = ""
                version = ""
            End If
        Catch ex As Exception
            session = 0
            serial = ""
            version = ""
        End Try
    End Sub

    ''' <summary>
    ''' Uses byte mode, error correction level M and a fixed QR version 2 (25×25 modules). Each
    ''' payload here is 15 characters, within that version's 26-byte capacity. The picture box is
    ''' resized to the encoded image, which every caller relies on when centring.
    ''' </summary>
    Private Sub DrawQR(ByRef data As String, ByRef pbox As PictureBox)
        Dim qr As New QRCodeEncoder
        qr.QRCodeEncodeMode = QRCodeEncoder.ENCODE_MODE.BYTE
        qr.QRCodeErrorCorrect = QRCodeEncoder.ERROR_CORRECTION.M
        '作成するQRコードのバージョン (1～40)
        qr.QRCodeVersion = 2
        qr.QRCodeScale = 3
        Dim qrimage As Image
        qrimage = qr.Encode(data)

        pbox.Width = qrimage.Width
        pbox.Height = qrimage.Height
        pbox.Image = qrimage
    End Sub

    ''' <summary>
    ''' The message box is deferred through a 1 ms timer. The calling event handler, and the
    ''' UpdatePhase call that usually follows it, therefore finish before the modal dialog appears.
    ''' </summary>
    Private Sub ErrorDialog(msg As String)
        errorMsg = msg
        TimerErrorDialog.Interval = 1
        TimerErrorDialog.Enabled = True
    End Sub

    Private Sub TimerErrorDialog_Tick(sender As Object, e As EventArgs) Handles TimerErrorDialog.Tick
        ' The timer is disabled first, so each ErrorDialog call produces at most one message box.
        TimerErrorDialog.Enabled = False
        MessageBox.Show(Me, errorMsg, "CloneBridge Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
    End Sub


    ''' <summary>
    ''' Animates a label: a three-frame arrow cycle every 200 ms while running, dots that blink
    ''' every 250 ms while paused, and hidden when stopped. One timer drives both modes, and the
    ''' paused flag chooses the mode.
    ''' </summary>
    Public Class progress
        Private WithEvents progressTimer As New System.Windows.Forms.Timer
        ''' <summary>
        ''' Index of the next arrow frame to show. It wraps from 2 back to 0.
        ''' </summary>
        Private count As Integer = 0
        Private text() As String = {
            "  >  >  >  ",
            ">  >  >  > ",
            " >  >  >  >"
        }
        Private textPause As String = " ・ ・ ・ ・ ・"
        Private progressLabel As Label
        Private paused As Boolean = False
        Public Sub New(ByRef progress As Label)
            progressLabel = progress
            progressLabel.ForeColor = colorTransmit
        End Sub
        ''' <summary>
        ''' Shows the current frame at once and advances the index, so the first frame appears
        ''' without waiting for a tick. After a pause the index is 0, so the animation restarts from
        ''' the first frame.
        ''' </summary>
        Public Sub ProgressStart()
            paused = False
            progressLabel.Text = text(count)
            count += 1
            If count >= text.Length Then count = 0
            progressTimer.Interval = 200
            progressTimer.Start()
            progressLabel.Visible = True
        End Sub
        Public Sub ProgressPause()
            count = 0
            progressLabel.Text = textPause
            paused = True
            progressTimer.Interval = 250
            progressTimer.Start()
            progressLabel.Visible = True
        End Sub
        ''' <summary>
        ''' The text is reset to the first frame, but the index is not. The next ProgressStart
        ''' resumes from wherever the index stopped.
        ''' </summary>
        Public Sub ProgressStop()
            progressTimer.Stop()
            progressLabel.Visible = False
            progressLabel.Text = text(0)
        End Sub

        ''' <summary>
        ''' The timer is paused while the label changes and then restarted. Refresh forces an
        ''' immediate repaint.
        ''' </summary>
        Private Sub progressTimer_Tick() Handles progressTimer.Tick
            progressTimer.Enabled = False
            If paused Then
                If progressLabel.Visible Then
                    progressLabel.Visible = False
                Else
                    progressLabel.Visible = True
                End If
            Else
                progressLabel.Text = text(count)
                count += 1
                If count >= text.Length Then count = 0
            End If
            progressLabel.Refresh()
            progressTimer.Enabled = True
        End Sub
    End Class


    ''' <summary>
    ''' Blinks a label with a long-on, short-off rhythm. The label is first hidden for 1000 ms, then
    ''' shown for 1800 ms and hidden for 200 ms, repeating. The Visible and Blink properties each
    ''' check the other, so they can be set in either order.
    ''' </summary>
    Public Class TextEffector
        Private WithEvents blinkTimer As New System.Windows.Forms.Timer
        Private nowOn As Boolean
        Private targetLabel As Label
        Private _visible As Boolean
        Private _blink As Boolean = False

        Public Sub New(ByRef label As Label)
            targetLabel = label
        End Sub

        ''' <summary>
        ''' Turning the label visible while Blink is set re-applies Blink, which restarts the cycle
        ''' from the hidden step. Hiding it stops the timer.
        ''' </summary>
        Public Property Visible As Boolean
            Get
                Return _visible
            End Get
            Set(value As Boolean)
                _visible = value
                If Blink Then
                    If _visible Then
                        Blink = True
                    Else
                        blinkTimer.Stop()
                        targetLabel.Visible = _visible
                    End If
                Else
                    targetLabel.Visible = _visible
                End If
            End Set
        End Property

        ''' <summary>
        ''' Timer and label are changed only while Visible is True. Otherwise the value is just
        ''' stored, so a later Visible = True starts blinking.
        ''' </summary>
        Public Property Blink As Boolean
            Get
                Return _blink
            End Get
            Set(value As Boolean)
                If Visible Then
                    If value Then
                        nowOn = False
                        blinkTimer.Interval = 1000
                        blinkTimer.Start()
                        targetLabel.Visible = False
                    Else
                        blinkTimer.Stop()
                        targetLabel.Visible = True
                    End If
                End If
                _blink = value
            End Set
        End Property

        ''' <summary>
        ''' nowOn records whether the label is currently shown. Each tick flips it and sets how long
        ''' the next state lasts: 200 ms hidden or 1800 ms shown.
        ''' </summary>
        Private Sub blinkTimer_Tick() Handles blinkTimer.Tick
            If nowOn Then
                blinkTimer.Interval = 200
                targetLabel.Visible = False
                nowOn = False
            Else
                blinkTimer.Interval = 1800
                targetLabel.Visible = True
                nowOn = True
            End If
        End Sub
    End Class
End Class
