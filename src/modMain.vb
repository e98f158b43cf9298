' Serves as the program's entry point and its shared store: module-level fields hold the server
' and game lists, the join queue, the sound player and a Settings structure that the rest of the
' program reads and writes. Main fills the game table first. It then loads settings from the
' per-user VB registry store and from XML files beside the executable. Next it reads saved game
' paths, which are matched to games by name and so need the table to exist. It then starts the
' splash and main forms on separate threads, each with its own message loop. The remaining
' routines are shared helpers for logging, matching player and map names against the user's lists,
' building a launch command line for a server, and sending timeout e-mails.
Imports System.Timers
Imports System.Runtime.InteropServices
Imports System.Reflection
Imports System.Xml
Imports System.Web.Mail
Imports System.Text

Module modMain


    ' Application info
    Public APPNAME As String
    Public APPVER As New Version(2, 3, 1)

    Public bExit As Boolean
    ''' <summary>
    ''' These three are created when the module's shared fields are first initialised, before Main
    ''' runs, so InitGames and LoadPaths can fill Games without creating it.
    ''' </summary>
    Public Servers As New clsServers
    Public Games As New clsGames
    Public Slider As New clsSlider

    ' Forms
    Public MainForm As frmMain
    Public Sounds As New clsAudioPlayer ' Used to play a sound to indicate a map change, player change, or server online
    ''' <summary>
    ''' The splash form is constructed here on the thread that first touches the module, while its
    ''' message loop runs later on the ShowSplash thread.
    ''' </summary>
    Public splash As New frmSplash
    Public EventLog As New Microsoft.VisualBasic.Collection

    ' When a user clicks on a game, the application will add it to a queue to join.
    ' This procedure will take care of joining the game when the server empties up
    Public JoinQueue As New Hashtable

    ' These settings are saved in the registry.
    Public Settings As SetType

    ' Simply sets the WorkingSet
    <DllImport("kernel32.dll", EntryPoint:="SetProcessWorkingSetSize")> _
    Public Function SetProcessWorkingSetSize(ByVal handle As IntPtr, _
     ByVal min As Int32, ByVal max As Int32) As Boolean
        ' Method intentionally left empty.
    End Function

    ''' <summary>
    ''' FullscreenWindowExists treats a zero handle from this call as no foreground window.
    ''' </summary>
    <DllImport("user32.dll")> _
    Private Function GetForegroundWindow() As IntPtr
    End Function

    ''' <summary>
    ''' The RECT is passed ByRef so the native call fills the caller's structure with the window's
    ''' screen coordinates.
    ''' </summary>
    <DllImport("user32.dll")> _
    Private Function GetWindowRect(ByVal hWnd As IntPtr, ByRef lpRect As RECT) As Boolean
    End Function

    ''' <summary>
    ''' Field order must stay Left, Top, Right, Bottom, the layout of the native RECT; the structure
    ''' is marshalled in declaration order, so reordering would swap coordinates.
    ''' </summary>
    Private Structure RECT
        Dim Left As Integer
        Dim Top As Integer
        Dim Right As Integer
        Dim Bottom As Integer
    End Structure

    ''' <summary>
    ''' True when another process runs under this program's process name. Mono names another
    ''' process after the runtime, so there the runtime's processes are asked for their command line.
    ''' </summary>
    Public Function PreviousInstance() As Boolean
        Dim CurrentProcess As Process = Process.GetCurrentProcess()
        ' Template for the Linux procfs file holding a process's command line, filled with a
        ' process id below.
        Dim CommandLine As String = "/proc/{0}/cmdline"
        ' The name lookup includes this process, so a count above one means another copy is
        ' running.
        If Process.GetProcessesByName(CurrentProcess.ProcessName).Length > 1 Then Return True
        For Each p As Process In Process.GetProcesses()
            Try
                ' Under Mono the process name is the runtime's, so the command line is searched
                ' for this program's executable name instead. AndAlso keeps the file read from
                ' happening unless the first two tests pass. The Catch skips processes whose file
                ' is missing or unreadable, as on a system without /proc.
                If p.Id <> CurrentProcess.Id AndAlso p.ProcessName.StartsWith("mono") AndAlso _
                    IO.File.ReadAllText(String.Format(CommandLine, p.Id)).Contains(CurrentProcess.ProcessName & ".exe") Then Return True
            Catch ex As Exception
            End Try
        Next
        Return False
    End Function

    ''' <summary>
    ''' Plays a .wav file to its end. A file that cannot be played gives False.
    ''' </summary>
    Public Function PlaySoundW(ByVal file As String) As Boolean
        Try
            Dim player As New System.Media.SoundPlayer(file)
            ' PlaySync blocks the calling thread until the sound finishes; a missing or invalid
            ' file throws here or in the constructor and lands in the Catch.
            player.PlaySync()
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' True when the foreground window covers the whole screen it is on.
    ''' </summary>
    Private Function FullscreenWindowExists() As Boolean
        Dim hWnd As IntPtr = GetForegroundWindow()
        Dim r As RECT
        ' Either a zero handle or a failed GetWindowRect counts as no fullscreen window.
        If hWnd.Equals(IntPtr.Zero) OrElse Not GetWindowRect(hWnd, r) Then Return False
        ' Contains is true only when the whole screen rectangle lies inside the window's, so on a
        ' 1920x1080 screen a window at -8,-8 to 1928,1088 counts, while one at 0,0 to 1920,1040
        ' does not.
        Return Rectangle.FromLTRB(r.Left, r.Top, r.Right, r.Bottom).Contains(Screen.FromHandle(hWnd).Bounds)
    End Function



    ''' <summary>
    ''' Main returns right after starting the form threads; the process stays alive because those
    ''' threads are foreground threads by default.
    ''' </summary>
    <STAThread()> _
    Public Sub Main()
        ' Check to see if the applicaiton is already running.
        If PreviousInstance() Then
            ' No message loop is running yet, so End is what actually stops the process before any
            ' settings or forms are touched.
            System.Windows.Forms.Application.Exit()
            End
        End If

        ' This program is very lightweight, and a resource hog!
        ' Lets try and lessen that resource hog...
        Dim CurrentProcess As System.Diagnostics.Process = _
        System.Diagnostics.Process.GetCurrentProcess()
        ' Passing -1 as both sizes asks Windows to trim as many pages as possible from the working
        ' set; the return value is ignored.
        SetProcessWorkingSetSize(CurrentProcess.Handle, -1, -1)

        ' For visual style with XP ( .NET 1.1 )
        System.Windows.Forms.Application.EnableVisualStyles()

        ' The OCX control stores the same info. ProgID is the same for all versions of BelneTo
        APPNAME = "BelneTo 2"

        ' The history has to be initialized first
        Settings.MsgHistory = New Collection

        ' Initialize the available games
        InitGames()

        ' We want to load application settings before the app loads
        LoadSettings()

        ' The games can be in different dirs... load those paths
        LoadPaths()

        ' This is the first AppendLog call; it depends on MsgHistory created above and on Logging
        ' and LogFile, which LoadSettings has just read.
        AppendLog("BelneTo Loaded")

        ' Start a thread for showing the splash form
        Dim SplashThread As Threading.Thread = New System.Threading.Thread(AddressOf ShowSplash)
        SplashThread.Name = "ShowSplash"
        ' The splash thread and the main-form thread run side by side; neither waits for the
        ' other.
        SplashThread.Start()

        ' Start a thread for showing the main form
        Dim MainThread As Threading.Thread = New System.Threading.Thread(AddressOf ShowMain)
        MainThread.Name = "ShowMain"
        MainThread.Start()

    End Sub

    Private Sub ShowSplash()
        ' Application.Run returns when the splash form closes, which ends this thread.
        System.Windows.Forms.Application.Run(splash)
    End Sub

    Private Sub ShowMain()
        ' Create the form and submit it to the object pump
        MainForm = New frmMain()
        ' MainForm is assigned on this thread just before its loop starts, so code elsewhere that
        ' reads MainForm earlier sees Nothing.
        System.Windows.Forms.Application.Run(MainForm)
    End Sub

#Region "Manager"

    ''' <summary>
    ''' Records a message in the in-memory history and, when logging is on, appends one line to the
    ''' log file, with the server's name inserted when a server is given.
    ''' </summary>
    Public Sub AppendLog(ByVal s As String, Optional ByVal server As clsServer = Nothing)
        Dim h As clsHistory = New clsHistory(s, server)
        ' The entry is added before the file is written, so the history keeps it even when the
        ' file write below throws; that exception is not caught here and reaches the caller.
        Settings.MsgHistory.Add(h)

        If Settings.Logging Then
            ' Open the file, return a StreamWriter
            Dim sw As New IO.StreamWriter(Settings.LogFile, True)

            If IsNothing(server) Then
                sw.WriteLine(h.Stamp.ToString & " : " & s)
            Else
                ' With a server the line reads stamp, server name, then message, separated by " :
                ' ".
                sw.WriteLine(h.Stamp.ToString & " : " & server.ServerName & " : " & s)
            End If
            sw.Flush()
            ' Closing after every line releases the file so the next call can reopen it.
            sw.Close()
        End If

    End Sub

    ''' <summary>
    ''' Replaces the file's contents, since append is False, using the system's default ANSI code
    ''' page; dumpdata is written through its text form.
    ''' </summary>
    Public Sub DumpPacket(ByVal filename As String, ByVal dumpdata As Object)
        ' Open the file above, create a new file if one does not exist
        Dim sw As New IO.StreamWriter(filename, False, Encoding.Default)
        sw.Write(dumpdata)
        sw.Flush()
        sw.Close()
    End Sub

    Public Sub DumpPackets(ByVal PACKET As Collection, ByVal sserver As clsServer)
        ' Save players
        Dim i As Integer
        For i = 1 To PACKET.Count
            Call DumpPacket("C:\" & sserver.Address & CStr(i) & ".txt", CStr(PACKET.Item(i)))
        Next i
    End Sub

#End Region

#Region "Configuration"

    ''' <summary>
    ''' Each collection is created immediately before the loader that fills it, and then the scalar
    ''' settings are read. GetSetting returns the given default when a key is missing. A stored
    ''' value that CInt or CBool cannot convert throws, and that exception is not caught.
    ''' </summary>
    Private Sub LoadSettings()
        ' Initialize collection - Sounds
        Settings.Sounds = New Collection

        ' Load sound settings
        LoadSounds()

        ' Initialize Collection - Maps
        Settings.FavMaps = New Collection

        ' Load the maps
        LoadMaps()

        ' Initialize collection - Friends
        Settings.Friends = New Collection

        ' Load Friends
        LoadFriends()

        ' Notification switches are stored as integers, defaulting to 1.
        Settings.NotifyFriend = CInt(GetSetting(APPNAME, "VisNotify", "FriendOnOff", "1"))
        Settings.NotifyServer = CInt(GetSetting(APPNAME, "VisNotify", "ServerOnOff", "1"))
        Settings.NotifyActive = CInt(GetSetting(APPNAME, "VisNotify", "ServerActive", "1"))
        Settings.NotifyMap = CInt(GetSetting(APPNAME, "VisNotify", "FavoriteMap", "1"))
        Settings.VisType = CInt(GetSetting(APPNAME, "VisNotify", "VisType", "1"))

        ' Colours are stored as ARGB integers; the default is passed as a number and converted to
        ' text, so white becomes "-1" and CInt turns it back into -1.
        Settings.Icon.Background = CInt(GetSetting(APPNAME, "Options", "IconBackground", Color.White.ToArgb))
        Settings.Icon.Normal = CInt(GetSetting(APPNAME, "Options", "IconNormal", Color.Black.ToArgb))
        Settings.Icon.Friends = CInt(GetSetting(APPNAME, "Options", "IconFriend", Color.Green.ToArgb))
        Settings.Icon.Offline = CInt(GetSetting(APPNAME, "Options", "IconOffline", Color.Red.ToArgb))

        ' The registry names differ from the field names: Background is read from MainManual and
        ' Normal from MainOnline.
        Settings.MainColors.Background = CInt(GetSetting(APPNAME, "Options", "MainManual", Color.Gray.ToArgb))
        Settings.MainColors.Normal = CInt(GetSetting(APPNAME, "Options", "MainOnline", Color.White.ToArgb))
        Settings.MainColors.Offline = CInt(GetSetting(APPNAME, "Options", "MainOffline", Color.Red.ToArgb))
        Settings.MainColors.Friends = CInt(GetSetting(APPNAME, "Options", "MainFriend", Color.Lime.ToArgb))

        Settings.FriendColor = CInt(GetSetting(APPNAME, "Options", "FriendColor", Color.Blue.ToArgb))

        Settings.Refresh = CInt(GetSetting(APPNAME, "Options", "Refresh", "60"))
        Settings.AutoRefresh = CInt(GetSetting(APPNAME, "Options", "AutoRefresh", "10"))
        ' Booleans are stored as the text "True" or "False", which CStr produces and CBool reads
        ' back.
        Settings.Logging = CBool(GetSetting(APPNAME, "Options", "Logging", CStr(False)))
        Settings.LogFile = GetSetting(APPNAME, "Options", "LogFile", "")
        Settings.LogCounts = CBool(GetSetting(APPNAME, "Options", "LogCounts", CStr(False)))
        Settings.Ventrilo = GetSetting(APPNAME, "Options", "Ventrilo", "")
        Settings.EncryptRcon = CBool(GetSetting(APPNAME, "Options", "EncryptRCON", CStr(False)))
        Settings.VerNotify = CBool(GetSetting(APPNAME, "Options", "VersionNotify", CStr(True)))
        Settings.AllTray = CBool(GetSetting(APPNAME, "Options", "LoadToTray", CStr(True)))
        Settings.MainTray = CBool(GetSetting(APPNAME, "Options", "MainToTray", CStr(False)))
        Settings.DisableQuery = CBool(GetSetting(APPNAME, "Options", "DisableQuery", CStr(False)))
        Settings.TransparentIcons = CBool(GetSetting(APPNAME, "Options", "TransparentIcons", CStr(True)))

        ' EmailTimeouts stays text and is converted with CInt each time EmailUpdate runs.
        Settings.EmailTimeouts = GetSetting(APPNAME, "Email", "Timeouts", "2")
        Settings.EmailPort = CInt(GetSetting(APPNAME, "Email", "Port", "25"))
        Settings.EmailSMTP = GetSetting(APPNAME, "Email", "SMTP", "")
        Settings.EmailTo = GetSetting(APPNAME, "Email", "To", "")
        Settings.EmailEnable = CBool(GetSetting(APPNAME, "Email", "Enable", CStr(False)))
        ' The default "Send only once" matches none of the intervals EmailUpdate checks, so it
        ' falls into that method's Case Else and allows a single e-mail per server.
        Settings.EmailRepeat = GetSetting(APPNAME, "Email", "Freq", "Send only once")

        Settings.QueryRetry = CInt(GetSetting(APPNAME, "Options", "QueryRetry", "3"))
        ' QueryTimeout defaults to 1500 and QueryRetry to 3.
        Settings.QueryTimeout = CInt(GetSetting(APPNAME, "Options", "QueryTimeout", "1500"))

    End Sub

    ''' <summary>
    ''' Registers seven sound entries, each keyed by its SoundID. The enable flag and file path come
    ''' from registry values named SoundID plus "E" and SoundID plus "P", such as "Server OfflineE".
    ''' SaveSettings writes back under these same names.
    ''' </summary>
    Private Sub LoadSounds()
        ' Configure the sounds
        Dim snd As New clsSound
        snd.SoundID = "Server Offline"
        snd.Enable = CBool(GetSetting(APPNAME, "Sounds", snd.SoundID & "E", CStr(True)))
        snd.Path = GetSetting(APPNAME, "Sounds", snd.SoundID & "P", Application.StartupPath & "\sounds\serveroffline.wav")
        ' The key lets callers fetch an entry by name, as StartGame does with "Auto Game Launch";
        ' adding a second entry with the same key would throw.
        Settings.Sounds.Add(snd, snd.SoundID)

        snd = New clsSound
        snd.SoundID = "Server Online"
        snd.Enable = CBool(GetSetting(APPNAME, "Sounds", snd.SoundID & "E", CStr(True)))
        snd.Path = GetSetting(APPNAME, "Sounds", snd.SoundID & "P", Application.StartupPath & "\sounds\serveronline.wav")
        Settings.Sounds.Add(snd, snd.SoundID)

        snd = New clsSound
        snd.SoundID = "Friend Offline"
        snd.Enable = CBool(GetSetting(APPNAME, "Sounds", snd.SoundID & "E", CStr(True)))
        snd.Path = GetSetting(APPNAME, "Sounds", snd.SoundID & "P", Application.StartupPath & "\sounds\friendoffline.wav")
        Settings.Sounds.Add(snd, snd.SoundID)

        snd = New clsSound
        snd.SoundID = "Friend Online"
        snd.Enable = CBool(GetSetting(APPNAME, "Sounds", snd.SoundID & "E", CStr(True)))
        snd.Path = GetSetting(APPNAME, "Sounds", snd.SoundID & "P", Application.StartupPath & "\sounds\friendonline.wav")
        Settings.Sounds.Add(snd, snd.SoundID)

        snd = New clsSound
        snd.SoundID = "Favorite Map"
        snd.Enable = CBool(GetSetting(APPNAME, "Sounds", snd.SoundID & "E", CStr(True)))
        snd.Path = GetSetting(APPNAME, "Sounds", snd.SoundID & "P", Application.StartupPath & "\sounds\favoritemap.wav")
        Settings.Sounds.Add(snd, snd.SoundID)

        snd = New clsSound
        snd.SoundID = "Server Active"
        snd.Enable = CBool(GetSetting(APPNAME, "Sounds", snd.SoundID & "E", CStr(True)))
        snd.Path = GetSetting(APPNAME, "Sounds", snd.SoundID & "P", Application.StartupPath & "\serveractive.wav")
        Settings.Sounds.Add(snd, snd.SoundID)

        snd = New clsSound
        snd.SoundID = "Auto Game Launch"
        snd.Enable = CBool(GetSetting(APPNAME, "Sounds", snd.SoundID & "E", CStr(True)))
        snd.Path = GetSetting(APPNAME, "Sounds", snd.SoundID & "P", Application.StartupPath & "\gamelaunch.wav")
        Settings.Sounds.Add(snd, snd.SoundID)
    End Sub

    ''' <summary>
    ''' Reads friends.xml from the startup folder into Settings.Friends; a missing file leaves the
    ''' list empty.
    ''' </summary>
    Private Sub LoadFriends()
        Dim xmlFiles As New XmlDocument
        Dim RootNode As XmlElement

        Dim f As clsFriend


        ' Nothing to load if the friends file does not exist yet
        If Not IO.File.Exists(Application.StartupPath & "\friends.xml") Then Exit Sub

        ' Load the configuration file
        xmlFiles.Load(Application.StartupPath & "\friends.xml")

        ' The document's first node is taken as the root; its child elements are read by position,
        ' not by name.
        RootNode = CType(xmlFiles.FirstChild, XmlElement)
        Dim i As Integer
        For i = 0 To RootNode.ChildNodes.Count - 1
            f = New clsFriend

            ' CaseSensitive, FriendName, ID and PartialMatch are required. If one is absent,
            ' GetNamedItem returns Nothing and .Value throws. That exception stops the load and
            ' propagates out through LoadSettings.
            f.CaseSensitive = CBool(RootNode.ChildNodes(i).Attributes.GetNamedItem("CaseSensitive").Value)
            f.FriendName = RootNode.ChildNodes(i).Attributes.GetNamedItem("FriendName").Value
            f.ID = CInt(RootNode.ChildNodes(i).Attributes.GetNamedItem("ID").Value)
            f.PartialMatch = CBool(RootNode.ChildNodes(i).Attributes.GetNamedItem("PartialMatch").Value)
            Try
                ' AudioFile is optional; without it the friend keeps clsFriend's default value.
                f.AudioFile = RootNode.ChildNodes(i).Attributes.GetNamedItem("AudioFile").Value
            Catch ex As Exception

            End Try
            Try
                ' UseColor and FriendColor share one Try, so when UseColor is absent FriendColor
                ' is skipped too.
                f.UseColor = CBool(RootNode.ChildNodes(i).Attributes.GetNamedItem("UseColor").Value)
                f.FriendColor = CInt(RootNode.ChildNodes(i).Attributes.GetNamedItem("FriendColor").Value)
            Catch ex As Exception

            End Try


            ' Added without a key, so the collection keeps file order, and IsFriend checks friends
            ' in that order.
            Settings.Friends.Add(f)
        Next
    End Sub

    ''' <summary>
    ''' Rebuilds friends.xml from Settings.Friends under a Friends root element.
    ''' </summary>
    Public Sub SaveFriends()
        Dim f As clsFriend
        Dim xmlFiles As New XmlDocument
        Dim WriteNode As XmlElement
        Dim Node As XmlElement

        ' Set up this elemnt
        WriteNode = xmlFiles.CreateElement("Friends")

        Dim i As Integer
        For i = 1 To Settings.Friends.Count
            f = CType(Settings.Friends(i), clsFriend)

            ' Element names are "F" plus the ID, such as F7 for ID 7; LoadFriends ignores the
            ' names and reads by position, so repeated IDs still load.
            Node = xmlFiles.CreateElement("F" & CStr(f.ID))
            ' CStr writes booleans as "True" or "False", the form LoadFriends reads back with
            ' CBool.
            Node.Attributes.Append(CreateAttribute(xmlFiles, "CaseSensitive", CStr(f.CaseSensitive)))
            Node.Attributes.Append(CreateAttribute(xmlFiles, "ID", CStr(f.ID)))
            Node.Attributes.Append(CreateAttribute(xmlFiles, "FriendName", f.FriendName))
            Node.Attributes.Append(CreateAttribute(xmlFiles, "PartialMatch", CStr(f.PartialMatch)))
            Node.Attributes.Append(CreateAttribute(xmlFiles, "AudioFile", f.AudioFile))
            Node.Attributes.Append(CreateAttribute(xmlFiles, "UseColor", f.UseColor.ToString))
            Node.Attributes.Append(CreateAttribute(xmlFiles, "FriendColor", f.FriendColor.ToString))

            WriteNode.AppendChild(Node)
        Next i

        xmlFiles.AppendChild(WriteNode)

        ' If the file exists, then first erase it ...
        If IO.File.Exists(Application.StartupPath & "\friends.xml") Then IO.File.Delete(Application.StartupPath & "\friends.xml")
        ' With an empty list the old file is deleted and nothing is written, so the next
        ' LoadFriends finds no file and starts empty.
        If Settings.Friends.Count > 0 Then xmlFiles.Save(Application.StartupPath & "\friends.xml")
    End Sub

    ''' <summary>
    ''' Reads favmaps.xml the same way as LoadFriends: CaseSensitive, Game, ID, Map and PartialMatch
    ''' are required, and AudioFile is optional.
    ''' </summary>
    Private Sub LoadMaps()
        Dim xmlFiles As New XmlDocument
        Dim RootNode As XmlElement

        Dim f As clsMap


        ' Nothing to load if the favorite maps file does not exist yet
        If Not IO.File.Exists(Application.StartupPath & "\favmaps.xml") Then Exit Sub

        ' Load the configuration file
        xmlFiles.Load(Application.StartupPath & "\favmaps.xml")

        RootNode = CType(xmlFiles.FirstChild, XmlElement)
        Dim i As Integer
        For i = 0 To RootNode.ChildNodes.Count - 1
            f = New clsMap

            f.CaseSensitive = CBool(RootNode.ChildNodes(i).Attributes.GetNamedItem("CaseSensitive").Value)
            f.Game = RootNode.ChildNodes(i).Attributes.GetNamedItem("Game").Value
            f.ID = CInt(RootNode.ChildNodes(i).Attributes.GetNamedItem("ID").Value)
            f.Map = RootNode.ChildNodes(i).Attributes.GetNamedItem("Map").Value
            f.PartialMatch = CBool(RootNode.ChildNodes(i).Attributes.GetNamedItem("PartialMatch").Value)
            Try
                f.AudioFile = RootNode.ChildNodes(i).Attributes.GetNamedItem("AudioFile").Value
            Catch ex As Exception

            End Try

            ' File order is kept, and FavoriteMap returns the first entry that matches.
            Settings.FavMaps.Add(f)
        Next
    End Sub

    ''' <summary>
    ''' Mirrors SaveFriends, naming elements "M" plus the ID under a Maps root.
    ''' </summary>
    Public Sub SaveMaps()
        Dim f As clsMap
        Dim xmlFiles As New XmlDocument
        Dim WriteNode As XmlElement
        Dim Node As XmlElement

        ' Set up this elemnt
        WriteNode = xmlFiles.CreateElement("Maps")

        Dim i As Integer
        For i = 1 To Settings.FavMaps.Count
            f = CType(Settings.FavMaps(i), clsMap)

            Node = xmlFiles.CreateElement("M" & CStr(f.ID))
            Node.Attributes.Append(CreateAttribute(xmlFiles, "Game", f.Game))
            Node.Attributes.Append(CreateAttribute(xmlFiles, "CaseSensitive", CStr(f.CaseSensitive)))
            Node.Attributes.Append(CreateAttribute(xmlFiles, "ID", CStr(f.ID)))
            Node.Attributes.Append(CreateAttribute(xmlFiles, "Map", f.Map))
            Node.Attributes.Append(CreateAttribute(xmlFiles, "PartialMatch", CStr(f.PartialMatch)))
            Node.Attributes.Append(CreateAttribute(xmlFiles, "AudioFile", f.AudioFile))

            WriteNode.AppendChild(Node)
        Next i

        xmlFiles.AppendChild(WriteNode)

        ' If the file exists, then first erase it ...
        If IO.File.Exists(Application.StartupPath & "\favmaps.xml") Then IO.File.Delete(Application.StartupPath & "\favmaps.xml")
        ' As with friends, an empty list deletes the file.
        If Settings.FavMaps.Count > 0 Then xmlFiles.Save(Application.StartupPath & "\favmaps.xml")
    End Sub


    ''' <summary>
    ''' Writes back the sound entries under the same value names LoadSounds reads, then the favorite
    ''' map file; friends and game paths are written by their own routines.
    ''' </summary>
    Public Sub SaveSettings()
        Dim i As Integer

        For i = 1 To Settings.Sounds.Count
            With CType(Settings.Sounds.Item(i), clsSound)
                SaveSetting(APPNAME, "Sounds", .SoundID & "E", CStr(.Enable))
                SaveSetting(APPNAME, "Sounds", .SoundID & "P", .Path)
            End With
        Next

        SaveMaps()
    End Sub

#End Region

#Region "Rich Config Handlers"

    ''' <summary>
    ''' Applies saved executable paths and parameters to games already created by InitGames,
    ''' matching them by GameName.
    ''' </summary>
    Private Sub LoadPaths()
        Dim xmlFiles As New XmlDocument
        Dim g As clsGame
        Dim RootNode As XmlElement
        Dim i As Integer

        ' Nothing to load if the game paths file does not exist yet
        If Not IO.File.Exists(Application.StartupPath & "\gamepaths.xml") Then Exit Sub

        ' Load the configuration file
        xmlFiles.Load(Application.StartupPath & "\gamepaths.xml")

        RootNode = CType(xmlFiles.FirstChild, XmlElement)
        For i = 0 To RootNode.ChildNodes.Count - 1
            ' The Try covers one entry, so a missing attribute or a failed lookup skips that game
            ' and the loop goes on.
            Try
                g = Games.Item(RootNode.ChildNodes(i).Attributes.GetNamedItem("GameName").Value)
                g.GamePath = RootNode.ChildNodes(i).Attributes.GetNamedItem("GamePath").Value
                g.GameParams = RootNode.ChildNodes(i).Attributes.GetNamedItem("GameParams").Value
            Catch ex As Exception

            End Try
        Next
    End Sub

    ''' <summary>
    ''' Writes one element per game, named G plus its 1-based position, with name, path and
    ''' parameters, including games whose path is empty.
    ''' </summary>
    Public Sub SavePaths()
        Dim g As clsGame
        Dim i As Integer

        Dim xmlFiles As New XmlDocument
        Dim WriteNode As XmlElement
        Dim Node As XmlElement

        ' Set up this elemnt
        WriteNode = xmlFiles.CreateElement("GamePaths")

        For i = 1 To Games.Count
            g = Games.Item(i)
            Node = xmlFiles.CreateElement("G" & CStr(i))
            Node.Attributes.Append(CreateAttribute(xmlFiles, "GameName", g.GameName))
            Node.Attributes.Append(CreateAttribute(xmlFiles, "GamePath", g.GamePath))
            Node.Attributes.Append(CreateAttribute(xmlFiles, "GameParams", g.GameParams))


            WriteNode.AppendChild(Node)
        Next i

        xmlFiles.AppendChild(WriteNode)


        ' If the file exists, then first erase it ...
        If IO.File.Exists(Application.StartupPath & "\gamepaths.xml") Then IO.File.Delete(Application.StartupPath & "\gamepaths.xml")
        ' Since InitGames fills the list at startup, Games.Count is normally above zero and the
        ' file is rewritten.
        If Games.Count > 0 Then xmlFiles.Save(Application.StartupPath & "\gamepaths.xml")

    End Sub

#End Region

#Region "Misc"

    ''' <summary>
    ''' Builds the fixed game table. Each call passes a display name, a query port, an engine, a
    ''' second port (0 for most), a launch name and a flag. LoadPaths matches saved paths by the
    ''' display name, so renaming an entry here loses its saved path. StartGame picks extra
    ''' arguments by launch name.
    ''' </summary>
    Private Sub InitGames()

        ' Initialize the games
        Games.AddGame("America's Army: Ops", 1716, clsGame.EnumEngine.GameSpy, 0, "americasarmy", False)
        Games.AddGame("Alien vs. Predator 2", 27888, clsGame.EnumEngine.GameSpy, 0, "avp2", False)
        Games.AddGame("Call of Duty", 28960, clsGame.EnumEngine.Q3, 0, "cod", True)
        ' Same port, engine and launch name as the entry above; only the display name differs,
        ' which is enough to keep separate saved paths.
        Games.AddGame("Call of Duty: United Offensive", 28960, clsGame.EnumEngine.Q3, 0, "cod", True)
        Games.AddGame("Call of Duty 2", 28960, clsGame.EnumEngine.Q3, 0, "cod2", True)
        Games.AddGame("Half Life", 27015, clsGame.EnumEngine.HalfLife, 0, "halflife", True)
        Games.AddGame("Half-Life 2", 27015, clsGame.EnumEngine.Steam, 0, "hl2", True)
        Games.AddGame("Day Of Defeat: Source", 27015, clsGame.EnumEngine.Steam, 0, "dods", False)
        Games.AddGame("Counter-Strike", 27015, clsGame.EnumEngine.HalfLife, 0, "halflife", True)
        Games.AddGame("Counter-Strike: Source", 27015, clsGame.EnumEngine.Steam, 0, "css", True)
        Games.AddGame("Quake 2", 27910, clsGame.EnumEngine.Q2, 0, "quake2", True)
        Games.AddGame("Quake 3", 27960, clsGame.EnumEngine.Q3, 0, "quake3", True)
        Games.AddGame("Soldier of Fortune", 28910, clsGame.EnumEngine.Q2, 0, "sof", True)
        Games.AddGame("Soldier of Fortune 2", 20100, clsGame.EnumEngine.Q3, 0, "sof2", True)
        Games.AddGame("Unreal", 7777, clsGame.EnumEngine.GameSpy3, 0, "unreal", False)
        Games.AddGame("Unreal Tournament", 7777, clsGame.EnumEngine.GameSpy2, 0, "ut", False)
        Games.AddGame("Unreal Tournament 2003", 7777, clsGame.EnumEngine.GameSpy2, 0, "ut2003", False)
        Games.AddGame("Unreal Tournament 2004", 7777, clsGame.EnumEngine.GameSpy2, 0, "ut2004", False)
        Games.AddGame("Unreal II XMP", 7777, clsGame.EnumEngine.GameSpy2, 0, "unreal2", False)
        Games.AddGame("F.E.A.R.", 27888, clsGame.EnumEngine.GameSpy, 27888, "fear", False)
        Games.AddGame("Star Wars: Battlefront", 3658, clsGame.EnumEngine.GameSpy3, 3658, "swbf", False)
        Games.AddGame("RTCW", 27960, clsGame.EnumEngine.Q3, 0, "quake3", True)
        Games.AddGame("Wolfenstein: Enemy Territory", 27960, clsGame.EnumEngine.Q3, 0, "wolfet", True)
        Games.AddGame("Battlefield 1942", 14567, clsGame.EnumEngine.GameSpy, 23000, "bf1942", False)
        Games.AddGame("Battlefield: Vietnam", 15567, clsGame.EnumEngine.GameSpy3, 23000, "bfv", False)
        Games.AddGame("Battlefield 2", 16567, clsGame.EnumEngine.GameSpy4, 29900, "bf2", False)
        Games.AddGame("Serious Sam", 25600, clsGame.EnumEngine.GameSpy, 0, "serioussam", False)
        Games.AddGame("Serious Sam II", 25600, clsGame.EnumEngine.GameSpy, 0, "serioussam2", False)
        Games.AddGame("Jedi Knight II: JO", 28070, clsGame.EnumEngine.Q3, 0, "jk2", True)
        Games.AddGame("Jedi Knight III: JA", 29070, clsGame.EnumEngine.Q3, 0, "jk3", True)
        Games.AddGame("Star Trek: Elite Force", 27960, clsGame.EnumEngine.Q3, 0, "stef", True)
        Games.AddGame("Global Operations", 28672, clsGame.EnumEngine.GameSpy, 28672, "globalops", False)
        Games.AddGame("Vietcong", 5425, clsGame.EnumEngine.GameSpy, 15425, "vietcong", False)
        Games.AddGame("Vietcong 2", 5000, clsGame.EnumEngine.GameSpy4, 19966, "vietcong2", False)
        Games.AddGame("Postal 2: Share the Pain", 7777, clsGame.EnumEngine.GameSpy2, 0, "postal2", False)
        Games.AddGame("Devastation", 7777, clsGame.EnumEngine.GameSpy3, 0, "devastation", False)
        Games.AddGame("Halo", 2302, clsGame.EnumEngine.Halo, 0, "halo", False)
        Games.AddGame("Painkiller", 3455, clsGame.EnumEngine.Halo2, 0, "pk", False)
        Games.AddGame("Medal of Honor", 12203, clsGame.EnumEngine.MoH, 0, "mohaa", False)
        Games.AddGame("Medal of Honor: Pacific Assault", 12203, clsGame.EnumEngine.MoH, 0, "mohpa", False)
        Games.AddGame("Medal of Honor: Breakthrough", 12203, clsGame.EnumEngine.MoH, 0, "mohbt", False)
        Games.AddGame("Star Trek: Elite Force II", 29253, clsGame.EnumEngine.Q3, 0, "stef2", True)
        Games.AddGame("Raven Shield", 7777, clsGame.EnumEngine.RavenShield, 0, "ravenshield", False)
        Games.AddGame("Neverwinter Nights", 5121, clsGame.EnumEngine.NeverWinter, 0, "nwn", False)
        Games.AddGame("Deus Ex", 7790, clsGame.EnumEngine.GameSpy, 0, "deusex", False)
        Games.AddGame("No One Lives Forever", 27888, clsGame.EnumEngine.GameSpy, 0, "nolf", False)
        Games.AddGame("NOLF2: Contract J.A.C.K", 27888, clsGame.EnumEngine.GameSpy, 0, "jack", False)
        Games.AddGame("QuakeWorld", 27500, clsGame.EnumEngine.QW, 0, "qw", False)
        Games.AddGame("Far Cry", 49001, clsGame.EnumEngine.FarCry, 0, "farcry", False)
        Games.AddGame("TeamSpeak", 8767, clsGame.EnumEngine.TeamSpeak, 51234, "tspeak", False)
        Games.AddGame("Ventrilo", 3784, clsGame.EnumEngine.Vent, 0, "vent", False)
        Games.AddGame("Doom 3", 27666, clsGame.EnumEngine.Doom3, 0, "doom3", True)
        Games.AddGame("Quake 4", 28004, clsGame.EnumEngine.Q4, 0, "quake4", True)
        Games.AddGame("Counter Strike 1.6 Steam", 27015, clsGame.EnumEngine.Steam, 0, "cs16s", True)
    End Sub

    ''' <summary>
    ''' Removes each control character together with the one character after it; with "^" as
    ''' control, "^1Pl^2ayer" gives "Player".
    ''' </summary>
    Public Function StripCodes(ByVal s As String, Optional ByVal control As String = "^") As String
        Dim i As Integer
        Dim strOutput As New System.Text.StringBuilder

        For i = 1 To Len(s)
            ' Mid returns one character, so a control string longer than one character never
            ' matches and the input comes back unchanged.
            If Mid(s, i, 1).Equals(control) Then
                ' Bumping i here and again at Next skips both the control character and the
                ' character after it; a control character at the very end just ends the loop.
                i = i + 1
            Else
                strOutput.Append(Mid(s, i, 1))
            End If
        Next i

        StripCodes = strOutput.ToString

    End Function

    Public Function StripLow(ByVal s As String) As String
        Dim i As Integer
        Dim strTemp As New System.Text.StringBuilder

        For i = 1 To Len(s)
            ' Drops characters with codes below 32, such as tab, carriage return, line feed and
            ' NUL; everything from space upward, non-ASCII included, is kept.
            If AscW(Mid(s, i, 1)) >= 32 Then strTemp.Append(Mid(s, i, 1))
        Next

        StripLow = strTemp.ToString

    End Function

    ''' <summary>
    ''' Returns the text up to and including the last backslash, so "C:\Games\x.exe" gives
    ''' "C:\Games\"; without a backslash the function returns Nothing.
    ''' </summary>
    Public Function GetPath(ByVal s As String) As String
        ' Find the last "\"
        Dim m As Integer
        m = InStrRev(s, "\")
        If m > 0 Then
            GetPath = Mid(s, 1, m)
        End If
    End Function

    Public Function StripSlash(ByVal s As String) As String
        If s.EndsWith("\") Then
            ' Only one trailing backslash is removed: "C:\a\\" becomes "C:\a\".
            StripSlash = Mid(s, 1, Len(s) - 1)
        Else
            StripSlash = s
        End If
    End Function

    ''' <summary>
    ''' Like GetPath but drops the final backslash: "C:\Games\x.exe" gives "C:\Games" and "C:\x.exe"
    ''' gives "C:"; StartGame uses it as the working directory.
    ''' </summary>
    Private Function GetDir(ByVal s As String) As String
        ' Find the last \
        Dim m As Integer
        m = InStrRev(s, "\")
        If m > 0 Then
            GetDir = Mid(s, 1, m - 1)
        End If
    End Function

    ''' <summary>
    ''' The attribute is owned by doc but not yet attached to any node.
    ''' </summary>
    Public Function CreateAttribute(ByVal doc As XmlDocument, ByVal s As String, ByVal value As String) As XmlAttribute
        Dim a As XmlAttribute = doc.CreateAttribute(s)
        a.Value = value
        Return a
    End Function

