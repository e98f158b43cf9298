Imports System.Xml

''' <summary>
''' The rules in modMain that the jobs rest on, and the saved files read back as the program reads
''' them at its start.
''' </summary>
Public Class RulesTests
    Public Sub New()
        Init()
    End Sub

    <Fact>
    Public Sub StripCodesDropsEachCodeWithItsCharacterAndStripLowDropsControls()
        ' Each ^ is dropped together with the character after it, here "^1" and "^7", and a
        ' trailing ^ with nothing after it is dropped too. The second argument sets another code
        ' character.
        Assert.Equal("Player", StripCodes("^1Play^7er"))
        Assert.Equal("Bob", StripCodes("Bob^"))
        Assert.Equal("Far", StripCodes("$3Far", "$"))
        ' Tab, CR and LF are removed and spaces stay, so "a", tab, "b c", CR LF gives "ab c".
        Assert.Equal("ab c", StripLow("a" & vbTab & "b c" & vbCrLf))
    End Sub

    <Fact>
    Public Sub StringProcessorReadsTheLastByteAndAFieldWithoutTerminator()
        ' For "a", NUL, "bc", ReadString stops at the NUL and ReadByte takes "b". The last
        ' ReadString finds no NUL, so it returns "c" and reaches EOF.
        Dim p As New clsStringProcessor("a" & vbNullChar & "bc")
        Assert.Equal("a", p.ReadString)
        Assert.Equal(CByte(Asc("b")), p.ReadByte)
        Assert.False(p.EOF)
        Assert.Equal("c", p.ReadString)
        Assert.True(p.EOF)
    End Sub

    <Fact>
    Public Sub GetPathKeepsTheLastBackslashAndStripSlashRemovesOne()
        ' GetPath keeps everything up to and including the last backslash, and gives Nothing when
        ' there is none. StripSlash drops one trailing backslash only, so a doubled one keeps one.
        Assert.Equal("C:\Games\", GetPath("C:\Games\a.exe"))
        Assert.Null(GetPath("a.exe"))
        Assert.Equal("C:\Games\", StripSlash("C:\Games\\"))
        Assert.Equal("C:\Games", StripSlash("C:\Games"))
    End Sub

    <Fact>
    Public Sub IsFriendMatchesByCaseAndPartAndTheFirstMatchWins()
        Settings.Friends = New Collection
        ' AddFriend's second and third arguments are partial match and case sensitivity, as the
        ' saved friend's checks show.
        Dim Exact As clsFriend = AddFriend("Bob", False, True)
        Dim Part As clsFriend = AddFriend("clan", True, False)
        Dim Later As clsFriend = AddFriend("bob")

        ' "^1Bob" matches the whole name "Bob" despite its colour code. "BOB" fails the
        ' case-sensitive "Bob" and falls to the later "bob", "[CLAN]Joe" holds "clan" in any case,
        ' and "Bobby" is neither a whole nor a partial match.
        Assert.Same(Exact, IsFriend("^1Bob"))
        Assert.Same(Later, IsFriend("BOB"))
        Assert.Same(Part, IsFriend("[CLAN]Joe"))
        Assert.Null(IsFriend("Bobby"))
        Assert.Null(IsFriend(Nothing))
    End Sub

    <Fact>
    Public Sub FavoriteMapMatchesOnlyItsGameAndNeverAnEmptyMap()
        Dim s As New clsServer
        Dim m As New clsMap
        s.GameName = "Quake 3"
        m.Game = "Quake 3"
        m.Map = "DM"
        m.PartialMatch = True
        Settings.FavMaps = New Collection
        Settings.FavMaps.Add(m)

        ' "DM" matches "q3dm17" in part and in any case, while an empty map matches nothing. Case
        ' sensitivity or another game makes the match fail.
        s.Map = "q3dm17"
        Assert.Same(m, FavoriteMap(s))
        s.Map = ""
        Assert.Null(FavoriteMap(s))
        m.CaseSensitive = True
        s.Map = "q3dm17"
        Assert.Null(FavoriteMap(s))
        m.CaseSensitive = False
        m.Game = "Quake 2"
        Assert.Null(FavoriteMap(s))
    End Sub

    <Fact>
    Public Sub PlaySoundPlaysAWaveAndPassesOverAnythingElse()
        Dim NotAWave As String = IO.Path.GetTempFileName
        IO.File.WriteAllText(NotAWave, "text")

        ' The "Server Online" sound from the settings counts as a wave, so PlaySoundW returns
        ' True.
        Assert.True(PlaySoundW(CType(Settings.Sounds("Server Online"), clsSound).Path))
        ' Passed over without stopping the caller.
        PlaySoundW(NotAWave)
        IO.File.Delete(NotAWave)
    End Sub

    <Fact>
    Public Sub FriendsMapsAndGamePathsAreReadBackAsSaved()
        Dim m As New clsMap
        Settings.Friends = New Collection
        ' Each field set here is checked again after loading.
        With AddFriend("Alice", True, True)
            .ID = 3
            .AudioFile = "alice.wav"
            .UseColor = True
            .FriendColor = Color.Orange.ToArgb
        End With
        m.Game = "Quake 3"
        m.Map = "q3dm17"
        m.ID = 1
        m.AudioFile = ""
        Settings.FavMaps = New Collection
        Settings.FavMaps.Add(m)
        Games.Item("Quake 3").GamePath = "C:\Games\quake3.exe"
        Games.Item("Quake 3").GameParams = "+set fs_game osp"

        ' The lists are saved, emptied, and then read by the private loaders the program runs at
        ' its start, which are called by name through CallPrivate.
        SaveFriends()
        SaveMaps()
        SavePaths()
        Settings.Friends = New Collection
        Settings.FavMaps = New Collection
        Games.Item("Quake 3").GamePath = ""
        CallPrivate("LoadFriends")
        CallPrivate("LoadMaps")
        CallPrivate("LoadPaths")

        With CType(Settings.Friends(1), clsFriend)
            Assert.Equal(New Object() {"Alice", 3, True, True, "alice.wav", True, Color.Orange.ToArgb}, New Object() {.FriendName, .ID, .PartialMatch, .CaseSensitive, .AudioFile, .UseColor, .FriendColor})
        End With
        With CType(Settings.FavMaps(1), clsMap)
            Assert.Equal(New Object() {"Quake 3", "q3dm17", 1}, New Object() {.Game, .Map, .ID})
        End With
        Assert.Equal("C:\Games\quake3.exe", Games.Item("Quake 3").GamePath)
        Assert.Equal("+set fs_game osp", Games.Item("Quake 3").GameParams)
        ' The saves wrote these files beside the program, and they are removed so that later tests
        ' load none.
        For Each f As String In New String() {"friends.xml", "favmaps.xml", "gamepaths.xml"}
            IO.File.Delete(IO.Path.Combine(Application.StartupPath, f))
        Next
    End Sub

    <Fact>
    Public Sub ServersFileKeepsMonitoredValuesAndTeamSpeakFields()
        Dim Path As String = IO.Path.Combine(IO.Path.GetTempPath, "mireren-servers.xml")
        ' S1 carries every TeamSpeak field and one PARAM whose ComparisonType 3 reads back as
        ' GREATERTHAN, and S2 has no QueryPort.
        IO.File.WriteAllText(Path, _
            "<Servers><S1 GameName=""TeamSpeak"" Address=""127.0.0.1"" GamePort=""8767"" QueryPort=""51234"" ShortMemo=""%server_platform%"" " & _
            "TSLogin=""me"" TSPass=""secret"" TSNick=""Nick"" TSChan=""Lobby"" ManualRefresh=""True"">" & _
            "<PARAM ComparisonType=""3"" ParamName=""players"" ValueName=""4"" Email=""True"" Audio=""False"" Visual=""True"" AudioFile="""" /></S1>" & _
            "<S2 GameName=""Quake 3"" Address=""q3.example"" GamePort=""27960"" /></Servers>")
        ' The file is loaded, saved over itself, cleared and loaded again, so the checks read what
        ' Save wrote rather than the hand-written XML.
        Servers.Load(Path)
        Servers.Save(Path)
        Servers.Clear()
        Servers.Load(Path)

        Assert.Equal(2, Servers.Count)
        ' Servers are keyed by address and game port, not by query port.
        With Servers.Item("127.0.0.1:8767")
            Assert.Equal(clsGame.EnumEngine.TeamSpeak, .Game.Engine)
            Assert.Equal(New Object() {51234, "%server_platform%", True}, New Object() {.QueryPort, .ShortMemo, .ManualRefresh})
            Assert.Equal(New String() {"me", "secret", "Nick", "Lobby"}, New String() {.TeamSpeakInfo.Login, .TeamSpeakInfo.Password, .TeamSpeakInfo.NickName, .TeamSpeakInfo.Channel})
            With CType(.ValueMonitor(1), MonitoredValue)
                Assert.Equal(New Object() {eComparison.GREATERTHAN, "players", "4", True, True}, New Object() {.ComparisonType, .ParamName, .ValueName, .Email, .Visual})
            End With
        End With
        Assert.Equal("Quake 3", Servers.Item("q3.example:27960").GameName)
        ' The servers are cleared so that later tests start with none.
        Servers.Clear()
    End Sub
End Class
