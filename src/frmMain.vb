Imports System.Threading

''' <summary>
''' The server list. Loads the saved servers, gives each its protocol and its row, queries them
''' off the window's thread, and tells of what changed from one answer to the next.
''' </summary>
Partial Public Class frmMain
    Inherits System.Windows.Forms.Form
    ' ServerIDs whose query is running, so that no server is queried twice at the same time
    Private Busy As Hashtable = Hashtable.Synchronized(New Hashtable)
    ' When each server is due again, by ServerID
    Private NextQuery As New Hashtable
    ' The map and player count of each server's previous answer, by ServerID
    Private LastMap As Hashtable = Hashtable.Synchronized(New Hashtable)
    Private LastPlayers As Hashtable = Hashtable.Synchronized(New Hashtable)
    Private SortColumn As Integer = -1
    Private SortDirection As SortOrder
    Private ExitChosen As Boolean
    Private Balloon As New ClsNotifyBalloon
#Region " Windows Form Designer generated code "

    <System.Diagnostics.DebuggerStepThrough()> Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

    End Sub

#End Region

    Private Sub frmMain_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim i As Integer

        Me.Text = APPNAME
        NotifyIcon1.Text = APPNAME

        Servers.Load()
        For i = 1 To Servers.Count
            AddServer(Servers.Item(i))
        Next
        tmrQuery.Start()

        ' The splash runs on a thread of its own and may not have shown its window yet.
        For i = 1 To 50
            If splash.IsHandleCreated Then Exit For
            Thread.Sleep(100)
        Next
        If splash.IsHandleCreated Then splash.Invoke(New MethodInvoker(AddressOf splash.Close))
    End Sub

    ''' <summary>
    ''' Gives a server its row, its protocol and the handlers of its protocol's events.
    ''' </summary>
    Friend Sub AddServer(ByVal s As clsServer)
        s.LItem = New ListViewItem(New String() {s.GameName, s.ServerID, "", "", "", "", "", "", ""})
        s.LItem.Tag = s
        s.ServerProtocol = CreateProtocol(s)
        AddHandler s.ServerProtocol.ServerUpdate, AddressOf Protocol_ServerUpdate
        AddHandler s.ServerProtocol.TimeOutEvent, AddressOf Protocol_TimeOut
        lstServers.Items.Add(s.LItem)
    End Sub

    Friend Shared Function CreateProtocol(ByVal s As clsServer) As GameProtocol
        Select Case s.Game.Engine
            Case clsGame.EnumEngine.GameSpy : Return New GameSpyProtocol(s)
            Case clsGame.EnumEngine.GameSpy2 : Return New GameSpyProtocol2(s)
            Case clsGame.EnumEngine.GameSpy3 : Return New GameSpyProtocol3(s)
            Case clsGame.EnumEngine.GameSpy4 : Return New GameSpyProtocol4(s)
            Case clsGame.EnumEngine.QW : Return New QuakeWorldProtocol(s)
            Case clsGame.EnumEngine.Q2 : Return New Quake2Protocol(s)
            Case clsGame.EnumEngine.Q3 : Return New Quake3Protocol(s)
            Case clsGame.EnumEngine.Q4 : Return New Quake4Protocol(s)
            Case clsGame.EnumEngine.Halo : Return New HaloProtocol(s)
            Case clsGame.EnumEngine.Halo2 : Return New HaloProtocol2(s)
            Case clsGame.EnumEngine.HalfLife : Return New HalfLifeProtocol(s)
            Case clsGame.EnumEngine.Vent : Return New VentProtocol(s)
            Case clsGame.EnumEngine.RavenShield : Return New RVSProtocol(s)
            Case clsGame.EnumEngine.FarCry : Return New FCProtocol(s)
            Case clsGame.EnumEngine.TeamSpeak : Return New TSProtocol(s)
            Case clsGame.EnumEngine.NeverWinter : Return New NWNProtocol(s)
            Case clsGame.EnumEngine.MoH : Return New MOHProtocol(s)
            Case clsGame.EnumEngine.Doom3 : Return New Doom3Protocol(s)
            Case clsGame.EnumEngine.Source : Return New SourceProtocol(s)
            Case clsGame.EnumEngine.Steam : Return New SteamProtocol(s)
        End Select
    End Function

#Region "Queries"

    ''' <summary>
    ''' Every server that is not refreshed by hand is queried once every Settings.Refresh seconds,
    ''' whether it answered or not.
    ''' </summary>
    Private Sub tmrQuery_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tmrQuery.Tick
        Dim i As Integer
        Dim s As clsServer

        If Settings.DisableQuery Then Exit Sub
        For i = 1 To Servers.Count
            s = Servers.Item(i)
            If Not s.ManualRefresh Then
                If Not NextQuery.ContainsKey(s.ServerID) OrElse Now >= CDate(NextQuery(s.ServerID)) Then
                    NextQuery(s.ServerID) = Now.AddSeconds(Settings.Refresh)
                    QueryServer(s)
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Queries a server on a pool thread, unless its previous query is still running.
    ''' </summary>
    Friend Sub QueryServer(ByVal s As clsServer)
        SyncLock Busy.SyncRoot
            If Busy.ContainsKey(s.ServerID) Then Exit Sub
            Busy.Add(s.ServerID, s)
        End SyncLock
        ThreadPool.QueueUserWorkItem(AddressOf RunQuery, s)
    End Sub

    Private Sub RunQuery(ByVal state As Object)
        Dim s As clsServer = CType(state, clsServer)
        Try
            s.ServerProtocol.Query()
        Catch ex As Exception
            ' A query that the window's closing cut off is no failure. Under Mono, Invoke wraps what
            ' the window's thread threw.
            If Not bExit Then AppendLog("Query failed: " & ex.GetBaseException.Message, s)
        Finally
            Busy.Remove(s.ServerID)
        End Try
    End Sub

