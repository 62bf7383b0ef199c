<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Form1
    Inherits System.Windows.Forms.Form

    'フォームがコンポーネントの一覧をクリーンアップするために dispose をオーバーライドします。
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

    'Windows フォーム デザイナーで必要です。
    Private components As System.ComponentModel.IContainer

    'メモ: 以下のプロシージャは Windows フォーム デザイナーで必要です。
    'Windows フォーム デザイナーを使用して変更できます。  
    'コード エディターを使って変更しないでください。
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(Form1))
        Me.PB_Target = New System.Windows.Forms.PictureBox()
        Me.LB_Target = New System.Windows.Forms.Label()
        Me.LB_Progress = New System.Windows.Forms.Label()
        Me.TimerProgress = New System.Windows.Forms.Timer(Me.components)
        Me.LB_Guidance = New System.Windows.Forms.Label()
        Me.BT_Exit = New System.Windows.Forms.Button()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.PB_Master = New System.Windows.Forms.PictureBox()
        Me.LB_Master = New System.Windows.Forms.Label()
        Me.PanelMaster = New System.Windows.Forms.Panel()
        Me.LB_MasterSN = New System.Windows.Forms.Label()
        Me.LB_MasterDevice = New System.Windows.Forms.Label()
        Me.PanelTarget = New System.Windows.Forms.Panel()
        Me.LB_TargetSN = New System.Windows.Forms.Label()
        Me.LB_TargetDevice = New System.Windows.Forms.Label()
        Me.LB_State = New System.Windows.Forms.Label()
        Me.TimerErrorDialog = New System.Windows.Forms.Timer(Me.components)
        Me.TimerWaitReconnection = New System.Windows.Forms.Timer(Me.components)
        CType(Me.PB_Target, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.PB_Master, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.PanelMaster.SuspendLayout()
        Me.PanelTarget.SuspendLayout()
        Me.SuspendLayout()
        '
        'PB_Target
        '
        resources.ApplyResources(Me.PB_Target, "PB_Target")
        Me.PB_Target.Name = "PB_Target"
        Me.PB_Target.TabStop = False
        '
        'LB_Target
        '
        resources.ApplyResources(Me.LB_Target, "LB_Target")
        Me.LB_Target.Name = "LB_Target"
        '
        'LB_Progress
        '
        resources.ApplyResources(Me.LB_Progress, "LB_Progress")
        Me.LB_Progress.Name = "LB_Progress"
        '
        'LB_Guidance
        '
        Me.LB_Guidance.AutoEllipsis = True
        resources.ApplyResources(Me.LB_Guidance, "LB_Guidance")
        Me.LB_Guidance.BackColor = System.Drawing.SystemColors.Control
        Me.LB_Guidance.Name = "LB_Guidance"
        '
        'BT_Exit
        '
        resources.ApplyResources(Me.BT_Exit, "BT_Exit")
        Me.BT_Exit.Name = "BT_Exit"
        Me.BT_Exit.UseVisualStyleBackColor = True
        '
        'Label1
        '
        resources.ApplyResources(Me.Label1, "Label1")
        Me.Label1.Cursor = System.Windows.Forms.Cursors.Hand
        Me.Label1.ForeColor = System.Drawing.SystemColors.GrayText
        Me.Label1.Name = "Label1"
        '
        'Label2
        '
        resources.ApplyResources(Me.Label2, "Label2")
        Me.Label2.ForeColor = System.Drawing.SystemColors.GrayText
        Me.Label2.Name = "Label2"
        '
        'PB_Master
        '
        resources.ApplyResources(Me.PB_Master, "PB_Master")
        Me.PB_Master.Name = "PB_Master"
        Me.PB_Master.TabStop = False
        '
        'LB_Master
        '
        resources.ApplyResources(Me.LB_Master, "LB_Master")
        Me.LB_Master.Name = "LB_Master"
        '
        'PanelMaster
        '
        Me.PanelMaster.BackColor = System.Drawing.Color.White
        Me.PanelMaster.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.PanelMaster.Controls.Add(Me.LB_MasterSN)
        Me.PanelMaster.Controls.Add(Me.LB_MasterDevice)
        Me.PanelMaster.Controls.Add(Me.LB_Master)
        Me.PanelMaster.Controls.Add(Me.PB_Master)
        resources.ApplyResources(Me.PanelMaster, "PanelMaster")
        Me.PanelMaster.Name = "PanelMaster"
        '
        'LB_MasterSN
        '
        resources.ApplyResources(Me.LB_MasterSN, "LB_MasterSN")
        Me.LB_MasterSN.Name = "LB_MasterSN"
        '
        'LB_MasterDevice
        '
        resources.ApplyResources(Me.LB_MasterDevice, "LB_MasterDevice")
        Me.LB_MasterDevice.Name = "LB_MasterDevice"
        '
        'PanelTarget
        '
        Me.PanelTarget.BackColor = System.Drawing.Color.White
        Me.PanelTarget.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.PanelTarget.Controls.Add(Me.LB_TargetSN)
        Me.PanelTarget.Controls.Add(Me.LB_TargetDevice)
        Me.PanelTarget.Controls.Add(Me.LB_Target)
        Me.PanelTarget.Controls.Add(Me.PB_Target)
        resources.ApplyResources(Me.PanelTarget, "PanelTarget")
        Me.PanelTarget.Name = "PanelTarget"
        '
        'LB_TargetSN
        '
        resources.ApplyResources(Me.LB_TargetSN, "LB_TargetSN")
        Me.LB_TargetSN.Name = "LB_TargetSN"
        '
        'LB_TargetDevice
        '
        resources.ApplyResources(Me.LB_TargetDevice, "LB_TargetDevice")
        Me.LB_TargetDevice.Name = "LB_TargetDevice"
        '
        'LB_State
        '
        resources.ApplyResources(Me.LB_State, "LB_State")
        Me.LB_State.BackColor = System.Drawing.Color.White
        Me.LB_State.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.LB_State.Name = "LB_State"
        '
        'Form1
        '
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.None
        Me.BackColor = System.Drawing.SystemColors.Control
        resources.ApplyResources(Me, "$this")
        Me.Controls.Add(Me.LB_State)
        Me.Controls.Add(Me.PanelTarget)
        Me.Controls.Add(Me.PanelMaster)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.BT_Exit)
        Me.Controls.Add(Me.LB_Guidance)
        Me.Controls.Add(Me.LB_Progress)
        Me.MaximizeBox = False
        Me.Name = "Form1"
        CType(Me.PB_Target, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.PB_Master, System.ComponentModel.ISupportInitialize).EndInit()
        Me.PanelMaster.ResumeLayout(False)
        Me.PanelMaster.PerformLayout()
        Me.PanelTarget.ResumeLayout(False)
        Me.PanelTarget.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents PB_Target As PictureBox
    Friend WithEvents LB_Target As Label
    Friend WithEvents LB_Progress As Label
    Friend WithEvents TimerProgress As Timer
    Friend WithEvents LB_Guidance As Label
    Friend WithEvents BT_Exit As Button
    Friend WithEvents Label1 As Label
    Friend WithEvents Label2 As Label
    Friend WithEvents PB_Master As PictureBox
    Friend WithEvents LB_Master As Label
    Friend WithEvents PanelMaster As Panel
    Friend WithEvents LB_MasterDevice As Label
    Friend WithEvents PanelTarget As Panel
    Friend WithEvents LB_TargetDevice As Label
    Friend WithEvents LB_State As Label
    Friend WithEvents LB_MasterSN As Label
    Friend WithEvents LB_TargetSN As Label
    Friend WithEvents TimerErrorDialog As Timer
    Friend WithEvents TimerWaitReconnection As Timer
End Class
