<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmEmailSettings
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents cmdCancel As System.Windows.Forms.Button
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents cmdTest As System.Windows.Forms.Button
    Friend WithEvents txtTimeOuts As System.Windows.Forms.NumericUpDown
    Friend WithEvents chkEnable As System.Windows.Forms.CheckBox
    Friend WithEvents cmbSendRepeat As System.Windows.Forms.ComboBox
    Friend WithEvents Label6 As System.Windows.Forms.Label
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents txtPort As System.Windows.Forms.TextBox
    Friend WithEvents txtSMTP As System.Windows.Forms.TextBox
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents cmdSave As System.Windows.Forms.Button
    Friend WithEvents txtTo As System.Windows.Forms.TextBox
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents Group1 As System.Windows.Forms.GroupBox

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.Resources.ResourceManager = New System.Resources.ResourceManager(GetType(frmEmailSettings))
        Me.cmdCancel = New System.Windows.Forms.Button
        Me.cmdSave = New System.Windows.Forms.Button
        Me.Group1 = New System.Windows.Forms.GroupBox
        Me.txtTimeOuts = New System.Windows.Forms.NumericUpDown
        Me.txtPort = New System.Windows.Forms.TextBox
        Me.Label6 = New System.Windows.Forms.Label
        Me.cmbSendRepeat = New System.Windows.Forms.ComboBox
        Me.Label5 = New System.Windows.Forms.Label
        Me.Label4 = New System.Windows.Forms.Label
        Me.Label3 = New System.Windows.Forms.Label
        Me.chkEnable = New System.Windows.Forms.CheckBox
        Me.txtSMTP = New System.Windows.Forms.TextBox
        Me.txtTo = New System.Windows.Forms.TextBox
        Me.Label2 = New System.Windows.Forms.Label
        Me.Label1 = New System.Windows.Forms.Label
        Me.cmdTest = New System.Windows.Forms.Button
        Me.Group1.SuspendLayout()
        CType(Me.txtTimeOuts, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'cmdCancel
        '
        Me.cmdCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.cmdCancel.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.cmdCancel.Location = New System.Drawing.Point(312, 164)
        Me.cmdCancel.Name = "cmdCancel"
        Me.cmdCancel.Size = New System.Drawing.Size(72, 36)
        Me.cmdCancel.TabIndex = 1
        Me.cmdCancel.Text = "&Cancel"
        '
        'cmdSave
        '
        Me.cmdSave.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.cmdSave.Location = New System.Drawing.Point(232, 164)
        Me.cmdSave.Name = "cmdSave"
        Me.cmdSave.Size = New System.Drawing.Size(72, 36)
        Me.cmdSave.TabIndex = 0
        Me.cmdSave.Text = "&Save"
        '
        'Group1
        '
        Me.Group1.Controls.Add(Me.txtTimeOuts)
        Me.Group1.Controls.Add(Me.txtPort)
        Me.Group1.Controls.Add(Me.Label6)
        Me.Group1.Controls.Add(Me.cmbSendRepeat)
        Me.Group1.Controls.Add(Me.Label5)
        Me.Group1.Controls.Add(Me.Label4)
        Me.Group1.Controls.Add(Me.Label3)
        Me.Group1.Controls.Add(Me.chkEnable)
        Me.Group1.Controls.Add(Me.txtSMTP)
        Me.Group1.Controls.Add(Me.txtTo)
        Me.Group1.Controls.Add(Me.Label2)
        Me.Group1.Controls.Add(Me.Label1)
        Me.Group1.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.Group1.Location = New System.Drawing.Point(4, 0)
        Me.Group1.Name = "Group1"
        Me.Group1.Size = New System.Drawing.Size(384, 156)
        Me.Group1.TabIndex = 10
        Me.Group1.TabStop = False
        Me.Group1.Text = "Settings"
        '
        'txtTimeOuts
        '
        Me.txtTimeOuts.Location = New System.Drawing.Point(96, 88)
        Me.txtTimeOuts.Minimum = New Decimal(New Integer() {2, 0, 0, 0})
        Me.txtTimeOuts.Name = "txtTimeOuts"
        Me.txtTimeOuts.Size = New System.Drawing.Size(52, 20)
        Me.txtTimeOuts.TabIndex = 11
        Me.txtTimeOuts.Value = New Decimal(New Integer() {2, 0, 0, 0})
        '
        'txtPort
        '
        Me.txtPort.Location = New System.Drawing.Point(324, 62)
        Me.txtPort.Name = "txtPort"
        Me.txtPort.Size = New System.Drawing.Size(52, 20)
        Me.txtPort.TabIndex = 8
        Me.txtPort.Text = "25"
        '
        'Label6
        '
        Me.Label6.Location = New System.Drawing.Point(296, 64)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(28, 16)
        Me.Label6.TabIndex = 10
        Me.Label6.Text = "Port"
        Me.Label6.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'cmbSendRepeat
        '
        Me.cmbSendRepeat.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbSendRepeat.Location = New System.Drawing.Point(268, 120)
        Me.cmbSendRepeat.Name = "cmbSendRepeat"
        Me.cmbSendRepeat.Size = New System.Drawing.Size(112, 21)
        Me.cmbSendRepeat.TabIndex = 4
        '
        'Label5
        '
        Me.Label5.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.Label5.Location = New System.Drawing.Point(148, 124)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(112, 16)
        Me.Label5.TabIndex = 8
        Me.Label5.Text = "Send new email every"
        Me.Label5.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'Label4
        '
        Me.Label4.Location = New System.Drawing.Point(152, 90)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(56, 16)
        Me.Label4.TabIndex = 7
        Me.Label4.Text = "timeouts"
        '
        'Label3
        '
        Me.Label3.Location = New System.Drawing.Point(28, 90)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(64, 16)
        Me.Label3.TabIndex = 5
        Me.Label3.Text = "Send After"
        Me.Label3.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'chkEnable
        '
        Me.chkEnable.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.chkEnable.Location = New System.Drawing.Point(12, 16)
        Me.chkEnable.Name = "chkEnable"
        Me.chkEnable.Size = New System.Drawing.Size(124, 16)
        Me.chkEnable.TabIndex = 5
        Me.chkEnable.Text = "Enable Notifications"
        '
        'txtSMTP
        '
        Me.txtSMTP.Location = New System.Drawing.Point(96, 62)
        Me.txtSMTP.Name = "txtSMTP"
        Me.txtSMTP.Size = New System.Drawing.Size(184, 20)
        Me.txtSMTP.TabIndex = 7
        Me.txtSMTP.Text = ""
        '
        'txtTo
        '
        Me.txtTo.Location = New System.Drawing.Point(96, 36)
        Me.txtTo.Name = "txtTo"
        Me.txtTo.Size = New System.Drawing.Size(280, 20)
        Me.txtTo.TabIndex = 6
        Me.txtTo.Text = ""
        '
        'Label2
        '
        Me.Label2.Location = New System.Drawing.Point(20, 64)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(72, 16)
        Me.Label2.TabIndex = 1
        Me.Label2.Text = "SMTP Server"
        Me.Label2.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'Label1
        '
        Me.Label1.Location = New System.Drawing.Point(36, 38)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(56, 16)
        Me.Label1.TabIndex = 0
        Me.Label1.Text = "Email To"
        Me.Label1.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'cmdTest
        '
        Me.cmdTest.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.cmdTest.Location = New System.Drawing.Point(8, 164)
        Me.cmdTest.Name = "cmdTest"
        Me.cmdTest.Size = New System.Drawing.Size(72, 36)
        Me.cmdTest.TabIndex = 3
        Me.cmdTest.Text = "Test"
        '
        'frmEmailSettings
        '
        Me.AcceptButton = Me.cmdSave
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.CancelButton = Me.cmdCancel
        Me.ClientSize = New System.Drawing.Size(390, 206)
        Me.Controls.Add(Me.cmdTest)
        Me.Controls.Add(Me.Group1)
        Me.Controls.Add(Me.cmdCancel)
        Me.Controls.Add(Me.cmdSave)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmEmailSettings"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Email Settings"
        Me.Group1.ResumeLayout(False)
        CType(Me.txtTimeOuts, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub

End Class
