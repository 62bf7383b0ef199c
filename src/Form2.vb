''' <summary>
''' Shows the license page in an embedded browser and records the user's acceptance in the user
''' settings. On load, the saved AcceptEULA flag decides which controls appear: either the agree and
''' continue controls, or only Close. Continue saves the flag. Continue and Close both return OK to
''' the caller, and Cancel returns Cancel. The browser control is disposed after the form closes.
''' </summary>
Public Class Form2

	''' <summary>
	''' Once accepted, only Close is shown; otherwise the agree choice appears and Continue stays
	''' disabled until Agree is checked.
	''' </summary>
	Private Sub Form2_Load(sender As Object, e As EventArgs) Handles MyBase.Load
		Me.Label1.Visible = Not (My.Settings.AcceptEULA)
		Me.RB_Agree.Visible = Not (My.Settings.AcceptEULA)
		Me.RB_Disagree.Visible = Not (My.Settings.AcceptEULA)
		Me.BT_Continue.Visible = Not (My.Settings.AcceptEULA)
		Me.BT_Cancel.Visible = Not (My.Settings.AcceptEULA)
		Me.BT_Close.Visible = My.Settings.AcceptEULA
		Me.BT_Close.ForeColor = Form1.colorButton
		If Not (My.Settings.AcceptEULA) Then
			Me.BT_Continue.Enabled = False
		End If
		Dim path = System.Reflection.Assembly.GetExecutingAssembly().GetName().CodeBase
		Dim str = Mid(path, 1, path.LastIndexOf("/"))
		Dim url = str + "/" + My.Resources.Resource1.FileLicenseHtml
		Me.WebBrowser1.Navigate(url)
	End Sub

	Private Sub BT_Close_Click(sender As Object, e As EventArgs) Handles BT_Close.Click
		Me.DialogResult = DialogResult.OK
		Me.Close()
	End Sub

	Private Sub BT_Continue_Click(sender As Object, e As EventArgs) Handles BT_Continue.Click
		' Saved before closing so acceptance persists across runs.
		My.Settings.AcceptEULA = True
		My.Settings.Save()
		Me.DialogResult = DialogResult.OK
		Me.Close()
	End Sub

	''' <summary>
	''' Continue is enabled only while Agree is checked, so unchecking Agree disables it again.
	''' </summary>
	Private Sub RB_Agree_CheckedChanged(sender As Object, e As EventArgs) Handles RB_Agree.CheckedChanged
		If Me.RB_Agree.Checked Then
			Me.BT_Continue.Enabled = True
		Else
			Me.BT_Continue.Enabled = False
		End If
	End Sub

	Private Sub BT_Cancel_Click(sender As Object, e As EventArgs) Handles BT_Cancel.Click
		Me.DialogResult = DialogResult.Cancel
		Me.Close()
	End Sub

	Private Sub Form2_Closed(sender As Object, e As EventArgs) Handles MyBase.Closed
		Me.WebBrowser1.Dispose()
	End Sub
End Class
