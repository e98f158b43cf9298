''' <summary>
''' frmMain's handlers of the protocol events, driven by a stand-in server whose state changes
''' between queries.
''' </summary>
Public Class NotifyTests
    ''' <summary>
    ''' This is the size of the message history when the test began, and Told reads only what came
    ''' after it, so earlier tests' messages are passed over.
    ''' </summary>
    Private ReadOnly Logged As Integer

    Public Sub New()
        Init()
        ' The friend and favourite-map lists start empty, so none left from another test adds
        ' messages of its own.
        Settings.Friends = New Collection
        Settings.FavMaps = New Collection
        Logged = Settings.MsgHistory.Count
    End Sub

    ''' <summary>
    ''' What this test told of the server, in order.
    ''' </summary>
    Private Function Told(ByVal s As clsServer) As List(Of String)
        Dim h As clsHistory
        Told = New List(Of String)
        ' MsgHistory is a 1-based Collection, so with Logged at 5 the entries from 6 to Count are
        ' this test's.
        For i As Integer = Logged + 1 To Settings.MsgHistory.Count
            h = CType(Settings.MsgHistory(i), clsHistory)
            ' Each message starts with the server's ID and a space. Only this server's messages
            ' are kept, with that prefix cut off, so "<id> Server Offline" gives "Server Offline".
            If h.Message.StartsWith(s.ServerID & " ") Then Told.Add(h.Message.Substring(s.ServerID.Length + 1))
        Next
    End Function

    <Fact>
    Public Sub OutageIsToldOnceAndTheAnswerAfterIt()
        Dim Port As Integer = FreePort()
        Dim LogFile As String = IO.Path.GetTempFileName
        ' VisType 1 also shows notices as frmSlider popups, which the wait below looks for, and
        ' Finally sets it back to 0.
        Settings.VisType = 1
        Try
            Using gs As New GameServer("quake3", Port, State("Bob"))
                Dim s As clsServer = NewServer("Quake 3", Port)
                s.LogDetails = True
                s.LogPlayers = True
                s.LogFile = LogFile
                s.ServerProtocol.Query()
                Assert.Equal(0, s.TimedOut)
                gs.State.Silent = True
                ' Two silent queries count two timeouts, yet the expected list has "Server
                ' Offline" only once. The next answer tells "Server Online" and sets TimedOut back
                ' to 0.
                s.ServerProtocol.Query()
                s.ServerProtocol.Query()
                Assert.Equal(2, s.TimedOut)
                gs.State.Silent = False
                s.ServerProtocol.Query()

                Assert.Equal(New String() {"Server Active", "Server Offline", "Server Online"}, Told(s).ToArray)
                Assert.Equal(0, s.TimedOut)
                Assert.True(WaitFor(Function() Forms().OfType(Of frmSlider).Any(Function(f) f.lblText.Text = "Server Offline" And f.lblTitle.Text = "Test Server")))
                Dim Lines() As String = IO.File.ReadAllLines(LogFile)
                ' Over the four queries the log gets two lines, and the second ends in the
                ' tab-separated name, map, players, ping and player names.
                Assert.Equal(2, Lines.Length)
                Assert.EndsWith(vbTab & "Test Server" & vbTab & "dm6" & vbTab & "1/16" & vbTab & s.Ping & vbTab & "Bob", Lines(1))
            End Using
        Finally
            Settings.VisType = 0
            ' Its sliders close by themselves within seconds; none outlives the test.
            WaitFor(Function() Not Forms().OfType(Of frmSlider).Any(), 15)
        End Try
        IO.File.Delete(LogFile)
    End Sub

    <Fact>
    Public Sub FriendsArrivingAndLeavingAreTold()
        Dim Port As Integer = FreePort()
        Dim Sound As String = IO.Path.Combine(IO.Path.GetTempPath, "alice.wav")
        ' The friend is added as "alice" and still matches the player "Alice". Only the sound path
        ' handed to the audio player is checked, so the file is never created.
        AddFriend("alice").AudioFile = Sound
        Using gs As New GameServer("quake3", Port, State("Bob"))
            Dim s As clsServer = NewServer("Quake 3", Port)
            s.ServerProtocol.Query()
            gs.State.Players.Add(New StubPlayer("Alice", 1, 20))
            ' A second query with Alice still present must not tell her arrival again.
            s.ServerProtocol.Query()
            s.ServerProtocol.Query()
            ' Index 1 is Alice, after Bob, and her leaving also empties the server's FriendList.
            gs.State.Players.RemoveAt(1)
            s.ServerProtocol.Query()

            Assert.Equal(New String() {"Server Active", "Friend Online: Alice", "Friend Offline: Alice"}, Told(s).ToArray)
            Assert.Equal(0, s.FriendList.Count)
            ' The friend's own sound goes to the audio player rather than the Friend Offline one.
            Dim LastFile As Reflection.FieldInfo = GetType(clsAudioPlayer).GetField("LastFile", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
            ' LastFile is non-public, so it is read by reflection and polled until the friend's
            ' sound path shows up.
            Assert.True(WaitFor(Function() CStr(LastFile.GetValue(Sounds)) = Sound))
        End Using
    End Sub

    <Fact>
    Public Sub ChangeToAFavoriteMapAndFirstPlayerAreTold()
        Dim Port As Integer = FreePort()
        Dim m As New clsMap
        m.Game = "Quake 3"
        m.Map = "q3dm17"
        Settings.FavMaps.Add(m)
        ' The server starts empty, and its first answer is not told as "Server Active". The change
        ' of map and the first player arrive in one query, which tells the favourite map before
        ' the server's activity.
        Using gs As New GameServer("quake3", Port, State())
            Dim s As clsServer = NewServer("Quake 3", Port)
            s.ServerProtocol.Query()
            gs.State.Map = "q3dm17"
            gs.State.Players.Add(New StubPlayer("Bob", 1, 20))
            s.ServerProtocol.Query()
            s.ServerProtocol.Query()

            Assert.Equal(New String() {"Favorite Map: q3dm17", "Server Active"}, Told(s).ToArray)
        End Using
    End Sub

    ''' <summary>
    ''' A Steam server's SettingList holds only empty entries; a Ventrilo server has none.
    ''' </summary>
    <Theory>
    <InlineData("Counter-Strike: Source", "steam")>
    <InlineData("Ventrilo", "vent")>
    Public Sub MemoOfAKeyThatIsNotThereReadsNotAvailable(ByVal GameName As String, ByVal Protocol As String)
        Dim Port As Integer = FreePort()
        Settings.Ventrilo = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "VentStatus.exe")
        Using gs As New GameServer(Protocol, Port, State("Bob"))
            Dim s As clsServer = NewServer(GameName, Port)
            s.ShortMemo = "%sv_gravity%"
            s.ServerProtocol.Query()

            ' Column 8 shows ShortMemo with its %key% replaced, and a key the server lacks gives
            ' the key's name with N/A.
            Assert.Equal("sv_gravity:N/A", s.LItem.SubItems(8).Text)
            Assert.Equal(New String() {"Server Active"}, Told(s).ToArray)
        End Using
    End Sub

    <Theory>
    <InlineData(eComparison.EQUAL, "mapname", "dm2", "dm1", "dm2")>
    <InlineData(eComparison.NOTEQUAL, "mapname", "dm1", "dm1", "dm2")>
    <InlineData(eComparison.LESSTHAN, "sv_maxclients", "10", "16", "8")>
    <InlineData(eComparison.GREATERTHAN, "sv_maxclients", "10", "8", "16")>
    <InlineData(eComparison.CHANGED, "mapname", "", "dm1", "dm2")>
    Public Sub MonitoredValueIsToldWhenItsComparisonTurnsTrue(ByVal Comparison As eComparison, ByVal Param As String, ByVal Value As String, ByVal Before As String, ByVal After As String)
        Dim Port As Integer = FreePort()
        Dim mv As New MonitoredValue
        mv.ComparisonType = Comparison
        mv.ParamName = Param
        mv.ValueName = Value
        mv.Visual = True
        Using gs As New GameServer("quake3", Port, State())
            Dim s As clsServer = NewServer("Quake 3", Port)
            s.ValueMonitor.Add(mv)
            Dim SetValue As Action(Of String) = Sub(v)
                                                    ' sv_maxclients is served from MaxPlayers and
                                                    ' mapname from Map.
                                                    If Param = "mapname" Then gs.State.Map = v Else gs.State.MaxPlayers = CInt(v)
                                                End Sub
            ' In each row, Before makes the comparison false and After makes it true. For LESSTHAN
            ' 10, 16 is not less but 8 is. CHANGED with an empty value needs only a new map, and
            ' the first reading does not count as a change.
            SetValue(Before)
            s.ServerProtocol.Query()
            s.ServerProtocol.Query()
            Assert.Empty(Told(s))
            SetValue(After)
            s.ServerProtocol.Query()
            ' A second query with the same value tells nothing more, so the value is told when its
            ' comparison turns true, not for as long as it holds.
            s.ServerProtocol.Query()

            Assert.Equal(New String() {Param & " is " & After}, Told(s).ToArray)
            Assert.Equal(After, mv.PreviousValue)
        End Using
    End Sub

    <Fact>
    Public Sub OutageIsEmailedAfterItsTimeoutsOnceAndTheNextOutageAgain()
        Dim Port As Integer = FreePort()
        Settings.EmailEnable = True
        Settings.EmailSMTP = "127.0.0.1"
        Settings.EmailTo = "admin@example.com"
        ' With EmailTimeouts at 2 and "Send only once", mail goes out at an outage's second
        ' timeout but not its third. An answer ends the outage, so the next outage mails again at
        ' its own second timeout.
        Settings.EmailTimeouts = "2"
        Settings.EmailRepeat = "Send only once"
        Try
            Dim Mail As SmtpListener = MailListener()
            Using gs As New GameServer("quake3", Port, State())
                Dim s As clsServer = NewServer("Quake 3", Port)
                gs.State.Silent = True
                s.ServerProtocol.Query()
                Assert.Equal(0, Mail.Messages.Count)
                s.ServerProtocol.Query()
                Assert.Equal(1, Mail.Messages.Count)
                Assert.Contains(s.ServerID & " has timed out!", Mail.Messages(0))
                Assert.Contains("Timeouts: 2", Mail.Messages(0))
                s.ServerProtocol.Query()
                Assert.Equal(1, Mail.Messages.Count)

                gs.State.Silent = False
                s.ServerProtocol.Query()
                gs.State.Silent = True
                s.ServerProtocol.Query()
                s.ServerProtocol.Query()
                Assert.Equal(2, Mail.Messages.Count)
            End Using
        Finally
            Settings.EmailEnable = False
        End Try
    End Sub
End Class
