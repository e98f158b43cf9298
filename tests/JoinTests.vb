''' <summary>
''' Joining a game: JoinGame's answers for a full server, the join queue, and the command line of
''' each branch of StartGame, tried through the GameProgram stand-in.
''' </summary>
Public Class JoinTests
    Private ReadOnly Log As String = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "joins.log")

    Public Sub New()
        Init()
        ' Both are cleared for each test, so a start or queued join left by an earlier test can
        ' neither satisfy this test's checks nor spoil its check that nothing started.
        IO.File.Delete(Log)
        JoinQueue.Clear()
    End Sub

    ''' <summary>
    ''' A server of the game, full unless told otherwise, whose game path is the stand-in game
    ''' program, written with backslashes as on Windows.
    ''' </summary>
    Private Function Full(ByVal GameName As String, ByVal Port As Integer) As clsServer
        Dim s As clsServer = NewServer(GameName, Port)
        s.Game.GamePath = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "GameProgram.exe").Replace("/", "\")
        s.Game.GameParams = "-x"
        s.CustomGameStartup = "-custom"
        ' At 16 of 16 players the server is full, which is the case in which the tests answer
        ' frmAutoJoin's join, queue or cancel choice.
        s.Players = 16
        s.MaxPlayers = 16
        Return s
    End Function

    ''' <summary>
    ''' The working directory and arguments of the last start, once the program has written them.
    ''' </summary>
    Private Function Started() As String()
        ' It waits for the closing line feed so that a half-written line is not read. On a timeout
        ' it returns Nothing, and the caller's indexing then fails the test.
        If Not WaitFor(Function() IO.File.Exists(Log) AndAlso IO.File.ReadAllText(Log).EndsWith(vbLf)) Then Return Nothing
        Started = Split(IO.File.ReadAllLines(Log)(0), vbTab)
        ' The file is deleted so that a later wait sees only a new start.
        IO.File.Delete(Log)
    End Function

    <Fact>
    Public Sub FullServerJoinedAnywayStartsTheGame()
        Dim s As clsServer = Full("Quake 3", 27960)
        Answer(Of frmAutoJoin)(Function(f) f.cmdJoin)
        JoinGame(s)

        ' The arguments come as GameParams, then CustomGameStartup, then the engine's connect
        ' part, and the working directory is the folder of GamePath.
        Assert.Equal(New String() {AppDomain.CurrentDomain.BaseDirectory, "-x -custom +connect 127.0.0.1:27960"}, Started())
        Assert.Equal(0, JoinQueue.Count)
    End Sub

    <Fact>
    Public Sub QueuedServerStartsOnceAnAnswerShowsAFreeSlot()
        Dim Port As Integer = FreePort()
        Using gs As New GameServer("quake3", Port, State("Bob", "Alice"))
            Dim s As clsServer = Full("Quake 3", Port)
            Answer(Of frmAutoJoin)(Function(f) f.cmdQueue)
            JoinGame(s)
            Assert.True(JoinQueue.ContainsKey(s.ServerID))
            Assert.False(IO.File.Exists(Log))

            s.ServerProtocol.Query()
            Assert.Equal("-x -custom +connect 127.0.0.1:" & Port, Started()(1))
            Assert.Equal(0, JoinQueue.Count)
        End Using
    End Sub

    <Fact>
    Public Sub FullServerCancelledNeitherStartsNorQueues()
        Dim s As clsServer = Full("Quake 3", 27960)
        Answer(Of frmAutoJoin)(Function(f) f.cmdCancel)
        JoinGame(s)

        ' An absence cannot be waited for, so any wrongly started program gets a second to write
        ' its log.
        Thread.Sleep(1000)
        Assert.False(IO.File.Exists(Log))
        Assert.Equal(0, JoinQueue.Count)
    End Sub

    <Theory>
    <InlineData("Battlefield 1942", False, "-x -custom +restart 1 +joinServer 127.0.0.1:14567")>
    <InlineData("Battlefield 2", False, "-x -custom +joinServer 127.0.0.1 +port 14567")>
    <InlineData("Vietcong 2", False, "-x -custom +join 127.0.0.1 14567")>
    <InlineData("Unreal Tournament", False, "-x -custom 127.0.0.1:14567")>
    <InlineData("Counter-Strike: Source", False, "-x -custom -applaunch 240 +connect 127.0.0.1:14567")>
    <InlineData("Counter Strike 1.6 Steam", False, "-x -custom +connect 127.0.0.1:14567")>
    <InlineData("TeamSpeak", False, "-x -custom 127.0.0.1:14567/nickname=Nick?loginname=me?password=pw?channel=Lobby?")>
    <InlineData("Ventrilo", False, "-x -custom")>
    <InlineData("Quake 3", False, "-x -custom +connect 127.0.0.1:14567")>
    <InlineData("Quake 3", True, "-x +connect 127.0.0.1:14567")>
    Public Sub StartGameBuildsTheCommandLineOfTheEngine(ByVal GameName As String, ByVal Override As Boolean, ByVal Arguments As String)
        Dim s As clsServer = Full(GameName, 14567)
        Dim ts As clsServer.TeamSpeakInfoStruct
        ts.NickName = "Nick"
        ts.Login = "me"
        ts.Password = "pw"
        ts.Channel = "Lobby"
        s.TeamSpeakInfo = ts
        ' With OverrideParameters set, CustomGameStartup is left out, as the last row's expected
        ' line shows. TeamSpeak's row is the only one whose expected line uses the login fields.
        s.OverrideParameters = Override
        StartGame(s)

        Assert.Equal(Arguments, Started()(1))
    End Sub
End Class