#End Region

    ''' <summary>
    ''' Returns the first friend, in list order, whose name matches the player name after codes are
    ''' stripped; Nothing input or no match gives Nothing.
    ''' </summary>
    Public Function IsFriend(ByVal s As String) As clsFriend
        If s Is Nothing Then Exit Function

        ' Only the player name is stripped, and a stripped name contains no "^", so a friend name
        ' containing "^" can never match.
        s = StripCodes(s)

        Dim i As Integer
        Dim f As clsFriend

        For i = 1 To Settings.Friends.Count
            f = CType(Settings.Friends(i), clsFriend)
            If f.CaseSensitive = True Then
                If f.PartialMatch Then
                    ' InStr returns a 1-based position or 0; an empty FriendName gives 1 for any
                    ' non-empty player name, so a partial-match friend with no name matches
                    ' everyone.
                    If InStr(s, f.FriendName) > 0 Then
                        Return f
                    End If
                Else
                    If s.Equals(f.FriendName) Then
                        Return f
                    End If
                End If
            Else
                If f.PartialMatch Then
                    ' Case-insensitive checks lower both sides with the current culture; "^1Bob^7"
                    ' strips to "Bob", which matches a partial friend "bo" but not a
                    ' case-sensitive exact friend "bob".
                    If InStr(s.ToLower, f.FriendName.ToLower) > 0 Then
                        Return f
                    End If
                Else
                    If s.ToLower.Equals(f.FriendName.ToLower) Then
                        Return f
                    End If
                End If
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Returns the first favorite map entry for the server's game whose map text matches the
    ''' server's current map under the entry's case and partial-match flags.
    ''' </summary>
    Public Function FavoriteMap(ByVal s As clsServer) As clsMap
        ' An empty or Nothing map returns Nothing at once, because VB string equality treats
        ' Nothing as "".
        If s.Map = "" Then
            Return Nothing
        End If

        Dim i As Integer
        Dim f As clsMap

        For i = 1 To Settings.FavMaps.Count
            f = CType(Settings.FavMaps(i), clsMap)

            ' The game test is an exact, case-sensitive comparison with the game's display name,
            ' whatever the entry's CaseSensitive flag says.
            If f.Game.Equals(s.Game.GameName) Then
                If f.CaseSensitive = True Then
                    If f.PartialMatch Then
                        If InStr(s.Map, f.Map) > 0 Then
                            Return f
                        End If
                    Else
                        If s.Map.Equals(f.Map) Then
                            Return f
                        End If
                    End If
                Else
                    If f.PartialMatch Then
                        If InStr(s.Map.ToLower, f.Map.ToLower) > 0 Then
                            Return f
                        End If
                    Else
                        If s.Map.ToLower.Equals(f.Map.ToLower) Then
                            Return f
                        End If
                    End If
                End If
            End If

        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' True for any fullscreen foreground window, not just one started by StartGame.
    ''' </summary>
    Public Function GameRunning() As Boolean
        Return FullscreenWindowExists()
    End Function

    ''' <summary>
    ''' Launches the server's game with a command line built from the game's parameters, optional
    ''' per-server startup text and engine-specific connect arguments.
    ''' </summary>
    Public Sub StartGame(ByVal s As clsServer)
        ' An unset path shows a message and returns before the join queue is touched.
        If Len(s.Game.GamePath) = 0 Then
            MsgBox("The location to " & s.Game.GameName & " is not configured!", MsgBoxStyle.Exclamation)
            Exit Sub
        End If

        ' Before starting the game, check the queue. It's our first time joining this server
        If JoinQueue.ContainsKey(s.ServerID) Then
            ' Play sound to indicate the launching of the application
            With CType(Settings.Sounds.Item("Auto Game Launch"), clsSound)
                ' The sound is handed to the player's queue rather than played here, so launching
                ' does not wait for it.
                If .Enable Then
                    Sounds.QueueSound(.Path)
                End If
            End With
        End If

        ' Clear the queue
        JoinQueue.Clear()

        ' xArg starts as Nothing, which & treats as empty, so the argument string begins with a
        ' space.
        Dim xArg As String
        ' This argument can be typed in from the command line
        If s.OverrideParameters Then
            ' With OverrideParameters set, the server's CustomGameStartup is left out and only the
            ' game's parameters are used.
            xArg = xArg & " " & s.Game.GameParams & " "
        Else
            xArg = xArg & " " & s.Game.GameParams & " " & s.CustomGameStartup & " "
        End If

        Dim gp As New Process

        Select Case s.Game.Engine
            Case clsGame.EnumEngine.Source, clsGame.EnumEngine.Steam
                Select Case s.Game.LaunchName
                    Case "css"
                        xArg = xArg & " -applaunch 240 +connect " & s.ServerID
                    Case "hl2"
                        xArg = xArg & " -applaunch 320 +connect " & s.ServerID
                    Case "dods"
                        xArg = xArg & " -applaunch 30 +connect " & s.ServerID
                    Case Else
                        xArg = xArg & " +connect " & s.ServerID
                End Select
            Case clsGame.EnumEngine.GameSpy, clsGame.EnumEngine.GameSpy2, clsGame.EnumEngine.GameSpy3, clsGame.EnumEngine.GameSpy4

                Select Case s.Game.LaunchName
                    Case "bf1942", "bfv"
                        xArg = xArg & " +restart 1 +joinServer " & s.ServerID
                    Case "bf2"
                        ' BF2
                        ' Command line: "BF2.exe" +restart 1 +joinServer <address> +port <port>
                        xArg = xArg & " +joinServer " & s.Address & " +port " & s.GamePort
                    Case "vietcong2"
                        xArg = xArg & " +join " & s.Address & " " & s.GamePort
                    Case Else
                        ' The ServerID is appended with no switch, relying on the space left after
                        ' the parameters.
                        xArg = xArg & s.ServerID
                End Select

            ' Nothing is appended, so the program starts with only the parameters.
            Case clsGame.EnumEngine.Vent

            Case clsGame.EnumEngine.TeamSpeak
                ' ServerID is followed by "/nickname=...?loginname=...?password=...?channel=...?",
                ' each value taken from TeamSpeakInfo as is.
                xArg = xArg & " " & s.ServerID & "/nickname=" & s.TeamSpeakInfo.NickName & "?loginname=" & s.TeamSpeakInfo.Login & "?password=" & s.TeamSpeakInfo.Password & "?channel=" & s.TeamSpeakInfo.Channel & "?"

            Case Else
                xArg = xArg & " +connect " & s.ServerID
        End Select

        ' Set the file name
        gp.StartInfo.FileName = s.Game.GamePath

        ' Set the arguments
        gp.StartInfo.Arguments = xArg

        ' Set the working directory
        gp.StartInfo.WorkingDirectory = GetDir(s.Game.GamePath)

        Try

            ' By this point the queue is cleared and the sound is queued, so a failed start undoes
            ' neither. The user sees a generic message, and the exception details are dropped.
            gp.Start()

        Catch ex As Exception
            MsgBox("Error while attempting to start the application", MsgBoxStyle.Exclamation)
        End Try


    End Sub

    ''' <summary>
    ''' A full server is one whose Players is at or above MaxPlayers, so a MaxPlayers of 0 counts as
    ''' full. For a full server the auto-join dialog decides: Ignore launches anyway, OK queues the
    ''' server under its ServerID, and any other result does nothing. A server with room launches at
    ''' once.
    ''' </summary>
    Public Sub JoinGame(ByVal s As clsServer)
        ' If the server is full, add the server to the queue
        If s.Players >= s.MaxPlayers Then
            Dim f As frmAutoJoin = New frmAutoJoin
            Dim xResult As DialogResult

            xResult = f.ShowDialog

            If xResult = DialogResult.Ignore Then
                ' StartGame clears the whole JoinQueue, so launching one server this way drops any
                ' others that were queued.
                StartGame(s)
            ElseIf xResult = DialogResult.OK Then
                ' The check keeps a queued server from being added twice, since Hashtable.Add
                ' throws on a duplicate key.
                If Not JoinQueue.ContainsKey(s.ServerID) Then
                    JoinQueue.Add(s.ServerID, s)
                End If
            End If

            f.Close()
            f = Nothing

        Else ' Else, start the game
            StartGame(s)
        End If
    End Sub

    ''' <summary>
    ''' Sends one plain-text message per address in EmailTo, split on ";", with the given subject
    ''' and body; send failures are ignored.
    ''' </summary>
    Public Sub EmailNotify(ByVal server As clsServer, ByVal Subject As String, ByVal Body As String)
        Dim i As Integer

        Dim mail As MailMessage ' email object
        ' Split on an empty EmailTo returns one empty string, and a trailing ";" adds an empty
        ' last entry, so a message is still attempted for each of those.
        Dim ToArray() As String = Split(Settings.EmailTo, ";")

        If Settings.EmailEnable Then
            For i = 0 To ToArray.Length - 1
                ' Setup some headers
                mail = New MailMessage
                ' SmtpServer is a shared setting, set again before every send.
                SmtpMail.SmtpServer = Settings.EmailSMTP
                mail.From = "notify@traymonitor.example"
                mail.To = ToArray(i)
                mail.Subject = Subject
                mail.Body = Body
                mail.BodyFormat = MailFormat.Text


                Try
                    SmtpMail.Send(mail)
                Catch ex As Exception

                End Try

                mail = Nothing
            Next
        End If

    End Sub

    ''' <summary>
    ''' Sends a timeout message about one server once it has timed out often enough and the repeat
    ''' setting allows it; LastNotify records the last successful send.
    ''' </summary>
    Public Sub EmailUpdate(ByVal server As clsServer)
        ' Past this switch, TimedOut must reach EmailTimeouts: with the default of 2, a server at
        ' one timeout gets nothing and one at two or more passes; a non-numeric EmailTimeouts
        ' makes CInt throw.
        If Settings.EmailEnable Then
            ' Make sure the server has timed out enough times to receive an email
            If server.TimedOut >= CInt(Settings.EmailTimeouts) Then
                Dim mail As MailMessage ' email object
                ' Check the send frequency ...
                If IsDate(server.LastNotify) Then

                    ' LastNotify holds the text of the last successful send time and is empty
                    ' until then. When it parses as a date, the repeat setting decides. Otherwise,
                    ' any non-empty text stops the send.
                    Select Case Settings.EmailRepeat
                        Case "30 Minutes"
                            ' The wait is measured from LastNotify to now; under "1 Hour", a send
                            ' at 10:00 followed by a call at 10:45 exits, while a call at 11:00
                            ' sends.
                            If DateDiff(DateInterval.Minute, CDate(server.LastNotify), Now) < 30 Then Exit Sub
                        Case "1 Hour"
                            If DateDiff(DateInterval.Hour, CDate(server.LastNotify), Now) < 1 Then Exit Sub
                        Case "2 Hours"
                            If DateDiff(DateInterval.Hour, CDate(server.LastNotify), Now) < 2 Then Exit Sub
                        Case "6 Hours"
                            If DateDiff(DateInterval.Hour, CDate(server.LastNotify), Now) < 6 Then Exit Sub
                        Case "12 Hours"
                            If DateDiff(DateInterval.Hour, CDate(server.LastNotify), Now) < 12 Then Exit Sub
                        Case "24 Hours"
                            If DateDiff(DateInterval.Hour, CDate(server.LastNotify), Now) < 24 Then Exit Sub
                        Case Else
                            ' Any other setting, "Send only once" included, stops here once a send
                            ' time exists, so those servers get a single message.
                            Exit Sub
                    End Select
                Else
                    ' This server has already sent an email. According to the settings, Settings.EmailRepeat = Send only once, so do not resend the email
                    If Len(server.LastNotify) > 0 Then Exit Sub
                End If


                ' Setup some headers
                mail = New MailMessage
                SmtpMail.SmtpServer = Settings.EmailSMTP
                mail.From = "notify@traymonitor.example"
                ' The whole EmailTo text goes into one To field here, unlike EmailNotify, which
                ' sends separately to each address.
                mail.To = Settings.EmailTo

                ' A server's own message replaces the generated body entirely.
                If Len(server.EmailMessage) > 0 Then
                    mail.Body = server.EmailMessage
                Else
                    mail.Body = mail.Body & "Server  : " & server.ServerID & vbNewLine
                    mail.Body = mail.Body & "Game    : " & server.GameName & vbNewLine
                    mail.Body = mail.Body & "Timeouts: " & server.TimedOut & vbNewLine & vbNewLine
                    mail.Body = mail.Body & "The server has not responded to queries!" & vbNewLine & vbNewLine & "Do not reply, this is an automated message."
                End If

                ' Check to see if a server name has been entered ...
                If Len(server.ServerName) > 0 Then
                    ' The subject names the server by ServerName when set, otherwise by ServerID.
                    mail.Subject = "BelneTo: " & server.ServerName & " has timed out!"
                Else
                    mail.Subject = "BelneTo: " & server.ServerID & " has timed out!"
                End If

                mail.BodyFormat = MailFormat.Text

                Try

                    ' LastNotify is written only after Send returns, so a failed send leaves it
                    ' unchanged and the next call tries again.
                    SmtpMail.Send(mail)

                    ' Log when this notification was last sent
                    server.LastNotify = Now.ToString

                Catch ex As Exception
                    ' The failure is logged against the server.
                    AppendLog("Error sending email about timeout! " & ex.ToString, server)

                End Try

            End If
        End If

    End Sub

#Region "Encoding"

    Public Function EncodeString(ByVal s As String) As Byte()
        ' Encoding.Default is the system's ANSI code page on the .NET Framework, so characters
        ' outside it do not survive a round trip through DecodeString.
        Return Encoding.Default.GetBytes(s)
    End Function

    Public Function DecodeString(ByVal b() As Byte) As String
        Return Encoding.Default.GetString(b)
    End Function

#End Region

    ''' <summary>
    ''' Holds ARGB colours as integers; LoadSettings fills one copy under Settings.Icon and one
    ''' under Settings.MainColors.
    ''' </summary>
    Public Structure IconColors
        Dim Normal As Integer
        Dim Offline As Integer
        Dim Friends As Integer
        Dim Background As Integer
    End Structure

    Public Enum QueryUnloadModes
        SystemShutdown = 0
        TaskManager = 1
        MenuClose = 2
        CodeCall = 3
        Unknown = 4
    End Enum

    ''' <summary>
    ''' Guesses why a form is closing by reading method names at fixed depths of the current call
    ''' stack. The result depends on exactly how many frames sit between the close and this call.
    ''' Adding or removing a wrapper method around the call shifts the frames and changes the
    ''' answer.
    ''' </summary>
    Public Function QueryUnloadMode() As QueryUnloadModes
        ' To fix the co-ordinate system bug, have to allow system shutdowns to pass through
        ' This will prevent Windows from hanging at shutdown
        ' It could be possible to prevent other shutdown requests by checking the stack,
        ' searching for WmSysCommand versus WmQueryEndSession
        Dim st As New System.Diagnostics.StackTrace(True)
        ' A stack deeper than 15 frames whose 16th frame, index 15, is not WmSysCommand is
        ' reported as a system shutdown.
        If st.FrameCount > 15 Then
            If st.GetFrame(15).GetMethod.Name <> "WmSysCommand" Then
                ' When shutting down the system, this is what the stack looks like
                ' Win32Helpers.StopWindows -> SendMessage -> User32!SendMessageTimeout -> CallWindowProc ->  MainModule.WndProc -> MainModule.WmQueryEndSession
                Return QueryUnloadModes.SystemShutdown
            End If
        End If

        ' On Windows XP, windows will now call UnloadMode.TaskManager when using the Task Manager.
        ' If this is the case, then check the stack
        ' Frame 8 names the message call that led to the close. Only the three names below are
        ' recognised; any other name yields Unknown.
        Dim stackText As String = st.GetFrame(8).GetMethod.Name

        ' QueryUnloadMode.CodeCall = .Unload() or .Close() used (.Close likely implicity calls .Unload()
        If stackText = "SendMessage" Then
            Return QueryUnloadModes.CodeCall
        ElseIf stackText = "CallWindowProc" Then
            Return QueryUnloadModes.MenuClose
        ElseIf stackText = "DispatchMessageW" Then
            Return QueryUnloadModes.TaskManager
        Else
            Return QueryUnloadModes.Unknown
        End If

    End Function


    ''' <summary>
    ''' A structure held in the module field Settings. Assignments such as Settings.Logging = ...
    ''' change the field in place. Copying Settings to a local copies its value fields, while the
    ''' collections inside stay shared.
    ''' </summary>
    Public Structure SetType
        Dim Logging As Boolean
        Dim LogFile As String
        Dim LogCounts As Boolean
        Dim MainTray As Boolean
        Dim EncryptRcon As Boolean
        Dim Refresh As Integer
        Dim AutoRefresh As Integer
        Dim Friends As Collection
        Dim FavMaps As Collection
        ''' <summary>
        ''' Must be created before the first AppendLog call, which Main does before loading
        ''' anything.
        ''' </summary>
        Dim MsgHistory As Microsoft.VisualBasic.Collection
        Dim AllTray As Boolean
        Dim NotifyMap As Integer
        Dim NotifyServer As Integer
        Dim NotifyFriend As Integer
        Dim NotifyActive As Integer
        Dim VisType As Integer
        Dim DisableQuery As Boolean
        Dim NotifyEmail As Boolean
        Dim VerNotify As Boolean
        Dim Sounds As Microsoft.VisualBasic.Collection
        Dim FriendColor As Integer
        Dim Icon As IconColors
        Dim MainColors As IconColors
        Dim TransparentIcons As Boolean
        Dim Ventrilo As String
        ''' <summary>
        ''' Kept as text and converted to a number in EmailUpdate.
        ''' </summary>
        Dim EmailTimeouts As String
        Dim EmailPort As Integer
        Dim EmailSMTP As String
        Dim EmailTo As String
        Dim EmailEnable As Boolean
        Dim EmailRepeat As String
        Dim QueryTimeout As Integer
        Dim QueryRetry As Integer
    End Structure

    ''' <summary>
    ''' Appends Info to the file at Path using a free VB file number; Print adds no line break, and
    ''' open or write errors are ignored.
    ''' </summary>
    Public Sub WriteToLog(ByVal Path As String, ByVal Info As String)
        Dim x As Integer

        x = FreeFile()

        ' Write the dump info
        Try
            FileOpen(x, Path, OpenMode.Append, OpenAccess.Write)
            Print(x, Info)
            FileClose(x)
        Catch ex As Exception

        End Try

    End Sub

End Module
