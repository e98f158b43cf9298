Option Explicit On 

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> Partial Class frmServerDetails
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
    Friend WithEvents lblInfo As System.Windows.Forms.Label
    Friend WithEvents lstPlayers As System.Windows.Forms.ListView
    Friend WithEvents lstSettings As System.Windows.Forms.ListView
    Friend WithEvents colName As System.Windows.Forms.ColumnHeader
    Friend WithEvents colScore As System.Windows.Forms.ColumnHeader
    Friend WithEvents colPing As System.Windows.Forms.ColumnHeader
    Friend WithEvents colSetting As System.Windows.Forms.ColumnHeader
    Friend WithEvents colValue As System.Windows.Forms.ColumnHeader
    Friend WithEvents cmdJoin As System.Windows.Forms.Button
    Friend WithEvents cmdRefresh As System.Windows.Forms.Button
    Friend WithEvents cmdClose As System.Windows.Forms.Button
    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.lblInfo = New System.Windows.Forms.Label
        Me.lstPlayers = New System.Windows.Forms.ListView
        Me.colName = New System.Windows.Forms.ColumnHeader
        Me.colScore = New System.Windows.Forms.ColumnHeader
        Me.colPing = New System.Windows.Forms.ColumnHeader
        Me.lstSettings = New System.Windows.Forms.ListView
        Me.colSetting = New System.Windows.Forms.ColumnHeader
        Me.colValue = New System.Windows.Forms.ColumnHeader
        Me.cmdJoin = New System.Windows.Forms.Button
        Me.cmdRefresh = New System.Windows.Forms.Button
        Me.cmdClose = New System.Windows.Forms.Button
        Me.SuspendLayout()
        '
        'lblInfo
        '
        Me.lblInfo.Location = New System.Drawing.Point(8, 8)
        Me.lblInfo.Name = "lblInfo"
        Me.lblInfo.Size = New System.Drawing.Size(276, 112)
        Me.lblInfo.TabIndex = 0
        '
        'lstPlayers
        '
        Me.lstPlayers.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me.colName, Me.colScore, Me.colPing})
        Me.lstPlayers.FullRowSelect = True
        Me.lstPlayers.GridLines = True
        Me.lstPlayers.Location = New System.Drawing.Point(8, 128)
        Me.lstPlayers.Name = "lstPlayers"
        Me.lstPlayers.Size = New System.Drawing.Size(276, 200)
        Me.lstPlayers.TabIndex = 1
        Me.lstPlayers.View = System.Windows.Forms.View.Details
        '
        'colName
        '
        Me.colName.Text = "Name"
        Me.colName.Width = 150
        '
        'colScore
        '
        Me.colScore.Text = "Score"
        Me.colScore.Width = 56
        '
        'colPing
        '
        Me.colPing.Text = "Ping"
        Me.colPing.Width = 56
        '
        'lstSettings
        '
        Me.lstSettings.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me.colSetting, Me.colValue})
        Me.lstSettings.FullRowSelect = True
        Me.lstSettings.GridLines = True
        Me.lstSettings.Location = New System.Drawing.Point(292, 8)
        Me.lstSettings.Name = "lstSettings"
        Me.lstSettings.Size = New System.Drawing.Size(260, 320)
        Me.lstSettings.TabIndex = 2
        Me.lstSettings.View = System.Windows.Forms.View.Details
        '
        'colSetting
        '
        Me.colSetting.Text = "Setting"
        Me.colSetting.Width = 110
        '
        'colValue
        '
        Me.colValue.Text = "Value"
        Me.colValue.Width = 140
        '
        'cmdJoin
        '
        Me.cmdJoin.Location = New System.Drawing.Point(320, 336)
        Me.cmdJoin.Name = "cmdJoin"
        Me.cmdJoin.Size = New System.Drawing.Size(72, 36)
        Me.cmdJoin.TabIndex = 3
        Me.cmdJoin.Text = "&Join"
        '
        'cmdRefresh
        '
        Me.cmdRefresh.Location = New System.Drawing.Point(400, 336)
        Me.cmdRefresh.Name = "cmdRefresh"
        Me.cmdRefresh.Size = New System.Drawing.Size(72, 36)
        Me.cmdRefresh.TabIndex = 4
        Me.cmdRefresh.Text = "&Refresh"
        '
        'cmdClose
        '
        Me.cmdClose.Location = New System.Drawing.Point(480, 336)
        Me.cmdClose.Name = "cmdClose"
        Me.cmdClose.Size = New System.Drawing.Size(72, 36)
        Me.cmdClose.TabIndex = 5
        Me.cmdClose.Text = "Close"
        '
        'frmServerDetails
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.ClientSize = New System.Drawing.Size(560, 380)
        Me.Controls.Add(Me.cmdClose)
        Me.Controls.Add(Me.cmdRefresh)
        Me.Controls.Add(Me.cmdJoin)
        Me.Controls.Add(Me.lstSettings)
        Me.Controls.Add(Me.lstPlayers)
        Me.Controls.Add(Me.lblInfo)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.MaximizeBox = False
        Me.Name = "frmServerDetails"
        Me.Text = "Server Details"
        Me.ResumeLayout(False)

    End Sub
#End Region
End Class
