Option Explicit On 

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> Partial Class frmAutoJoin
    Inherits System.Windows.Forms.Form

#Region "Windows Form Designer generated code "
    'Form overrides dispose to clean up the component list.
    Protected Overloads Overrides Sub Dispose(ByVal Disposing As Boolean)
        If Disposing Then
            If Not components Is Nothing Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(Disposing)
    End Sub
    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer
    Friend WithEvents lblMessage As System.Windows.Forms.Label
    Friend WithEvents cmdQueue As System.Windows.Forms.Button
    Friend WithEvents cmdJoin As System.Windows.Forms.Button
    Friend WithEvents cmdCancel As System.Windows.Forms.Button
    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.lblMessage = New System.Windows.Forms.Label
        Me.cmdQueue = New System.Windows.Forms.Button
        Me.cmdJoin = New System.Windows.Forms.Button
        Me.cmdCancel = New System.Windows.Forms.Button
        Me.SuspendLayout()
        '
        'lblMessage
        '
        Me.lblMessage.Location = New System.Drawing.Point(12, 12)
        Me.lblMessage.Name = "lblMessage"
        Me.lblMessage.Size = New System.Drawing.Size(300, 44)
        Me.lblMessage.TabIndex = 0
        Me.lblMessage.Text = "The server is full. Queue will join it as soon as a slot frees."
        '
        'cmdQueue
        '
        Me.cmdQueue.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.cmdQueue.Location = New System.Drawing.Point(12, 64)
        Me.cmdQueue.Name = "cmdQueue"
        Me.cmdQueue.Size = New System.Drawing.Size(92, 36)
        Me.cmdQueue.TabIndex = 1
        Me.cmdQueue.Text = "&Queue"
        '
        'cmdJoin
        '
        Me.cmdJoin.DialogResult = System.Windows.Forms.DialogResult.Ignore
        Me.cmdJoin.Location = New System.Drawing.Point(116, 64)
        Me.cmdJoin.Name = "cmdJoin"
        Me.cmdJoin.Size = New System.Drawing.Size(92, 36)
        Me.cmdJoin.TabIndex = 2
        Me.cmdJoin.Text = "&Join Anyway"
        '
        'cmdCancel
        '
        Me.cmdCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.cmdCancel.Location = New System.Drawing.Point(220, 64)
        Me.cmdCancel.Name = "cmdCancel"
        Me.cmdCancel.Size = New System.Drawing.Size(92, 36)
        Me.cmdCancel.TabIndex = 3
        Me.cmdCancel.Text = "&Cancel"
        '
        'frmAutoJoin
        '
        Me.AcceptButton = Me.cmdQueue
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.CancelButton = Me.cmdCancel
        Me.ClientSize = New System.Drawing.Size(324, 112)
        Me.Controls.Add(Me.cmdCancel)
        Me.Controls.Add(Me.cmdJoin)
        Me.Controls.Add(Me.cmdQueue)
        Me.Controls.Add(Me.lblMessage)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmAutoJoin"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Server Full"
        Me.ResumeLayout(False)

    End Sub
#End Region
End Class
