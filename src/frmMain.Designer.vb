Option Explicit On 

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> Partial Class frmMain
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
    Friend WithEvents MainMenu1 As System.Windows.Forms.MainMenu
    Friend WithEvents mnuFile As System.Windows.Forms.MenuItem
    Friend WithEvents mnuEmailSettings As System.Windows.Forms.MenuItem
    Friend WithEvents mnuMessageLog As System.Windows.Forms.MenuItem
    Friend WithEvents mnuSep1 As System.Windows.Forms.MenuItem
    Friend WithEvents mnuExit As System.Windows.Forms.MenuItem
    Friend WithEvents mnuServer As System.Windows.Forms.MenuItem
    Friend WithEvents mnuJoin As System.Windows.Forms.MenuItem
    Friend WithEvents mnuDetails As System.Windows.Forms.MenuItem
    Friend WithEvents mnuRefresh As System.Windows.Forms.MenuItem
    Friend WithEvents mnuRefreshAll As System.Windows.Forms.MenuItem
    Friend WithEvents lstServers As System.Windows.Forms.ListView
    Friend WithEvents colGame As System.Windows.Forms.ColumnHeader
    Friend WithEvents colServer As System.Windows.Forms.ColumnHeader
    Friend WithEvents colName As System.Windows.Forms.ColumnHeader
    Friend WithEvents colPing As System.Windows.Forms.ColumnHeader
    Friend WithEvents colRefreshed As System.Windows.Forms.ColumnHeader
    Friend WithEvents colPlayers As System.Windows.Forms.ColumnHeader
    Friend WithEvents colFriends As System.Windows.Forms.ColumnHeader
    Friend WithEvents colMap As System.Windows.Forms.ColumnHeader
    Friend WithEvents colMemo As System.Windows.Forms.ColumnHeader
    Friend WithEvents NotifyIcon1 As System.Windows.Forms.NotifyIcon
    Friend WithEvents tmrQuery As System.Windows.Forms.Timer
    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container
        Dim resources As System.Resources.ResourceManager = New System.Resources.ResourceManager(GetType(frmMain))
        Me.MainMenu1 = New System.Windows.Forms.MainMenu
        Me.mnuFile = New System.Windows.Forms.MenuItem
        Me.mnuEmailSettings = New System.Windows.Forms.MenuItem
        Me.mnuMessageLog = New System.Windows.Forms.MenuItem
        Me.mnuSep1 = New System.Windows.Forms.MenuItem
        Me.mnuExit = New System.Windows.Forms.MenuItem
        Me.mnuServer = New System.Windows.Forms.MenuItem
        Me.mnuJoin = New System.Windows.Forms.MenuItem
        Me.mnuDetails = New System.Windows.Forms.MenuItem
        Me.mnuRefresh = New System.Windows.Forms.MenuItem
        Me.mnuRefreshAll = New System.Windows.Forms.MenuItem
        Me.lstServers = New System.Windows.Forms.ListView
        Me.colGame = New System.Windows.Forms.ColumnHeader
        Me.colServer = New System.Windows.Forms.ColumnHeader
        Me.colName = New System.Windows.Forms.ColumnHeader
        Me.colPing = New System.Windows.Forms.ColumnHeader
        Me.colRefreshed = New System.Windows.Forms.ColumnHeader
        Me.colPlayers = New System.Windows.Forms.ColumnHeader
        Me.colFriends = New System.Windows.Forms.ColumnHeader
        Me.colMap = New System.Windows.Forms.ColumnHeader
        Me.colMemo = New System.Windows.Forms.ColumnHeader
        Me.NotifyIcon1 = New System.Windows.Forms.NotifyIcon(Me.components)
        Me.tmrQuery = New System.Windows.Forms.Timer(Me.components)
        Me.SuspendLayout()
        '
        'MainMenu1
        '
        Me.MainMenu1.MenuItems.AddRange(New System.Windows.Forms.MenuItem() {Me.mnuFile, Me.mnuServer})
        '
        'mnuFile
        '
        Me.mnuFile.Index = 0
        Me.mnuFile.MenuItems.AddRange(New System.Windows.Forms.MenuItem() {Me.mnuEmailSettings, Me.mnuMessageLog, Me.mnuSep1, Me.mnuExit})
        Me.mnuFile.Text = "&File"
        '
        'mnuEmailSettings
        '
        Me.mnuEmailSettings.Index = 0
        Me.mnuEmailSettings.Text = "&Email Settings..."
        '
        'mnuMessageLog
        '
        Me.mnuMessageLog.Index = 1
        Me.mnuMessageLog.Text = "&Message Log..."
        '
        'mnuSep1
        '
        Me.mnuSep1.Index = 2
        Me.mnuSep1.Text = "-"
        '
        'mnuExit
        '
        Me.mnuExit.Index = 3
        Me.mnuExit.Text = "E&xit"
        '
        'mnuServer
        '
        Me.mnuServer.Index = 1
        Me.mnuServer.MenuItems.AddRange(New System.Windows.Forms.MenuItem() {Me.mnuJoin, Me.mnuDetails, Me.mnuRefresh, Me.mnuRefreshAll})
        Me.mnuServer.Text = "&Server"
        '
        'mnuJoin
        '
        Me.mnuJoin.Index = 0
        Me.mnuJoin.Text = "&Join"
        '
        'mnuDetails
        '
        Me.mnuDetails.Index = 1
        Me.mnuDetails.Text = "&Details..."
        '
        'mnuRefresh
        '
        Me.mnuRefresh.Index = 2
        Me.mnuRefresh.Text = "&Refresh"
        '
        'mnuRefreshAll
        '
        Me.mnuRefreshAll.Index = 3
        Me.mnuRefreshAll.Text = "Refresh &All"
        '
        'lstServers
        '
        Me.lstServers.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me.colGame, Me.colServer, Me.colName, Me.colPing, Me.colRefreshed, Me.colPlayers, Me.colFriends, Me.colMap, Me.colMemo})
        Me.lstServers.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lstServers.FullRowSelect = True
        Me.lstServers.GridLines = True
        Me.lstServers.HideSelection = False
        Me.lstServers.Location = New System.Drawing.Point(0, 0)
        Me.lstServers.MultiSelect = False
        Me.lstServers.Name = "lstServers"
        Me.lstServers.Size = New System.Drawing.Size(792, 313)
        Me.lstServers.TabIndex = 0
        Me.lstServers.View = System.Windows.Forms.View.Details
        '
        'colGame
        '
        Me.colGame.Text = "Game"
        Me.colGame.Width = 110
        '
        'colServer
        '
        Me.colServer.Text = "Server"
        Me.colServer.Width = 120
        '
        'colName
        '
        Me.colName.Text = "Name"
        Me.colName.Width = 150
        '
        'colPing
        '
        Me.colPing.Text = "Ping"
        Me.colPing.Width = 44
        '
        'colRefreshed
        '
        Me.colRefreshed.Text = "Refreshed"
        Me.colRefreshed.Width = 76
        '
        'colPlayers
        '
        Me.colPlayers.Text = "Players"
        Me.colPlayers.Width = 56
        '
        'colFriends
        '
        Me.colFriends.Text = "Friends"
        Me.colFriends.Width = 52
        '
        'colMap
        '
        Me.colMap.Text = "Map"
        Me.colMap.Width = 90
        '
        'colMemo
        '
        Me.colMemo.Text = "Memo"
        Me.colMemo.Width = 90
        '
        'NotifyIcon1
        '
        Me.NotifyIcon1.Icon = CType(resources.GetObject("NotifyIcon1.Icon"), System.Drawing.Icon)
        Me.NotifyIcon1.Visible = True
        '
        'tmrQuery
        '
        Me.tmrQuery.Interval = 1000
        '
        'frmMain
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.ClientSize = New System.Drawing.Size(792, 313)
        Me.Controls.Add(Me.lstServers)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Menu = Me.MainMenu1
        Me.Name = "frmMain"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.ResumeLayout(False)

    End Sub
#End Region
End Class