#End Region

#Region "Notifications"

    ''' <summary>
    ''' Logs an event, then, unless the server's alerts are off, plays its sound (its own file, or
    ''' else the enabled sound setting SoundID) and shows a pop-up when Visual is 1.
    ''' </summary>
    Private Sub Tell(ByVal Text As String, ByVal s As clsServer, ByVal AudioFile As String, ByVal SoundID As String, ByVal Visual As Integer)
        Dim Title As String = s.ServerName

        AppendLog(Text, s)
        If s.NoAlert Then Exit Sub

        If Len(AudioFile) > 0 Then
            Sounds.QueueSound(AudioFile)
        ElseIf Len(SoundID) > 0 Then
            With CType(Settings.Sounds.Item(SoundID), clsSound)
                If .Enable Then Sounds.QueueSound(.Path)
            End With
        End If

        If Visual = 1 Then
            If Len(Title) = 0 Then Title = s.ServerID
            If Settings.VisType = 1 Then
                Slider.Queue(Title, Text, s)
            Else
                Balloon.DisplayBalloon(Title, Text, NotifyIcon1, ClsNotifyBalloon.ToolTipIcon.TTI_INFO)
            End If
        End If
    End Sub

    Private Sub Protocol_TimeOut(ByVal gp As GameProtocol)
        Dim s As clsServer = gp.Server

        If s.TimedOut = 0 Then Tell("Server Offline", s, "", "Server Offline", Settings.NotifyServer)
        ' Counts timeouts in a row; a server that never answered (-1) starts at 1 as well.
        s.TimedOut = Math.Max(s.TimedOut, 0) + 1
        If Not s.NoEmail Then EmailUpdate(s)
    End Sub

    Private Sub Protocol_ServerUpdate(ByVal gp As GameProtocol)
        Dim s As clsServer = gp.Server
        Dim Current As New Collection
        Dim p As clsPlayer
        Dim m As clsMap
        Dim Line As String

        If s.TimedOut > 0 Then Tell("Server Online", s, "", "Server Online", Settings.NotifyServer)
        s.TimedOut = 0
        ' The next outage is emailed again.
        s.LastNotify = ""

        ' Friends listed now who were not at the previous answer, then those who left.
        For Each p In s.PlayerList
            If p.IsFriend Then
                Current.Add(p)
                If Not HasPlayer(s.FriendList, p.Name) Then Tell("Friend Online: " & p.Name, s, p.Buddy.AudioFile, "Friend Online", Settings.NotifyFriend)
            End If
        Next
        For Each p In s.FriendList
            If Not HasPlayer(Current, p.Name) Then Tell("Friend Offline: " & p.Name, s, p.Buddy.AudioFile, "Friend Offline", Settings.NotifyFriend)
        Next
        s.FriendList = Current

        If s.Map <> CStr(LastMap(s.ServerID)) Then
            m = FavoriteMap(s)
            If Not m Is Nothing Then Tell("Favorite Map: " & s.Map, s, m.AudioFile, "Favorite Map", Settings.NotifyMap)
        End If
        LastMap(s.ServerID) = s.Map

        If s.Players > 0 And CInt(LastPlayers(s.ServerID)) = 0 Then Tell("Server Active", s, "", "Server Active", Settings.NotifyActive)
        LastPlayers(s.ServerID) = s.Players

        CheckValues(gp)

        If s.LogDetails And Len(s.LogFile) > 0 Then
            Line = Now & vbTab & s.ServerName & vbTab & s.Map & vbTab & s.PlayersString & vbTab & s.Ping
            If s.LogPlayers Then
                For Each p In s.PlayerList
                    Line = Line & vbTab & p.Name
                Next
            End If
            WriteToLog(s.LogFile, Line & vbCrLf)
        End If
    End Sub

    Private Function HasPlayer(ByVal List As Collection, ByVal Name As String) As Boolean
        Dim p As clsPlayer
        For Each p In List
            If p.Name = Name Then Return True
        Next
        Return False
    End Function

    ''' <summary>
    ''' Compares each monitored setting of the answer and tells once when its comparison turns true.
    ''' </summary>
    Private Sub CheckValues(ByVal gp As GameProtocol)
        Dim s As clsServer = gp.Server
        Dim mv As MonitoredValue
        Dim Value As String
        Dim Hit As Boolean
        Dim Text As String

        For Each mv In s.ValueMonitor
            Value = ""
            If Not s.SettingList Is Nothing Then Value = gp.FindKey(s.SettingList, mv.ParamName)
            Select Case mv.ComparisonType
                Case eComparison.EQUAL
                    Hit = (Value = mv.ValueName)
                Case eComparison.NOTEQUAL
                    Hit = (Value <> mv.ValueName)
                Case eComparison.LESSTHAN
                    Hit = (Val(Value) < Val(mv.ValueName))
                Case eComparison.GREATERTHAN
                    Hit = (Val(Value) > Val(mv.ValueName))
                Case eComparison.CHANGED
                    Hit = (Not mv.StartUp And Value <> mv.PreviousValue)
            End Select

            If Hit And Not mv.Notified Then
                Text = mv.ParamName & " is " & Value
                If mv.Email Then EmailNotify(s, s.ServerID & ": " & Text, Text)
                Tell(Text, s, IIf(mv.Audio, mv.AudioFile, ""), "", IIf(mv.Visual, 1, 0))
            End If
            mv.Notified = Hit
            mv.PreviousValue = Value
            mv.StartUp = False
        Next
    End Sub

#End Region

#Region "Commands"

    Private Function SelectedServer() As clsServer
        If lstServers.SelectedItems.Count = 0 Then Return Nothing
        Return CType(lstServers.SelectedItems(0).Tag, clsServer)
    End Function

    Private Sub mnuJoin_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuJoin.Click, lstServers.DoubleClick
        Dim s As clsServer = SelectedServer()
        If Not s Is Nothing Then JoinGame(s)
    End Sub

    Private Sub mnuDetails_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuDetails.Click
        Dim s As clsServer = SelectedServer()
        If s Is Nothing Then Exit Sub
        If s.ServerDetails Is Nothing Then
            s.ServerDetails = New frmServerDetails(s)
            s.ServerDetails.Show()
        Else
            s.ServerDetails.Activate()
        End If
    End Sub

    Private Sub mnuRefresh_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuRefresh.Click
        Dim s As clsServer = SelectedServer()
        If Not s Is Nothing Then QueryServer(s)
    End Sub

    Private Sub mnuRefreshAll_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuRefreshAll.Click
        Dim i As Integer
        For i = 1 To Servers.Count
            QueryServer(Servers.Item(i))
        Next
    End Sub

    Private Sub mnuEmailSettings_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuEmailSettings.Click
        Dim f As New frmEmailSettings
        f.ShowDialog(Me)
        f.Dispose()
    End Sub

    Private Sub mnuMessageLog_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuMessageLog.Click
        Dim f As New frmMessageLog
        f.Show()
    End Sub

    Private Sub mnuExit_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuExit.Click
        ExitChosen = True
        Me.Close()
    End Sub

    Private Sub lstServers_ColumnClick(ByVal sender As Object, ByVal e As ColumnClickEventArgs) Handles lstServers.ColumnClick
        ' A second click on the same column reverses the order.
        If e.Column = SortColumn AndAlso SortDirection = SortOrder.Ascending Then
            SortDirection = SortOrder.Descending
        Else
            SortDirection = SortOrder.Ascending
        End If
        SortColumn = e.Column
        lstServers.ListViewItemSorter = New ListViewComparer(SortColumn, SortDirection)
        lstServers.Sort()
    End Sub

    Private Sub NotifyIcon1_DoubleClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles NotifyIcon1.DoubleClick
        Me.Show()
        Me.WindowState = FormWindowState.Normal
        Me.Activate()
    End Sub

    Private Sub frmMain_Closing(ByVal sender As Object, ByVal e As FormClosingEventArgs) Handles MyBase.FormClosing
        ' When the user closes the window, it hides to the tray if the settings ask for it.
        If Not ExitChosen AndAlso Settings.MainTray AndAlso e.CloseReason = CloseReason.UserClosing Then
            e.Cancel = True
            Me.Hide()
        End If
    End Sub

    Private Sub frmMain_Closed(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Closed
        tmrQuery.Stop()
        NotifyIcon1.Visible = False
        Servers.Save()
        SaveSettings()
        ' Ends the audio and slider threads, so the process exits.
        bExit = True
    End Sub

#End Region
End Class
