<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Form2
    Inherits System.Windows.Forms.Form

    'Form remplace la méthode Dispose pour nettoyer la liste des composants.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Requise par le Concepteur Windows Form
    Private components As System.ComponentModel.IContainer

    'REMARQUE : la procédure suivante est requise par le Concepteur Windows Form
    'Elle peut être modifiée à l'aide du Concepteur Windows Form.  
    'Ne la modifiez pas à l'aide de l'éditeur de code.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
		Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(Form2))
		Me.WebBrowser1 = New System.Windows.Forms.WebBrowser()
		Me.BT_Close = New System.Windows.Forms.Button()
		Me.Label1 = New System.Windows.Forms.Label()
		Me.BT_Continue = New System.Windows.Forms.Button()
		Me.BT_Cancel = New System.Windows.Forms.Button()
		Me.RB_Agree = New System.Windows.Forms.RadioButton()
		Me.RB_Disagree = New System.Windows.Forms.RadioButton()
		Me.SuspendLayout()
		'
		'WebBrowser1
		'
		resources.ApplyResources(Me.WebBrowser1, "WebBrowser1")
		Me.WebBrowser1.Name = "WebBrowser1"
		'
		'BT_Close
		'
		resources.ApplyResources(Me.BT_Close, "BT_Close")
		Me.BT_Close.ForeColor = System.Drawing.SystemColors.ControlText
		Me.BT_Close.Name = "BT_Close"
		Me.BT_Close.UseVisualStyleBackColor = True
		'
		'Label1
		'
		resources.ApplyResources(Me.Label1, "Label1")
		Me.Label1.AutoEllipsis = True
		Me.Label1.Name = "Label1"
		'
		'BT_Continue
		'
		resources.ApplyResources(Me.BT_Continue, "BT_Continue")
		Me.BT_Continue.Name = "BT_Continue"
		Me.BT_Continue.UseVisualStyleBackColor = True
		'
		'BT_Cancel
		'
		resources.ApplyResources(Me.BT_Cancel, "BT_Cancel")
		Me.BT_Cancel.Name = "BT_Cancel"
		Me.BT_Cancel.UseVisualStyleBackColor = True
		'
		'RB_Agree
		'
		resources.ApplyResources(Me.RB_Agree, "RB_Agree")
		Me.RB_Agree.Name = "RB_Agree"
		Me.RB_Agree.TabStop = True
		Me.RB_Agree.UseVisualStyleBackColor = True
		'
		'RB_Disagree
		'
		resources.ApplyResources(Me.RB_Disagree, "RB_Disagree")
		Me.RB_Disagree.Name = "RB_Disagree"
		Me.RB_Disagree.TabStop = True
		Me.RB_Disagree.UseVisualStyleBackColor = True
		'
		'Form2
		'
		resources.ApplyResources(Me, "$this")
		Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
		Me.Controls.Add(Me.BT_Close)
		Me.Controls.Add(Me.RB_Disagree)
		Me.Controls.Add(Me.RB_Agree)
		Me.Controls.Add(Me.BT_Cancel)
		Me.Controls.Add(Me.BT_Continue)
		Me.Controls.Add(Me.WebBrowser1)
		Me.Controls.Add(Me.Label1)
		Me.MaximizeBox = False
		Me.MinimizeBox = False
		Me.Name = "Form2"
		Me.ResumeLayout(False)
		Me.PerformLayout()

	End Sub
	Friend WithEvents WebBrowser1 As WebBrowser
	Friend WithEvents BT_Close As Button
	Friend WithEvents Label1 As Label
	Friend WithEvents BT_Continue As Button
	Friend WithEvents BT_Cancel As Button
	Friend WithEvents RB_Agree As RadioButton
	Friend WithEvents RB_Disagree As RadioButton
End Class
