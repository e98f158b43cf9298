''' <summary>
''' Shows one server's latest answer: its vitals, its players and its settings. The form is kept in
''' the server's ServerDetails while it is open, and GameProtocol calls UpdateData after each query.
''' </summary>
Partial Public Class frmServerDetails
    Inherits System.Windows.Forms.Form
    Private Server As clsServer
    Private Delegate Sub ShowDataHandler(ByVal TimedOut As Boolean)
#Region " Windows Form Designer generated code "

    <System.Diagnostics.DebuggerStepThrough()> Public Sub New(ByVal s As clsServer)
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        Server = s
    End Sub

#End Region

    ''' <summary>
    ''' Called from the query's thread while it holds the server's LItem lock, so the work is handed
    ''' to the form's own thread without waiting for it.
    ''' </summary>
    Public Sub UpdateData(ByVal TimedOut As Boolean)
        If Me.IsHandleCreated Then
            Me.BeginInvoke(New ShowDataHandler(AddressOf ShowData), New Object() {TimedOut})
        End If
    End Sub

    Private Sub ShowData(ByVal TimedOut As Boolean)
        Dim p As clsPlayer
        Dim Item As ListViewItem
        Dim i As Integer

        With Server
            lblInfo.Text = "Name: " & .ServerName & vbCrLf & _
                "Server: " & .ServerID & vbCrLf & _
                "Game: " & .GameName & vbCrLf & _
                "Map: " & .Map & vbCrLf & _
                "Players: " & .PlayersString & vbCrLf & _
                "Ping: " & .Ping & vbCrLf & _
                "Refreshed: " & .LastRefresh
            If TimedOut Then lblInfo.Text = lblInfo.Text & vbCrLf & "The server does not answer."

            lstPlayers.Items.Clear()
            For Each p In .PlayerList
                Item = New ListViewItem(New String() {p.Name, CStr(p.Score), CStr(p.Ping)})
                If p.IsFriend AndAlso p.Buddy.UseColor Then
                    Item.ForeColor = Color.FromArgb(p.Buddy.FriendColor)
                ElseIf p.IsFriend Then
                    Item.ForeColor = Color.FromArgb(Settings.FriendColor)
                End If
                lstPlayers.Items.Add(Item)
            Next

            ' Settings come as name and value in turn; a list that starts with an empty field has
            ' its first name at index 1.
            lstSettings.Items.Clear()
            If Not .SettingList Is Nothing Then
                If .SettingList.Length > 0 AndAlso .SettingList(0) = "" Then i = 1
                Do While i < .SettingList.Length - 1
                    lstSettings.Items.Add(New ListViewItem(New String() {.SettingList(i), .SettingList(i + 1)}))
                    i = i + 2
                Loop
            End If
        End With
    End Sub

    Private Sub frmServerDetails_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ShowData(Server.TimedOut > 0)
    End Sub

    Private Sub cmdJoin_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdJoin.Click
        JoinGame(Server)
    End Sub

    Private Sub cmdRefresh_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdRefresh.Click
        ' Off the window's thread, and never while the server's query is already running.
        MainForm.QueryServer(Server)
    End Sub

    Private Sub cmdClose_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdClose.Click
        Me.Close()
    End Sub

    Private Sub frmServerDetails_Closed(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Closed
        Server.ServerDetails = Nothing
    End Sub
End Class
