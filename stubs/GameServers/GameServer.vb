' STAND-IN, not a game server. MireRen queries real game servers; for trying and testing it
' without them, this answers each protocol's status queries on 127.0.0.1 from a ServerState it is
' given, built in the reply format that MireRen's parser for that protocol reads. "vent" answers
' the VentStatus stand-in, "teamspeak" and "rcon" listen on TCP; "rcon" is a plain Source RCON
' listener that checks its password and answers "status" from the state.

Public Class StubPlayer
    Public Name As String
    Public Score As Integer
    Public Ping As Integer

    Public Sub New(ByVal Name As String, ByVal Score As Integer, ByVal Ping As Integer)
        Me.Name = Name
        Me.Score = Score
        Me.Ping = Ping
    End Sub
End Class

Public Class ServerState
    Public Name As String = "Stand-in Server"
    Public Map As String = "map1"
    Public MaxPlayers As Integer = 16
    Public Players As New List(Of StubPlayer)
    Public Password As String = ""
    ' While set, no query gets an answer.
    Public Silent As Boolean
    ' Milliseconds that each UDP answer waits, as over a network.
    Public Latency As Integer
End Class

Public Class GameServer
    Implements IDisposable

    Public ReadOnly Protocol As String
    Public ReadOnly State As ServerState
    Private Udp As UdpClient
    Private Tcp As TcpListener
    Private Const Challenge As String = "K7q2"
    Private Shared ReadOnly Latin1 As Encoding = Encoding.GetEncoding(28591)
    Private Shared ReadOnly FF As String = New String(Chr(255), 4)
    Private Shared ReadOnly N As String = Chr(0)

    Public Sub New(ByVal Protocol As String, ByVal Port As Integer, ByVal State As ServerState)
        Dim t As Thread
        Me.Protocol = Protocol.ToLower
        Me.State = State
        If Me.Protocol = "teamspeak" Or Me.Protocol = "rcon" Then
            Tcp = New TcpListener(IPAddress.Loopback, Port)
            Tcp.Start()
            t = New Thread(AddressOf AcceptLoop)
        Else
            Udp = New UdpClient(New IPEndPoint(IPAddress.Loopback, Port))
            t = New Thread(AddressOf UdpLoop)
        End If
        t.IsBackground = True
        t.Start()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        If Not Udp Is Nothing Then Udp.Close()
        If Not Tcp Is Nothing Then Tcp.Stop()
    End Sub

    Private Sub UdpLoop()
        Dim From As New IPEndPoint(IPAddress.Any, 0)
        Dim Data() As Byte
        Do
            Try
                Data = Udp.Receive(From)
                If Not State.Silent Then
                    Thread.Sleep(State.Latency)
                    For Each Reply As String In Answer(Latin1.GetString(Data))
                        Udp.Send(Latin1.GetBytes(Reply), Reply.Length, From)
                    Next
                End If
            Catch ex As ObjectDisposedException
                Exit Sub
            Catch ex As SocketException
                If Udp.Client Is Nothing Then Exit Sub
            Catch ex As NullReferenceException When Udp.Client Is Nothing
                ' Mono's Receive throws this when Dispose closes the client during the call.
                Exit Sub
            End Try
        Loop
    End Sub

    ''' <summary>
    ''' The reply packets to one query datagram.
    ''' </summary>
    Public Function Answer(ByVal Query As String) As List(Of String)
        Dim r As New List(Of String)
        Dim p As StubPlayer
        Dim s As String = ""

        Select Case Protocol
            Case "gamespy", "gamespy3"
                r.Add(GameSpyKeys() & "\final\\queryid\1.1")
            Case "gamespy2"
                r.Add(GameSpyKeys() & "\queryid\1.1\final\")
            Case "gamespy4"
                s = N & "GS4Q" & "splitnum" & N & Chr(128) & N & "hostname" & N & State.Name & N & "mapname" & N & State.Map & _
                    N & "numplayers" & N & State.Players.Count & N & "maxplayers" & N & State.MaxPlayers & N & N
                r.Add(s & Chr(1) & "player_" & N & N & Joined(0, N) & N & N & "score_" & N & N & Joined(1, N) & N & N & _
                    "ping_" & N & N & Joined(2, N) & N & N & "team_" & N & N & Joined(1, N) & N & N)
            Case "quake2"
                r.Add(FF & "print" & vbLf & "\hostname\" & State.Name & "\mapname\" & State.Map & "\maxclients\" & State.MaxPlayers & vbLf & QuakeLines(False))
            Case "quake3"
                r.Add(FF & "statusResponse" & vbLf & "\sv_hostname\" & State.Name & "\mapname\" & State.Map & "\sv_maxclients\" & State.MaxPlayers & vbLf & QuakeLines(False))
            Case "quakeworld"
                r.Add(FF & "n" & vbLf & "\hostname\" & State.Name & "\mapname\" & State.Map & "\maxclients\" & State.MaxPlayers & vbLf & QuakeLines(True))
            Case "moh"
                For Each p In State.Players
                    s = s & p.Ping & " """ & p.Name & """" & vbLf
                Next
                r.Add(FF & Chr(1) & "statusResponse" & vbLf & "\sv_hostname\" & State.Name & "\mapname\" & State.Map & "\sv_maxclients\" & State.MaxPlayers & vbLf & s)
            Case "halflife"
                If Query.Contains("infostring") Then
                    r.Add(FF & "infostringresponse" & N & "\hostname\" & State.Name & "\map\" & State.Map & "\max\" & State.MaxPlayers & "\players\" & State.Players.Count & N)
                ElseIf Query.Contains("players") Then
                    r.Add(FF & "D" & Chr(State.Players.Count) & PlayerRecords(1))
                End If
            Case "source"
                ' The info reply as SourceProtocol reads it: no protocol byte, and bots before the
                ' maximum. The first player record comes without its index byte.
                Select Case Mid(Query, 5, 1)
                    Case "T"
                        r.Add(FF & "I" & State.Name & N & State.Map & N & "cstrike" & N & "Counter-Strike" & N & Chr(240) & N & _
                            Chr(State.Players.Count) & N & Chr(State.MaxPlayers))
                    Case "U"
                        r.Add(FF & "D" & Chr(State.Players.Count) & Mid(PlayerRecords(1), 2))
                    Case "V"
                        r.Add(FF & "E" & Chr(2) & N & "mp_timelimit" & N & "20" & N & "sv_gravity" & N & "800")
                End Select
            Case "steam"
                Select Case Mid(Query, 5, 1)
                    Case "W"
                        r.Add(FF & "A" & Challenge)
                    Case "T"
                        r.Add(FF & "I" & Chr(7) & State.Name & N & State.Map & N & "cstrike" & N & "Counter-Strike: Source" & N & _
                            Chr(240) & N & Chr(State.Players.Count) & Chr(State.MaxPlayers) & N & "dl" & N & Chr(1))
                    Case "U"
                        ' Players only for the challenge handed out.
                        If Mid(Query, 6, 4) = Challenge Then r.Add(FF & "D" & Chr(State.Players.Count) & PlayerRecords(0))
                End Select
            Case "doom3", "quake4"
                r.Add(Id4Info(Protocol = "quake4"))
            Case "halo", "halo2"
                s = N & "wj" & Chr(157) & Chr(157) & "hostname" & N & State.Name & N & "mapname" & N & State.Map & N & _
                    "numplayers" & N & State.Players.Count & N & "maxplayers" & N & State.MaxPlayers & N & N & _
                    Chr(State.Players.Count) & "player_" & N & "score_" & N & "ping_" & N & "team_" & N
                If Protocol = "halo2" Then s = s & "deaths_" & N
                s = s & N
                For Each p In State.Players
                    s = s & p.Name & N & p.Score & N & p.Ping & N & "0" & N
                    If Protocol = "halo2" Then s = s & "0" & N
                Next
                r.Add(s)
            Case "farcry"
                If Query.Contains("rules") Then
                    r.Add(Chr(127) & "ÿÿÿR" & N & "gr_maxteamlimit" & N & (State.MaxPlayers \ 2) & N & "gr_TimeLimit" & N & "20")
                ElseIf Query.Contains("status") Then
                    r.Add(Chr(127) & "ÿÿÿS" & N & "farcry" & N & "49001" & N & "1.3" & N & State.Name & N & "FFA" & N & "1" & N & State.Map & N & "x")
                ElseIf Query.Contains("players") Then
                    ' Each name is followed by a field, a null at b, the score at b+2, the ping
                    ' at b+6 and the next name at b+14.
                    For Each p In State.Players
                        s = s & p.Name & N & "t" & N & Chr(1) & Chr(p.Score) & "ppp" & Chr(p.Ping) & "ppppppp"
                    Next
                    r.Add(Chr(127) & "ÿÿÿPlay" & s)
                End If
            Case "ravenshield"
                r.Add("rvnshld¶P1 7777¶E1 " & State.Map & "¶I1 " & State.Name & "¶F1 Survival¶A1 " & State.MaxPlayers & _
                    "¶G1 0¶H1 1¶L1 " & Joined(0, "/", True) & "¶M1 " & "¶N1 " & Joined(2, "/", True) & "¶O1 " & Joined(1, "/", True) & _
                    "¶Q1 0¶R1 0¶B1 " & State.Players.Count)
            Case "nwn"
                r.Add("NWN" & N & "5121" & N & "1.69" & N & State.Name & N & State.Players.Count & N & State.MaxPlayers)
            Case "vent"
                s = "NAME: " & State.Name & vbCrLf & "MAXCLIENTS: " & State.MaxPlayers & vbCrLf & "CLIENTCOUNT: " & State.Players.Count & vbCrLf
                For Each p In State.Players
                    ' A datagram holds less than 64 KB, so a long list of clients goes in several.
                    If s.Length > 60000 Then r.Add(s) : s = ""
                    s = s & "CLIENT: ADMIN=0,CID=0,PHAN=0,PING=" & p.Ping & ",SEC=" & p.Score & ",NAME=" & p.Name & ",COMM=" & vbCrLf
                Next
                r.Add(s)
        End Select
        Return r
    End Function

    Private Function GameSpyKeys() As String
        Dim s As String = "\hostname\" & State.Name & "\mapname\" & State.Map & "\numplayers\" & State.Players.Count & "\maxplayers\" & State.MaxPlayers
        Dim i As Integer
        For i = 0 To State.Players.Count - 1
            With State.Players(i)
                s = s & "\player_" & i & "\" & .Name & "\score_" & i & "\" & .Score & "\ping_" & i & "\" & .Ping
            End With
        Next
        Return s
    End Function

    ''' <summary>
    ''' Names (0), scores (1) or pings (2) of the players, joined by Separator, or each led by it.
    ''' </summary>
    Private Function Joined(ByVal Field As Integer, ByVal Separator As String, Optional ByVal Lead As Boolean = False) As String
        Dim Items As New List(Of String)
        For Each p As StubPlayer In State.Players
            Items.Add(Choose(Field + 1, p.Name, CStr(p.Score), CStr(p.Ping)))
        Next
        If Lead Then Return Separator & String.Join(Separator, Items.ToArray)
        Return String.Join(Separator, Items.ToArray)
    End Function

    ''' <summary>
    ''' Quake player lines: "score ping "name"", or for QuakeWorld "id frags time ping "name" top
    ''' bottom".
    ''' </summary>
    Private Function QuakeLines(ByVal QuakeWorld As Boolean) As String
        Dim s As String = ""
        Dim i As Integer
        For i = 0 To State.Players.Count - 1
            With State.Players(i)
                If QuakeWorld Then
                    s = s & (i + 1) & " " & .Score & " 5 " & .Ping & " """ & .Name & """ 0 0" & vbLf
                Else
                    s = s & .Score & " " & .Ping & " """ & .Name & """" & vbLf
                End If
            End With
        Next
        Return s
    End Function

    ''' <summary>
    ''' Half-Life player records: index byte, name, score as an int and time as a float, little
    ''' endian. The time is never zero, so the packet does not end in nulls.
    ''' </summary>
    Private Function PlayerRecords(ByVal FirstIndex As Integer) As String
        Dim s As String = ""
        Dim i As Integer
        For i = 0 To State.Players.Count - 1
            With State.Players(i)
                s = s & Chr(FirstIndex + i) & .Name & N & Bytes(BitConverter.GetBytes(.Score)) & Bytes(BitConverter.GetBytes(CSng(60 + i)))
            End With
        Next
        Return s
    End Function

    Private Shared Function Bytes(ByVal b() As Byte) As String
        Return Latin1.GetString(b)
    End Function

    ''' <summary>
    ''' The Doom 3 and Quake 4 infoResponse: challenge, protocol version (major 1 for Doom 3, 2 for
    ''' Quake 4), the settings ended by an empty pair, then per player its id, ping, rate and name
    ''' (Quake 4 adds a clan), ended by id 32 and the OS mask.
    ''' </summary>
    Private Function Id4Info(ByVal Quake4 As Boolean) As String
        Dim s As String = Chr(255) & Chr(255) & "infoResponse" & N
        Dim i As Integer
        If Quake4 Then s = s & "c4c4" & Chr(41) & N & Chr(2) & N Else s = s & N & N & N & N & Chr(41) & N & Chr(1) & N
        s = s & "si_name" & N & State.Name & N & "si_map" & N & State.Map & N & "si_maxPlayers" & N & State.MaxPlayers & N & N & N
        For i = 0 To State.Players.Count - 1
            With State.Players(i)
                ' Quake 4 records start with the ping, as Quake4Protocol reads them.
                If Quake4 Then s = s & Chr(.Ping Mod 256) & Chr(.Ping \ 256) & Chr(i) Else s = s & Chr(i) & Chr(.Ping Mod 256) & Chr(.Ping \ 256)
                s = s & N & N & N & N & .Name & N
                If Quake4 Then s = s & "clan" & N
            End With
        Next
        Return s & Chr(32) & Chr(1) & N & N & N
    End Function

    Private Sub AcceptLoop()
        Dim Client As TcpClient
        Do
            Try
                Client = Tcp.AcceptTcpClient()
            Catch ex As Exception
                Exit Sub
            End Try
            Dim t As New Thread(AddressOf Serve)
            t.IsBackground = True
            t.Start(Client)
        Loop
    End Sub

    Private Sub Serve(ByVal o As Object)
        Dim Client As TcpClient = CType(o, TcpClient)
        Try
            If Protocol = "rcon" Then ServeRcon(Client.GetStream) Else ServeTeamSpeak(Client.GetStream)
        Catch ex As Exception
        End Try
        Client.Close()
    End Sub

    ''' <summary>
    ''' The TeamSpeak 2 query port: "sel", "pl" (tab-separated, ping in field 7, nick in 14), "si"
    ''' and "quit", each answer ended by OK.
    ''' </summary>
    Private Sub ServeTeamSpeak(ByVal Stream As NetworkStream)
        Dim Reader As New IO.StreamReader(Stream, Latin1)
        Dim Line As String
        Dim s As String
        Dim i As Integer
        Send(Stream, "[TS]" & vbCrLf)
        Do
            Line = Reader.ReadLine()
            If Line Is Nothing OrElse Line = "quit" Then Exit Do
            If State.Silent Then Continue Do
            Select Case Split(Line, " ")(0)
                Case "sel"
                    s = "OK" & vbCrLf
                Case "pl"
                    s = Join(New String() {"p_id", "c_id", "ps", "bs", "pr", "br", "pl", "ping", "logintime", "idletime", "cprivs", "pprivs", "pflags", "ip", "nick", "loginname"}, vbTab) & vbCrLf
                    For i = 0 To State.Players.Count - 1
                        With State.Players(i)
                            s = s & (i + 1) & vbTab & "1" & vbTab & "0" & vbTab & "0" & vbTab & "0" & vbTab & "0" & vbTab & "0" & vbTab & .Ping & vbTab & _
                                "60" & vbTab & "0" & vbTab & "0" & vbTab & "0" & vbTab & "0" & vbTab & """127.0.0.1""" & vbTab & """" & .Name & """" & vbTab & """""" & vbCrLf
                        End With
                    Next
                    s = s & "OK" & vbCrLf
                Case "si"
                    s = "server_id=1" & vbCrLf & "server_name=" & State.Name & vbCrLf & "server_platform=Linux" & vbCrLf & _
                        "server_maxusers=" & State.MaxPlayers & vbCrLf & "server_currentusers=" & State.Players.Count & vbCrLf & _
                        "server_uptime=60" & vbCrLf & "OK" & vbCrLf
                Case Else
                    s = "ERROR, unknown command" & vbCrLf
            End Select
            Send(Stream, s)
        Loop
    End Sub

    ''' <summary>
    ''' Source RCON packets: length, request id, type, body and an empty string. Type 3 logs in with
    ''' the password (the answer's id is -1 when it is wrong), type 2 runs a command once logged in.
    ''' </summary>
    Private Sub ServeRcon(ByVal Stream As NetworkStream)
        Dim LoggedIn As Boolean
        Dim Body() As Byte
        Dim Id, Kind As Integer
        Dim Text As String
        Do
            Body = ReadBytes(Stream, BitConverter.ToInt32(ReadBytes(Stream, 4), 0))
            Id = BitConverter.ToInt32(Body, 0)
            Kind = BitConverter.ToInt32(Body, 4)
            Text = Split(Latin1.GetString(Body, 8, Body.Length - 8), N)(0)
            If Kind = 3 Then
                LoggedIn = (Text = State.Password)
                ' As a real server does: an empty response, then the login's answer, in one write.
                Send(Stream, RconPacket(Id, 0, "") & RconPacket(IIf(LoggedIn, Id, -1), 2, ""))
            ElseIf Kind = 2 And LoggedIn Then
                Send(Stream, RconPacket(Id, 0, RconCommand(Text)))
            Else
                Exit Do
            End If
        Loop
    End Sub

    Private Function RconCommand(ByVal Command As String) As String
        Dim s As String
        If Command <> "status" Then Return "Unknown command """ & Command & """" & vbLf
        s = "hostname: " & State.Name & vbLf & "map     : " & State.Map & vbLf & _
            "players : " & State.Players.Count & " (" & State.MaxPlayers & " max)" & vbLf
        For Each p As StubPlayer In State.Players
            s = s & "# """ & p.Name & """ " & p.Score & " " & p.Ping & vbLf
        Next
        Return s
    End Function

    Private Function RconPacket(ByVal Id As Integer, ByVal Kind As Integer, ByVal Text As String) As String
        Dim Body As String = Bytes(BitConverter.GetBytes(Id)) & Bytes(BitConverter.GetBytes(Kind)) & Text & N & N
        Return Bytes(BitConverter.GetBytes(Body.Length)) & Body
    End Function

    Private Shared Function ReadBytes(ByVal Stream As NetworkStream, ByVal Count As Integer) As Byte()
        Dim b(Count - 1) As Byte
        Dim Done, n As Integer
        Do While Done < Count
            n = Stream.Read(b, Done, Count - Done)
            If n = 0 Then Throw New IO.EndOfStreamException
            Done = Done + n
        Loop
        Return b
    End Function

    Private Shared Sub Send(ByVal Stream As NetworkStream, ByVal s As String)
        Dim b() As Byte = Latin1.GetBytes(s)
        Stream.Write(b, 0, b.Length)
    End Sub
End Class
