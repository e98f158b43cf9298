''' <summary>
''' The start: frmMain and the splash run on threads of their own as Main runs them.
''' </summary>
Public Class MainFormTests
    Implements IDisposable

    Public Sub New()
        Init()
    End Sub

    Private ReadOnly ServersFile As String = IO.Path.Combine(Application.StartupPath, "servers.xml")
    Private Form As frmMain
    Private SplashThread As Thread
    Private MainThread As Thread
    Private Answered As clsServer
    Private Offline As clsServer

    ''' <summary>
    ''' Saves a Quake 3 server at Port and a Quake 2 one that does not answer, then runs the splash
    ''' and the window on threads of their own, as Main does, until the window lists both.
    ''' </summary>
    Private Sub Start(ByVal Port As Integer)
        Dim Silent As Integer = FreePort()
        IO.File.WriteAllText(ServersFile, _
            "<Servers><S1 GameName=""Quake 3"" Address=""127.0.0.1"" GamePort=""" & Port & """ QueryPort=""" & Port & """ />" & _
            "<S2 GameName=""Quake 2"" Address=""127.0.0.1"" GamePort=""" & Silent & """ QueryPort=""" & Silent & """ /></Servers>")
        splash = New frmSplash
        SplashThread = New Thread(Sub() Application.Run(splash))
        SplashThread.Start()
        MainThread = New Thread(Sub()
                                    Form = New frmMain
                                    Application.Run(Form)
                                End Sub)
        MainThread.Start()
        Assert.True(WaitFor(Function() Not Form Is Nothing AndAlso Form.lstServers.Items.Count = 2))
        Answered = Servers.Item("127.0.0.1:" & Port)
        Offline = Servers.Item("127.0.0.1:" & Silent)
    End Sub

    ''' <summary>
    ''' The window has closed and saved the servers.
    ''' </summary>
    Private Sub Ended()
        Assert.True(MainThread.Join(5000))
        Assert.True(bExit)
        Assert.True(IO.File.Exists(ServersFile))
    End Sub

    ''' <summary>
    ''' After each test, also after a failed assert, the window exits as from its menu. The audio
    ''' and slider threads end with it; later tests need them again.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        If MainThread Is Nothing Then Exit Sub
        If MainThread.IsAlive AndAlso Not Form Is Nothing AndAlso Form.IsHandleCreated Then Form.BeginInvoke(New MethodInvoker(AddressOf Form.mnuExit.PerformClick))
        MainThread.Join(5000)
        SplashThread.Join(5000)
        bExit = False
        Sounds = New clsAudioPlayer
        Slider = New clsSlider
        Servers.Clear()
        IO.File.Delete(ServersFile)
    End Sub

    <Fact>
    Public Sub WindowLoadsTheSavedServersAndQueriesThem()
        Dim Port As Integer = FreePort()

        Using gs As New GameServer("quake3", Port, State("Bob"))
            Start(Port)
            ' Read on the window's thread, which fills each row in one go.
            Assert.True(WaitFor(Function() CBool(Form.Invoke(Function() Answered.LItem.SubItems(2).Text = "Test Server" And Offline.TimedOut = 1))))
            Assert.Equal(New String() {"Quake 3", "127.0.0.1:" & Port, "1/16", "dm6"}, New String() {Answered.LItem.Text, Answered.LItem.SubItems(1).Text, Answered.LItem.SubItems(5).Text, Answered.LItem.SubItems(7).Text})
            Assert.Equal(Color.FromArgb(Settings.MainColors.Offline), Offline.LItem.BackColor)
            Assert.True(SplashThread.Join(5000))

            ' A click on a column sorts by it, a second click on it reverses the order.
            Dim Click As Reflection.MethodInfo = GetType(frmMain).GetMethod("lstServers_ColumnClick", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
            Form.Invoke(Sub() Click.Invoke(Form, New Object() {Form.lstServers, New ColumnClickEventArgs(0)}))
            Assert.Equal("Quake 2", Form.lstServers.Items(0).Text)
            Form.Invoke(Sub() Click.Invoke(Form, New Object() {Form.lstServers, New ColumnClickEventArgs(0)}))
            Assert.Equal("Quake 3", Form.lstServers.Items(0).Text)

            Form.Invoke(Sub() Form.Close())
            Ended()
        End Using
    End Sub

    ''' <summary>
    ''' The timer queries on pool threads, but Mono's controls may only be changed on their own
    ''' thread.
    ''' </summary>
    <Fact>
    Public Sub AnswersAndTimeoutsAreToldOnTheWindowsThread()
        Dim Port As Integer = FreePort()
        Dim Updated As Thread = Nothing
        Dim TimedOut As Thread = Nothing
        Dim Refresh As Integer = Settings.Refresh
        Settings.Refresh = 1

        Try
            Using gs As New GameServer("quake3", Port, State("Bob"))
                Start(Port)
                AddHandler Answered.ServerProtocol.ServerUpdate, Sub(gp) Updated = Thread.CurrentThread
                AddHandler Offline.ServerProtocol.TimeOutEvent, Sub(gp) TimedOut = Thread.CurrentThread
                Assert.True(WaitFor(Function() Not Updated Is Nothing And Not TimedOut Is Nothing))
                Assert.Same(MainThread, Updated)
                Assert.Same(MainThread, TimedOut)

                Form.Invoke(Sub() Form.Close())
                Ended()
            End Using
        Finally
            Settings.Refresh = Refresh
        End Try
    End Sub

    <Fact>
    Public Sub UsersCloseHidesTheWindowToTheTrayAndExitEndsIt()
        Settings.MainTray = True
        Try
            Start(FreePort())
            ' Under Mono a close from code comes as the user's, as from the title bar.
            Form.Invoke(Sub() Form.Close())
            Assert.False(Form.Invoke(Function() Form.Visible))
            Assert.True(MainThread.IsAlive)
            Assert.False(bExit)

            Form.Invoke(Sub() Form.mnuExit.PerformClick())
            Ended()
        Finally
            Settings.MainTray = False
        End Try
    End Sub

    <Fact>
    Public Sub SecondStartEndsAtOnce()
        Dim Start As New ProcessStartInfo(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "MireRen.exe"))
        Start.UseShellExecute = False
        Dim First As Process = Process.Start(Start)
        Try
            Thread.Sleep(1000)
            Dim Second As Process = Process.Start(Start)
            Assert.True(Second.WaitForExit(10000))
            Assert.False(First.HasExited)
        Finally
            First.Kill()
        End Try
    End Sub

    <Fact>
    Public Sub EachEngineGetsItsProtocol()
        Dim Expected As New Dictionary(Of String, String) From {
            {"Serious Sam", "GameSpyProtocol"}, {"Unreal Tournament", "GameSpyProtocol2"}, {"Unreal", "GameSpyProtocol3"},
            {"Battlefield 2", "GameSpyProtocol4"}, {"QuakeWorld", "QuakeWorldProtocol"}, {"Quake 2", "Quake2Protocol"},
            {"Quake 3", "Quake3Protocol"}, {"Quake 4", "Quake4Protocol"}, {"Halo", "HaloProtocol"}, {"Painkiller", "HaloProtocol2"},
            {"Half Life", "HalfLifeProtocol"}, {"Ventrilo", "VentProtocol"}, {"Raven Shield", "RVSProtocol"}, {"Far Cry", "FCProtocol"},
            {"TeamSpeak", "TSProtocol"}, {"Neverwinter Nights", "NWNProtocol"}, {"Medal of Honor", "MOHProtocol"},
            {"Doom 3", "Doom3Protocol"}, {"Test Source Game", "SourceProtocol"}, {"Counter-Strike: Source", "SteamProtocol"}}
        Dim s As New clsServer

        For Each Pair As KeyValuePair(Of String, String) In Expected
            s.GameName = Pair.Key
            Assert.Equal(Pair.Value, frmMain.CreateProtocol(s).GetType.Name)
        Next
    End Sub
End Class
