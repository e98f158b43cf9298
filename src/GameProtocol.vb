Imports System.Text
Imports System.Web
Imports MireRen.clsGame
Imports System.Math
Imports System.Net
Imports System.Net.Sockets
Public Class GameProtocol
    ''' <summary>
    ''' Raised by RaiseTimeout after the row has been colored offline, on the list's thread whenever
    ''' the list needs invoking.
    ''' </summary>
    Public Event TimeOutEvent(ByVal gp As GameProtocol)
    Public Event ReceiveFailed(ByVal gp As GameProtocol)
    ''' <summary>
    ''' Raised at the end of RaiseUpdate, once the row, the details window and the join queue have
    ''' been handled.
    ''' </summary>
    Public Event ServerUpdate(ByVal gp As GameProtocol)
    ''' <summary>
    ''' Shared limit: SendQuery's receive loop must make more than this many 5 ms passes before it
    ''' can end, and WriteLog trims Server.Log back below it.
    ''' </summary>
    Public Const QueueSize As Integer = 50
    Protected sOutString As String
    Protected sserver As clsServer
    ''' <summary>
    ''' Round-trip time in milliseconds of the last SendQuery; 9999 marks that no reply has been
    ''' timed yet.
    ''' </summary>
    Protected lPing As Integer
    ''' <summary>
    ''' Request strings that SendQuery sends in order, one send each; the constructor creates it
    ''' empty and SendQuery only reads it.
    ''' </summary>
    Protected QueryString As Collection

    Protected RemotePort As Integer

    ''' <summary>
    ''' Decoded replies of the last SendQuery in arrival order, one entry per Receive call; each
    ''' query starts with a new Collection.
    ''' </summary>
    Friend PACKET As New Collection

    Public Property Server() As clsServer
        Get
            Return sserver
        End Get
        Set(ByVal Value As clsServer)
            sserver = Value
        End Set
    End Property

    ''' <summary>
    ''' The port falls back in three steps: the server's own query port, else the game's query port,
    ''' else the server's game port; e.g. server 0, game 0 and game port 27015 give 27015.
    ''' </summary>
    Public Sub New(ByVal s As clsServer)
        Server = s
        QueryString = New Collection
        If Server.QueryPort = 0 Then
            RemotePort = s.Game.QueryPort
            If RemotePort = 0 Then
                RemotePort = s.GamePort
            End If
        Else
            RemotePort = s.QueryPort
        End If
    End Sub

    ''' <summary>
    ''' Runs one full request/response exchange and returns True only if the receive loop ended
    ''' before Settings.QueryTimeout; after a timeout PACKET may still hold partial replies, and
    ''' lPing stays 9999 if nothing arrived.
    ''' </summary>
    Public Function SendQuery() As Boolean
        Dim b(4096) As Byte
        Dim i As Integer
        Dim QueryData() As Byte
        Dim s As Socket
        Dim start As Integer
        Dim Timeout As Boolean = False
        Dim connectStart As Integer
        Dim remote As IPEndPoint
        Dim passes As Integer
        PACKET = New Collection
        lPing = 9999

        If Not IsNumeric(Replace(Server.Address, ".", "")) Then
            Try
                ' The first resolved address is used and a lookup failure returns False; the
                ' socket is IPv4, so an IPv6 first address would fail at Connect and also return
                ' False.
                remote = New IPEndPoint(Dns.Resolve(Server.Address).AddressList(0), RemotePort)
            Catch ex As Exception
                Return False
            End Try
        Else
            remote = New IPEndPoint(IPAddress.Parse(Server.Address), RemotePort)
        End If

        ' TeamSpeak is queried over TCP and every other engine over UDP, where Connect only fixes
        ' the remote end and sends nothing.
        If Server.Game.Engine = clsGame.EnumEngine.TeamSpeak Then
            s = New Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp)
        Else
            s = New Socket(AddressFamily.InterNetwork, SocketType.Dgram, ProtocolType.Udp)
        End If
        connectStart = Environment.TickCount
        Try
            s.Connect(remote)
            If Server.Game.Engine = clsGame.EnumEngine.TeamSpeak Then
                ' For TCP the handshake time is the ping; UDP pings are taken when the first reply
                ' is seen.
                lPing = Environment.TickCount - connectStart
            End If
        Catch ex As Exception
            s.Close()
            Return False
        End Try
        start = Environment.TickCount
        For i = 1 To QueryString.Count
            QueryData = EncodeString(QueryString.Item(i))
            Try
                s.Send(QueryData, QueryData.Length, SocketFlags.None)
            Catch
                s.Close()
                Return False
            End Try
            If Server.Game.Engine = clsGame.EnumEngine.TeamSpeak Then
                ' start was taken before sending, so n TeamSpeak requests spend about n × 180 ms
                ' of Settings.QueryTimeout before reading begins.
                Threading.Thread.Sleep(180)
            Else
                If QueryString.Count > 0 Then
                    Threading.Thread.Sleep(3)
                End If
            End If
            QueryData = Nothing
        Next i

        'Loop if there is still data
        Do
            ' The loop cannot end before pass 51, so even a fast reply is read for at least about
            ' 255 ms of sleeps, giving replies split over several datagrams or reads time to
            ' arrive.
            passes = passes + 1
            If s.Available > 0 Then
                If lPing = 9999 Then
                    ' Only the first read sets the ping, measured from before the first request
                    ' was sent.
                    lPing = Environment.TickCount - start
                End If
                ' Clearing first means a short reply is followed by zeros rather than by bytes
                ' left over from an earlier, longer one.
                Array.Clear(b, 0, b.Length)
                Try
                    s.Receive(b, b.Length, SocketFlags.None)
                Catch
                    s.Close()
                    Return False
                End Try
                PACKET.Add(DecodeString(b).Trim(vbNullChar))
            End If

            ' A timeout ends the loop even when packets are already in hand, and the query then
            ' reports failure.
            If Environment.TickCount - start > Settings.QueryTimeout Then
                Timeout = True
                Exit Do
            End If
            Threading.Thread.Sleep(5)
        Loop Until ((PACKET.Count > 0) And (s.Available = 0) And (passes > QueueSize))
        ' Errors from shutting down are ignored, so a socket that is already closed does not turn
        ' a finished query into an exception.
        Try
            s.Shutdown(SocketShutdown.Both)
            s.Close()
            s = Nothing
        Catch ex As Exception
        End Try

        If Timeout = False Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Does nothing here; overriding classes supply the engine-specific query.
    ''' </summary>
    Public Overridable Sub Query()
    End Sub
    ' The protocols' own isFriend Boolean hides modMain.IsFriend, so they ask through Me.
    Public Function IsFriend(ByVal name As String) As clsFriend
        Return modMain.IsFriend(name)
    End Function
    ''' <summary>
    ''' Copies the measured ping onto the server and appends a history entry; once the log reaches
    ''' QueueSize the oldest entry is dropped, e.g. 49 entries become 50 after Add and 49 again
    ''' after Remove.
    ''' </summary>
    Public Sub WriteLog()
        Dim l As clsLog
        Server.Ping = Me.lPing
        Server.LastRefresh = Now
        l = New clsLog
        l.Ping = Server.Ping
        l.Players = Server.Players
        l.Stamp = Now
        Server.Log.Add(l)
        If Server.Log.Count >= QueueSize Then
            Server.Log.Remove(1)
        End If

    End Sub
#Region " Protected "
    ''' <summary>
    ''' Searches a flat array of alternating keys and values and returns the element after the first
    ''' case-insensitive match. Every index is tested as a key, not only even ones, and the last
    ''' element never is. With trimChar set, the value is cut at its first trimChar, e.g. "My
    ''' Server" &amp; vbLf &amp; "x" gives "My Server". NoStrip only counts when trimChar is empty;
    ''' otherwise the value goes through StripCodes with "^". Nothing or no match gives def.
    ''' </summary>
    Friend Function FindKey(ByRef s() As String, ByVal key As String, Optional ByVal def As String = "", Optional ByVal trimChar As String = vbLf, Optional ByVal NoStrip As Boolean = False) As String
        Dim i As Integer
        Dim j As Integer
        If s Is Nothing Then Return def
        For i = 0 To s.Length - 2
            If LCase(s(i)) = key.ToLower Then
                If trimChar.Length > 0 Then
                    j = InStr(s(i + 1), trimChar)
                    If j > 0 Then
                        Return StripCodes(Left(s(i + 1), j - 1), "^")
                    End If
                    Return StripCodes(s(i + 1), "^")
                Else
                    If NoStrip Then
                        Return s(i + 1)
                    End If
                    Return StripCodes(s(i + 1), "^")
                End If
            End If
        Next i
        Return def
    End Function
    ''' <summary>
    ''' Joins all received packets in arrival order with no separator between them.
    ''' </summary>
    Protected Overridable Function EnumPackets() As String
        Dim a As New StringBuilder
        For i As Integer = 1 To PACKET.Count

            a.Append(PACKET.Item(i))
        Next i
        If a.Length = 0 Then Return String.Empty
        Return a.ToString

    End Function

    ''' <summary>
    ''' Empty hooks for overriding classes.
    ''' </summary>
    Protected Overridable Sub GetPlayers()

    End Sub
    Protected Overridable Sub GetVitals()

    End Sub
    Protected Sub RaiseTimeout()
        ' Mono's Windows Forms is not safe for changes from other threads, so the row and the
        ' handlers of the event run on the thread of the list that holds the row.
        If Not Server.LItem.ListView Is Nothing AndAlso Server.LItem.ListView.InvokeRequired Then
            Server.LItem.ListView.Invoke(New MethodInvoker(AddressOf RaiseTimeout))
            Exit Sub
        End If
        ' The server's own colors are used only when both UseColorMain and UseCustomColors are on;
        ' otherwise the row gets the global offline color with black text.
        SyncLock Server.LItem
            If Server.UseColorMain And Server.UseCustomColors Then
                Server.LItem.BackColor = Color.FromArgb(Server.BackgroundIcon)
                Server.LItem.ForeColor = Color.FromArgb(Server.OfflineIcon)
            Else
                Server.LItem.BackColor = Color.FromArgb(Settings.MainColors.Offline)
                Server.LItem.ForeColor = Color.Black
            End If
            If Not Server.ServerDetails Is Nothing Then
                ' The details window, if open, is refreshed with True here and with False in
                ' RaiseUpdate.
                Server.ServerDetails.UpdateData(True)
            End If
        End SyncLock
        RaiseEvent TimeOutEvent(Me)
    End Sub
    Protected Sub RaiseUpdate()
        ' On the thread of the list, as in RaiseTimeout.
        If Not Server.LItem.ListView Is Nothing AndAlso Server.LItem.ListView.InvokeRequired Then
            Server.LItem.ListView.Invoke(New MethodInvoker(AddressOf RaiseUpdate))
            Exit Sub
        End If
        SyncLock Server.LItem
            Dim compare As String
            Dim fields() As String
            Dim i As Integer
            Dim key As String
            Dim value As String
            With Server.LItem

                If Server.Friends > 0 Then .BackColor = Color.FromArgb(Settings.MainColors.Friends) Else If Server.ManualRefresh Then .BackColor = Color.FromArgb(Settings.MainColors.Background) Else .BackColor = Color.FromArgb(Settings.MainColors.Normal)
                ' Row color precedence is any friend online first, then manual refresh, then
                ' normal; per-server colors need both UseColorMain and UseCustomColors, and the
                ' manual-refresh case leaves ForeColor as it was.
                If Server.Friends > 0 Then
                    If Server.UseColorMain And Server.UseCustomColors Then
                        .ForeColor = Color.FromArgb(Server.FriendIcon)
                        .BackColor = Color.FromArgb(Server.BackgroundIcon)
                    Else
                        .BackColor = Color.FromArgb(Settings.MainColors.Friends)
                        .ForeColor = Color.Black
                    End If
                Else
                    If Server.ManualRefresh Then
                        .BackColor = Color.FromArgb(Settings.MainColors.Background)
                    Else

                        If Server.UseColorMain And Server.UseCustomColors Then
                            .BackColor = Color.FromArgb(Server.BackgroundIcon)
                            .ForeColor = Color.FromArgb(Server.NormalIcon)
                        Else
                            .BackColor = Color.FromArgb(Settings.MainColors.Normal)
                            .ForeColor = Color.Black
                        End If
                    End If
                End If
                ' Columns 2 to 8 are written here, so the row must already have at least nine
                ' subitems.
                .SubItems(2).Text = Server.ServerName
                .SubItems(3).Text = Server.Ping
                ' 12-hour clock with an AM/PM marker, e.g. 03:07:09 PM.
                .SubItems(4).Text = Format(Server.LastRefresh, "hh:mm:ss tt")
                .SubItems(5).Text = Server.Players & "/" & Server.MaxPlayers
                .SubItems(6).Text = Server.Friends
                .SubItems(7).Text = Server.Map
                ' ShortMemo is a ;-separated template: %key% gives "key:value", @key@ gives only
                ' the value, and anything else is copied literally; keys are looked up in
                ' Server.SettingList with "N/A" when missing. E.g. "%gametype%;@version@" with
                ' gametype=ctf and version=1.2 gives "gametype:ctf;1.2".
                fields = Split(Server.ShortMemo, ";")
                .SubItems(8).Text = ""
                For i = 0 To fields.Length - 1
                    compare = fields(i)

                    If compare.EndsWith("%") And compare.StartsWith("%") Then
                        ' Every % in the field is removed, not only the outer pair.
                        key = compare.Replace("%", "")
                        value = value & _
                                    key & ":" & FindKey(Server.SettingList, key, "N/A")
                        ' The separator follows only a looked-up field that is not last, so
                        ' literal text joins the next field with no ; between them.
                        If i < (fields.Length - 1) Then
                            value = value & ";"
                        End If
                    ElseIf compare.EndsWith("@") And compare.StartsWith("@") Then
                        key = compare.Replace("@", "")
                        value = value & _
                                FindKey(Server.SettingList, key, "N/A")
                        If i < (fields.Length - 1) Then
                            value = value & ";"
                        End If
                    Else
                        value = value & compare
                    End If
                Next i
                .SubItems(8).Text = value

                If Not IsNothing(Server.ServerDetails) Then

                    Server.ServerDetails.UpdateData(False)
                End If
            End With

            ' A server waiting in JoinQueue is launched once a refresh shows a free slot; this
            ' lock is taken inside the row lock.
            SyncLock JoinQueue
                If JoinQueue.ContainsKey(Server.ServerID) Then
                    If Server.Players < Server.MaxPlayers Then StartGame(Server)
                End If
            End SyncLock
        End SyncLock
        RaiseEvent ServerUpdate(Me)
    End Sub


#End Region
End Class
