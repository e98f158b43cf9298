''' <summary>
''' Each protocol class queried through ServerProtocol.Query() against the stand-in server.
''' </summary>
Public Class ProtocolTests
    Public Sub New()
        Init()
    End Sub

    <Theory>
    <InlineData("Serious Sam", "gamespy", "dm6", True)>
    <InlineData("Unreal Tournament", "gamespy2", "dm6", True)>
    <InlineData("Unreal", "gamespy3", "dm6", True)>
    <InlineData("Battlefield 2", "gamespy4", "dm6", True)>
    <InlineData("QuakeWorld", "quakeworld", "dm6", True)>
    <InlineData("Quake 2", "quake2", "dm6", True)>
    <InlineData("Quake 3", "quake3", "dm6", True)>
    <InlineData("Quake 4", "quake4", "dm6", True)>
    <InlineData("Doom 3", "doom3", "dm6", True)>
    <InlineData("Halo", "halo", "dm6", False)>
    <InlineData("Painkiller", "halo2", "dm6", False)>
    <InlineData("Half Life", "halflife", "dm6", True)>
    <InlineData("Test Source Game", "source", "dm6", True)>
    <InlineData("Counter-Strike: Source", "steam", "dm6", True)>
    <InlineData("Medal of Honor", "moh", "dm6", True)>
    <InlineData("Raven Shield", "ravenshield", "dm6", True)>
    <InlineData("Far Cry", "farcry", "dm6", True)>
    <InlineData("TeamSpeak", "teamspeak", "", True)>
    <InlineData("Ventrilo", "vent", "", True)>
    Public Sub ProtocolReadsTheStandInServer(ByVal GameName As String, ByVal Protocol As String, ByVal Map As String, ByVal PlayerPings As Boolean)
        Dim Port As Integer = FreePort()
        Dim Names As New List(Of String)
        Settings.Friends = New Collection
        AddFriend("alice")
        Settings.Ventrilo = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "VentStatus.exe")

        Dim st As ServerState = State("Bob Lee", "Alice")
        st.Latency = 20
        Using gs As New GameServer(Protocol, Port, st)
            Dim s As clsServer = NewServer(GameName, Port)
            ' Players with a ping of 0 count as bots. Each player here has a ping, from its record
            ' or, where the record holds none, from the reply.
            s.NoBots = True
            s.ServerProtocol.Query()

            Assert.Equal("Test Server", s.ServerName)
            Assert.Equal(Map, s.Map & "")
            Assert.Equal(2, s.Players)
            Assert.Equal(16, s.MaxPlayers)
            Assert.Equal(New String() {"Test Server", "2/16", Map}, New String() {s.LItem.SubItems(2).Text, s.LItem.SubItems(5).Text, s.LItem.SubItems(7).Text})
            For Each p As clsPlayer In s.PlayerList
                Names.Add(p.Name)
                Assert.True(p.Ping > 0 Or Not PlayerPings)
            Next
            Assert.Equal(New String() {"Bob Lee", "Alice"}, Names.ToArray)
            Assert.Equal(1, s.Friends)
            Assert.Equal("1", s.LItem.SubItems(6).Text)
        End Using
    End Sub

    ''' <summary>
    ''' Mono sends no empty datagram, and NWNProtocol's query is empty, so under Mono it never
    ''' leaves this host: the stand-in's answer is handed to the protocol as SendQuery would.
    ''' </summary>
    <Fact>
    Public Sub NeverwinterReplyIsRead()
        Dim s As clsServer = NewServer("Neverwinter Nights", FreePort())
        Dim gp As GameProtocol = s.ServerProtocol
        Dim Reply As String = New GameServer("nwn", FreePort(), State("Bob", "Alice")).Answer("")(0)

        gp.PACKET.Add(Reply)
        GetType(GameProtocol).GetField("sOutString", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).SetValue(gp, Reply)
        For Each Name As String In New String() {"GetVitals", "RaiseUpdate"}
            gp.GetType.GetMethod(Name, Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(gp, Nothing)
        Next

        Assert.Equal(New String() {"Test Server", "2/16", "N/A"}, New String() {s.LItem.SubItems(2).Text, s.LItem.SubItems(5).Text, s.LItem.SubItems(7).Text})
    End Sub

    ''' <summary>
    ''' Replies that the stand-in does not give, packets split by "|": a GameSpy 2 reply in two
    ''' packets, one without its queryid and final marker, and a Quake 4 reply without the marker
    ''' before its rules, which then has no rules to read.
    ''' </summary>
    <Theory>
    <InlineData("Unreal Tournament", "\hostname\Test Server\mapname\dm6\queryid\7.1|\numplayers\2\maxplayers\16\player_0\Bob\player_1\Alice\queryid\7.2\final\", 0, "Test Server", "2/16")>
    <InlineData("Unreal Tournament", "\hostname\Test Server\mapname\dm6", 1, "", "")>
    <InlineData("Quake 4", "ÿÿinfoResponse" & vbNullChar & "si_name" & vbNullChar & "Test Server", 0, "", "0/0")>
    Public Sub ReplyIsReadWholeOrTimesOut(ByVal GameName As String, ByVal Packets As String, ByVal TimedOut As Integer, ByVal Name As String, ByVal Players As String)
        Dim Port As Integer = FreePort()
        Using r As New Replier(Port, Split(Packets, "|"))
            Dim s As clsServer = NewServer(GameName, Port)
            s.ServerProtocol.Query()

            Assert.Equal(TimedOut, s.TimedOut)
            Assert.Equal(New String() {Name, Players}, New String() {s.ServerName & "", s.LItem.SubItems(5).Text})
        End Using
    End Sub

    ''' <summary>
    ''' The Ventrilo status program's output for so many clients fills the pipe that it writes to.
    ''' </summary>
    <Fact>
    Public Sub VentriloServerWithManyClientsIsRead()
        Dim Port As Integer = FreePort()
        Dim st As ServerState = State()
        For i As Integer = 1 To 1200
            st.Players.Add(New StubPlayer("Player" & i, 1, 50))
        Next
        Settings.Ventrilo = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "VentStatus.exe")

        Using gs As New GameServer("vent", Port, st)
            Dim s As clsServer = NewServer("Ventrilo", Port)
            Dim th As New Thread(AddressOf s.ServerProtocol.Query)
            th.IsBackground = True
            th.Start()
            Assert.True(th.Join(30000))
            Assert.Equal(1200, s.PlayerList.Count)
        End Using
    End Sub

    <Fact>
    Public Sub ServerThatDoesNotAnswerIsShownOffline()
        Dim s As clsServer = NewServer("Quake 3", FreePort())
        s.ServerProtocol.Query()

        Assert.Equal(Color.FromArgb(Settings.MainColors.Offline), s.LItem.BackColor)
        Assert.Equal(1, s.TimedOut)
    End Sub
End Class
