''' <summary>
''' One test a job of ../shared/JOBS.md, through Form1 as the program runs it, the scanners being
''' ScannerDevice stand-ins plugged in at COMn.
''' </summary>
Public Class JobTests
    ''' <summary>
    ''' Builds a code of the same form for another session. It keeps the 11-character prefix and
    ''' raises the hex rest by one within 16 bits, so BRIDGEUSBM:00FF becomes BRIDGEUSBM:0100 and
    ''' BRIDGEUSBM:FFFF becomes BRIDGEUSBM:0000.
    ''' </summary>
    Private Shared Function OtherSession(code As String) As String
        Return code.Substring(0, 11) & ((Convert.ToInt32(code.Substring(11), 16) + 1) And &HFFFF).ToString("X4")
    End Function

    ''' <summary>
    ''' Polls the picture box until its decoded QR text starts with the prefix, so an empty box or
    ''' one showing the other kind of code is waited out. It returns the last text read.
    ''' </summary>
    Private Shared Function ShownQR(box As PictureBox, prefix As String) As String
        Dim code = ""
        RunningProgram.WaitUntil(Function()
                                     code = RunningProgram.ReadQR(box)
                                     Return code.StartsWith(prefix)
                                 End Function)
        Return code
    End Function

    ''' <summary>
    ''' Scans the master code, then waits for the program's ACK: reply to the connect message that
    ''' the scan sends.
    ''' </summary>
    Private Shared Sub PairMaster(program As RunningProgram, master As Scanner)
        master.Scan(ShownQR(program.Form.PB_Master, "BRIDGEUSBM:"))
        master.WaitFor("ACK:")
    End Sub

    ''' <summary>
    ''' Pairs the master and then the target. LB_State turning visible marks that cloning has begun,
    ''' as the pairing test below checks.
    ''' </summary>
    Private Shared Sub StartCloning(program As RunningProgram, master As Scanner, target As Scanner)
        PairMaster(program, master)
        target.Scan(ShownQR(program.Form.PB_Target, "BRIDGEUSBT:"))
        target.WaitFor("ACK:")
        RunningProgram.WaitUntil(Function() program.Form.LB_State.Visible)
    End Sub

    <Fact>
    Public Sub StartOpensMainWindowWithMasterWaiting()
        Using program = RunningProgram.Start()
            Dim form = program.Form
            Assert.Equal("Waiting USB...", form.LB_Master.Text)
            Assert.Equal("Connect USB cable to the master device.", form.LB_Guidance.Text)
            Assert.Equal({"Master", "Target", "Exit", "License"}, {form.LB_MasterDevice.Text, form.LB_TargetDevice.Text, form.BT_Exit.Text, form.Label1.Text})
            Assert.True(form.BT_Exit.Enabled)
            ' While waiting, the master status label is seen both shown and hidden, so it keeps
            ' switching its visibility.
            RunningProgram.WaitUntil(Function() form.LB_Master.Visible)
            RunningProgram.WaitUntil(Function() Not form.LB_Master.Visible)
        End Using
    End Sub

    <Fact>
    Public Sub LicenceAgreementOpensFirstUntilAccepted()
        ' Resetting the settings brings the licence agreement back on the next start.
        Global.CloneBridge.My.MySettings.Default.Reset()
        Using program As New RunningProgram()
            Dim licence = program.WaitShownOrLicence()
            ' Continue stays disabled until the agreement is chosen.
            Assert.False(licence.BT_Continue.Enabled)
            RunningProgram.OnUi(licence, Sub() licence.BT_Cancel.PerformClick())
            ' Cancelling the licence ends the program without opening the main window.
            Assert.True(program.Closed())
        End Using
        Using program As New RunningProgram()
            Dim licence = program.WaitShownOrLicence()
            Assert.Equal("I agree", licence.RB_Agree.Text)
            RunningProgram.OnUi(licence, Sub() licence.RB_Agree.Checked = True)
            Assert.True(licence.BT_Continue.Enabled)
            RunningProgram.OnUi(licence, Sub() licence.BT_Continue.PerformClick())
            ' After Continue the main window opens, which WaitShownOrLicence reports as Nothing.
            Assert.Null(program.WaitShownOrLicence())
        End Using
        ' Reloading the stored settings shows that the acceptance was saved, because the third
        ' start skips the licence.
        Global.CloneBridge.My.MySettings.Default.Reload()
        Using program As New RunningProgram()
            Assert.Null(program.WaitShownOrLicence())
        End Using
    End Sub

    <Fact>
    Public Sub LicenseLinkShowsAgreementWithOnlyClose()
        Using program = RunningProgram.Start()
            ' Label1 is the License link on the main window.
            RunningProgram.Click(program.Form.Label1)
            RunningProgram.WaitUntil(Function() RunningProgram.OpenForm(Of Form2)()?.Visible)
            Dim licence = RunningProgram.OpenForm(Of Form2)()
            Assert.True(licence.BT_Close.Visible)
            ' Opened from the link, the agreement is only shown, so all the choice controls are
            ' hidden.
            Assert.False(licence.BT_Continue.Visible Or licence.BT_Cancel.Visible Or licence.RB_Agree.Visible Or licence.RB_Disagree.Visible)
            RunningProgram.OnUi(licence, Sub() licence.BT_Close.PerformClick())
            RunningProgram.WaitUntil(Function() RunningProgram.OpenForm(Of Form2)() Is Nothing)
        End Using
    End Sub

    <Fact>
    Public Sub ExitClosesTheProgram()
        Using program = RunningProgram.Start()
            RunningProgram.OnUi(program.Form, Sub() program.Form.BT_Exit.PerformClick())
            Assert.True(program.Closed())
        End Using
    End Sub

    <Fact>
    Public Sub MasterIsDetectedAndPairedWithItsSessionOnly()
        ' COM20 has another hardware ID and must be ignored. COM21 gets the default ID and the
        ' serial SN21 taken from its port name.
        Using program = RunningProgram.Start(), other As New Scanner("COM20", "USB\VID_1234&PID_0001&REV_0001"), master As New Scanner("COM21")
            Dim form = program.Form
            Dim code = ShownQR(form.PB_Master, "BRIDGEUSBM:")
            Assert.Equal("Scan the QR code by the master device.", form.LB_Guidance.Text)
            ' A code for another session is refused with NAC:.
            master.Scan(OtherSession(code))
            master.WaitFor("NAC:")
            ' A truncated code, with two hex digits instead of the full session, is refused as
            ' well, which makes two NAC: replies in all.
            master.Scan("BRIDGEUSBM:" & code.Substring(11, 2))
            master.WaitFor("NAC:", 2)
            ' The rejected scans leave the shown code unchanged.
            Assert.Equal(code, RunningProgram.ReadQR(form.PB_Master))

            master.Scan(code)
            master.WaitFor("ACK:")
            RunningProgram.WaitUntil(Function() form.LB_Master.Text = "Connected")
            ' The serial number shown is the one sent in the connect message.
            Assert.Equal("(S/N：SN21)", form.LB_MasterSN.Text)
            ' The port that does not match was never opened, or the target QR would show at once.
            Assert.Equal("Waiting USB...", form.LB_Target.Text)
            Assert.False(form.PB_Target.Visible)
        End Using
    End Sub

    <Fact>
    Public Sub TargetPluggedInBeforehandShowsItsCodeOnPairing()
        ' The target is plugged in before the master is paired.
        Using program = RunningProgram.Start(), master As New Scanner("COM22"), target As New Scanner("COM23")
            Dim masterCode = ShownQR(program.Form.PB_Master, "BRIDGEUSBM:")
            PairMaster(program, master)
            ' The target code carries the master's session, with only the M turned into T.
            Assert.Equal("BRIDGEUSBT:" & masterCode.Substring(11), ShownQR(program.Form.PB_Target, "BRIDGEUSBT:"))
        End Using
    End Sub

    <Fact>
    Public Sub TargetIsDetectedAndPairedIntoCloning()
        Using program = RunningProgram.Start(), master As New Scanner("COM24")
            Dim form = program.Form
            PairMaster(program, master)
            Using target As New Scanner("COM25")
                ' Plugged in after pairing, the target gets its code shown.
                Dim code = ShownQR(form.PB_Target, "BRIDGEUSBT:")
                Assert.Equal("Scan the QR code by the target device.", form.LB_Guidance.Text)
                ' As with the master, only the session that is shown is accepted.
                target.Scan(OtherSession(code))
                target.WaitFor("NAC:")
                target.Scan(code)
                target.WaitFor("ACK:")
                RunningProgram.WaitUntil(Function() form.LB_State.Visible)
                Assert.Equal("Cloning in progress...", form.LB_State.Text)
                Assert.Equal("Connected", form.LB_Target.Text)
                Assert.Contains(">", form.LB_Progress.Text)
                ' Exit stays disabled while cloning runs.
                Assert.False(form.BT_Exit.Enabled)
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub CloningRelaysFramesBothWays()
        Using program = RunningProgram.Start(), master As New Scanner("COM26"), target As New Scanner("COM27")
            StartCloning(program, master, target)
            master.Send({0, 1, &H7F, &H80, &HFF})
            master.Send(Text.Encoding.ASCII.GetBytes("second"))
            ' The bytes 0, 1, 7F, 80 and FF are not all printable, so the target prints them in
            ' hex with dashes, while second prints as text.
            target.WaitFor("00-01-7F-80-FF")
            target.WaitFor("second")
            target.Send(Text.Encoding.ASCII.GetBytes("reply"))
            master.WaitFor("reply")
            ' Relayed frames must arrive with intact checksums at both ends.
            Assert.Equal(0, master.Count("bad checksum") + target.Count("bad checksum"))
        End Using
    End Sub

    <Fact>
    Public Sub TargetDisconnectFinishesCloneAndKeepsMaster()
        ' nextTarget is plugged in from the start and waits for the target slot to free up.
        Using program = RunningProgram.Start(), master As New Scanner("COM28"), target As New Scanner("COM29"), nextTarget As New Scanner("COM40")
            Dim form = program.Form
            Dim code = ShownQR(form.PB_Master, "BRIDGEUSBM:")
            ' The master's ACK: is not awaited here, because the target code only shows once the
            ' master is paired.
            master.Scan(code)
            target.Scan(ShownQR(form.PB_Target, "BRIDGEUSBT:"))
            target.WaitFor("ACK:")
            ' A target disconnect request is answered with DISCONNECT_ACK, while the master is
            ' told to keep its connection.
            target.Disconnect()
            master.WaitFor("KEEP_CONNECTION_REQ")
            target.WaitFor("DISCONNECT_ACK")
            RunningProgram.WaitUntil(Function() form.LB_State.Text = "Cloning succeeded")
            Assert.True(form.LB_State.Visible)
            Assert.Equal("Connected", form.LB_Master.Text)
            Assert.True(form.BT_Exit.Enabled)
            ' A further target is already plugged in, so its code shows at once.
            Assert.Equal("BRIDGEUSBT:" & code.Substring(11), ShownQR(form.PB_Target, "BRIDGEUSBT:"))
        End Using
    End Sub

    <Fact>
    Public Sub TargetRestartAfterUpdateResumesOrTimesOut()
        Using program = RunningProgram.Start(), master As New Scanner("COM41"), target As New Scanner("COM42")
            Dim form = program.Form
            StartCloning(program, master, target)
            ' Suspending the target keeps the master connected and shows the target as updating.
            target.Suspend()
            target.WaitFor("SUSPEND_ACK")
            master.WaitFor("KEEP_CONNECTION_REQ")
            RunningProgram.WaitUntil(Function() form.LB_Target.Text = "Updating...")
            ' The progress marks turn into dots while the target is away.
            Assert.Equal(" ・ ・ ・ ・ ・", form.LB_Progress.Text)
            ' Both scanners resend their stored connect messages, and each then sees a second
            ' ACK:.
            master.Connect()
            target.Connect()
            master.WaitFor("ACK:", 2)
            target.WaitFor("ACK:", 2)
            RunningProgram.WaitUntil(Function() form.LB_Target.Text = "Connected" AndAlso form.LB_State.Visible)

            ' A second suspend with no reconnect starts the wait timer, which is set to 43000 ms.
            target.Suspend()
            RunningProgram.WaitUntil(Function() form.TimerWaitReconnection.Enabled)
            Assert.Equal(43000, form.TimerWaitReconnection.Interval)
            ' Shortening the interval on the UI thread lets the timeout fire at once instead of
            ' after 43 seconds.
            RunningProgram.OnUi(form, Sub() form.TimerWaitReconnection.Interval = 100)
            ' The timeout ends cloning with an error dialog and drops the master back to waiting.
            Assert.Equal("Timeout error. Please try again." & vbCrLf & "Cloning failed", RunningProgram.ErrorDialogText())
            Assert.Equal("Waiting USB...", form.LB_Master.Text)
        End Using
    End Sub

    <Fact>
    Public Sub UnpluggingDuringCloningReportsAndFallsBack()
        Using program = RunningProgram.Start(), master As New Scanner("COM43"), target As New Scanner("COM44")
            Dim form = program.Form
            StartCloning(program, master, target)
            ' Losing the target during cloning reports a COM error but keeps the master connected.
            target.Unplug()
            Assert.Equal("COM error with the target device." & vbCrLf & "Cloning failed", RunningProgram.ErrorDialogText())
            master.WaitFor("KEEP_CONNECTION_REQ")
            RunningProgram.WaitUntil(Function() form.LB_Target.Text = "Waiting USB...")
            Assert.Equal("Connected", form.LB_Master.Text)

            ' Replugging the target and scanning again restarts cloning, which shows as Exit being
            ' disabled.
            target.Plug()
            target.Scan(ShownQR(form.PB_Target, "BRIDGEUSBT:"))
            RunningProgram.WaitUntil(Function() Not form.BT_Exit.Enabled)
            ' Losing the master ends the session instead: its serial is hidden and Exit is enabled
            ' again.
            master.Unplug()
            Assert.Equal("COM error with the master device." & vbCrLf & "Cloning failed", RunningProgram.ErrorDialogText())
            Assert.False(form.LB_MasterSN.Visible)
            Assert.True(form.BT_Exit.Enabled)
        End Using
    End Sub

    <Fact>
    Public Sub UnpluggingBeforePairingFallsBack()
        Using program = RunningProgram.Start(), master As New Scanner("COM45")
            Dim form = program.Form
            ShownQR(form.PB_Master, "BRIDGEUSBM:")
            master.Unplug()
            ' Unplugging the master before its code is scanned hides the code and returns to
            ' waiting.
            RunningProgram.WaitUntil(Function() form.LB_Master.Text = "Waiting USB..." AndAlso Not form.PB_Master.Visible)
            master.Plug()
            PairMaster(program, master)
            Using target As New Scanner("COM46")
                ShownQR(form.PB_Target, "BRIDGEUSBT:")
                ' The target falls back the same way once the master is paired.
                target.Unplug()
                RunningProgram.WaitUntil(Function() form.LB_Target.Text = "Waiting USB..." AndAlso Not form.PB_Target.Visible)
                target.Plug()
                ShownQR(form.PB_Target, "BRIDGEUSBT:")
                master.Unplug()
                ' Unplugging the paired master also hides the target code.
                RunningProgram.WaitUntil(Function() form.LB_Master.Text = "Waiting USB..." AndAlso Not form.PB_Target.Visible)
            End Using
        End Using
    End Sub
End Class
