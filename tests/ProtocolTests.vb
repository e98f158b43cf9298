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
    <InlineData("Halo", "halo", "dm6", True)>
    <InlineData("Painkiller", "halo2", "dm6", True)>
    <InlineData("Half Life", "halflife", "dm6", True)>
    <InlineData("Test Source Game", "source", "dm6", True)>
    <InlineData("Counter-Strike: Source", "steam", "dm6", True)>
    <InlineData("Medal of Honor", "moh", "dm6", True)>
    <InlineData("Raven Shield", "ravenshield", "dm6", True)>
    <InlineData("Far Cry", "farcry", "dm6", True)>
    <InlineData("TeamSpeak", "teamspeak", "", True)>
    <InlineData("Ventrilo", "vent", "", True)>
    Public Sub ProtocolReadsTheStandInServer(ByVal GameName As String, ByVal Protocol As String, ByVal Map As String, ByVal ListsPlayers As Boolean)
        Dim Port As Integer = FreePort()
        Dim Names As New List(Of String)
        Settings.Friends = New Collection
        AddFriend("alice")
        Settings.Ventrilo = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "VentStatus.exe")

        Using gs As New GameServer(Protocol, Port, State("Bob", "Alice"))
            Dim s As clsServer = NewServer(GameName, Port)
            s.ServerProtocol.Query()

            Assert.Equal("Test Server", s.ServerName)
            Assert.Equal(Map, s.Map & "")
            Assert.Equal(2, s.Players)
            Assert.Equal(16, s.MaxPlayers)
            Assert.Equal(New String() {"Test Server", "2/16", Map}, New String() {s.LItem.SubItems(2).Text, s.LItem.SubItems(5).Text, s.LItem.SubItems(7).Text})
            If ListsPlayers Then
                For Each p As clsPlayer In s.PlayerList
                    Names.Add(p.Name)
                Next
                Assert.Equal(New String() {"Bob", "Alice"}, Names.ToArray)
                Assert.Equal(1, s.Friends)
                Assert.Equal("1", s.LItem.SubItems(6).Text)
            End If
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

    <Fact>
    Public Sub ServerThatDoesNotAnswerIsShownOffline()
        Dim s As clsServer = NewServer("Quake 3", FreePort())
        s.ServerProtocol.Query()

        Assert.Equal(Color.FromArgb(Settings.MainColors.Offline), s.LItem.BackColor)
        Assert.Equal(1, s.TimedOut)
    End Sub
End Class
