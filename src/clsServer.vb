' Represents one monitored game server. It joins saved settings (game, address, ports, alert,
' logging, icon and colour options, TeamSpeak details, value-monitor rules) with live query
' results (ping, player counts, map, name, last refresh, timeout count, player and friend lists)
' and links to the UI. GetData writes only the settings into an element, adding one PARAM child
' per MonitoredValue, and SetData reads them back. Live results and the UI links are never saved.
' Assigning GameName also looks up the matching game, and ServerID (address plus game port) is the
' key clsServers uses to store the server.
Option Strict Off
Option Explicit On
Imports System.Xml

Public NotInheritable Class clsServer
    'Private Variables
    Private qLog As New Collection
    Private colPlayerList As New Collection
    Private colFriendlist As New Collection
    ''' <summary>
    ''' Exposed through SettingList. It is not saved and stays Nothing until a caller assigns it.
    ''' </summary>
    Private sSettingList() As String
    ''' <summary>
    ''' Has no setter of its own and is filled only when GameName is assigned.
    ''' </summary>
    Private cgame As clsGame
    Private sGameName As String
    Private sAddress As String
    Private lQueryPort As Integer
    Private lGamePort As Integer
    Private sShortMemo As String
    Private sCustomGameStartup As String
    Private bParametersOverride As Boolean
    Private bLoadToTray As Boolean
    Private bManualRefresh As Boolean
    Private bNoEmail As Boolean
    Private bNoAlert As Boolean
    Private sEmailMessage As String
    Private lNormalIcon As Integer
    Private lFriendIcon As Integer
    Private lOfflineIcon As Integer
    Private lBackground As Integer
    Private bUseCustCol As Boolean
    Private lPing As Integer
    Private lPlayers As Integer
    Private lMaxPlayers As Integer
    Private sMap As String
    Private dLastRefresh As Date
    Private sServerName As String
    ''' <summary>
    ''' Starts at -1 rather than the Integer default 0. GetData does not save it, so every loaded
    ''' server starts at -1 again.
    ''' </summary>
    Private lTimedOut As Integer = -1
    Private lFriends As Integer
    ''' <summary>
    ''' Only kept in memory. GetData and SetData ignore it.
    ''' </summary>
    Private sLastNotify As String
    Private bNoFileLog As Boolean
    Private bNoBots As Boolean
    ''' <summary>
    ''' Written to and read from the VentPass attribute as plain text.
    ''' </summary>
    Private sVentPass As String
    Private bUseColorMain As Boolean
    Private bTransparentIcon As Boolean
    Private bLogDetails As Boolean
    Private sLogFile As String
    Private bLogPlayers As Boolean
    ''' <summary>
    ''' A structure, so the TeamSpeakInfo getter hands out a copy. Changing a field on that copy
    ''' leaves this server unchanged: assign a whole structure through the setter, or write to this
    ''' field from inside the class, as SetData does.
    ''' </summary>
    Private tTeamSpeakInfo As TeamSpeakInfoStruct = New TeamSpeakInfoStruct
    ''' <summary>
    ''' Holds MonitoredValue items only, because GetData casts every item to that type.
    ''' </summary>
    Private colValueMonitor As New Collection


    ''' <summary>
    ''' These four public links to forms, the protocol handler and the list row are set from outside
    ''' and are never saved.
    ''' </summary>
    Public RForm As Form
    Public ServerDetails As frmServerDetails
    Public ServerProtocol As GameProtocol
    Public LItem As ListViewItem

    Property OverrideParameters() As Boolean
        Get
            Return bParametersOverride
        End Get
        Set(ByVal Value As Boolean)
            bParametersOverride = Value
        End Set
    End Property
    Property TeamSpeakInfo() As TeamSpeakInfoStruct
        Get
            Return tTeamSpeakInfo
        End Get
        Set(ByVal Value As TeamSpeakInfoStruct)
            tTeamSpeakInfo = Value
        End Set
    End Property
    ''' <summary>
    ''' Replacing the collection through this setter is allowed, but every item must still be a
    ''' MonitoredValue, or GetData fails on its cast.
    ''' </summary>
    Property ValueMonitor() As Collection
        Get
            Return colValueMonitor
        End Get
        Set(ByVal Value As Collection)
            colValueMonitor = Value
        End Set
    End Property
    Property LogPlayers() As Boolean
        Get
            Return bLogPlayers
        End Get
        Set(ByVal Value As Boolean)
            bLogPlayers = Value
        End Set
    End Property
    Property LogFile() As String
        Get
            Return sLogFile
        End Get
        Set(ByVal Value As String)
            sLogFile = Value
        End Set
    End Property
    Property TransparentIcon() As Boolean
        Get
            Return bTransparentIcon
        End Get
        Set(ByVal Value As Boolean)
            bTransparentIcon = Value
        End Set
    End Property
    Property LogDetails() As Boolean
        Get
            Return bLogDetails
        End Get
        Set(ByVal Value As Boolean)
            bLogDetails = Value
        End Set
    End Property
    Property UseColorMain() As Boolean
        Get
            Return bUseColorMain
        End Get
        Set(ByVal Value As Boolean)
            bUseColorMain = Value
        End Set
    End Property
    Property VentPass() As String
        Get
            Return sVentPass
        End Get
        Set(ByVal Value As String)
            sVentPass = Value
        End Set
    End Property
    Property UseCustomColors() As Boolean
        Get
            Return bUseCustCol
        End Get
        Set(ByVal Value As Boolean)
            bUseCustCol = Value
        End Set
    End Property
    Property LastNotify() As String
        Get
            Return sLastNotify
        End Get
        Set(ByVal Value As String)
            sLastNotify = Value
        End Set
    End Property
    Property Log() As Collection
        Get
            Return qLog
        End Get
        Set(ByVal Value As Collection)
            qLog = Value
        End Set
    End Property
    Property TimedOut() As Integer
        Get
            Return lTimedOut
        End Get
        Set(ByVal Value As Integer)
            lTimedOut = Value
        End Set
    End Property
    Property PlayerList() As Collection
        Get
            Return colPlayerList
        End Get
        Set(ByVal Value As Collection)
            colPlayerList = Value
        End Set
    End Property
    Property FriendList() As Collection
        Get
            Return colFriendlist
        End Get
        Set(ByVal Value As Collection)
            colFriendlist = Value
        End Set
    End Property
    Property Friends() As Integer
        Get
            Return lFriends
        End Get
        Set(ByVal Value As Integer)
            lFriends = Value
        End Set
    End Property
    Property SettingList() As String()
        Get
            Return sSettingList
        End Get
        Set(ByVal Value As String())
            sSettingList = Value
        End Set
    End Property
    ReadOnly Property [Game]() As clsGame
        Get
            Return cgame
        End Get
    End Property
    ReadOnly Property [ServerID]() As String
        Get
            Return sAddress & ":" & lGamePort
        End Get
    End Property
    Property [GameName]() As String
        Get
            Return sGameName
        End Get
        Set(ByVal Value As String)
            sGameName = Value
            ' The game is looked up by the same name, so Game only matches GameName after this
            ' setter has run. SetData assigns GameName first.
            cgame = Games.Item(Value)
        End Set
    End Property
    Property [Address]() As String
        Get
            Return sAddress
        End Get
        Set(ByVal Value As String)
            sAddress = Value
        End Set
    End Property
    Property [QueryPort]() As Integer
        Get
            Return lQueryPort
        End Get
        Set(ByVal Value As Integer)
            lQueryPort = Value
        End Set
    End Property
    Property [GamePort]() As Integer
        Get
            Return lGamePort
        End Get
        Set(ByVal Value As Integer)
            lGamePort = Value
        End Set
    End Property
    Property [ShortMemo]() As String
        Get
            Return sShortMemo
        End Get
        Set(ByVal Value As String)
            sShortMemo = Value
        End Set
    End Property
    Property [CustomGameStartup]() As String
        Get
            Return sCustomGameStartup
        End Get
        Set(ByVal Value As String)
            sCustomGameStartup = Value
        End Set
    End Property
    Property [LoadToTray]() As Boolean
        Get
            Return bLoadToTray
        End Get
        Set(ByVal Value As Boolean)
            bLoadToTray = Value
        End Set
    End Property
    Property [ManualRefresh]() As Boolean
        Get
            Return bManualRefresh
        End Get
        Set(ByVal Value As Boolean)
            bManualRefresh = Value
        End Set
    End Property
    Property [NoEmail]() As Boolean
        Get
            Return bNoEmail
        End Get
        Set(ByVal Value As Boolean)
            bNoEmail = Value
        End Set
    End Property
    Property [NoAlert]() As Boolean
        Get
            Return bNoAlert
        End Get
        Set(ByVal Value As Boolean)
            bNoAlert = Value
        End Set
    End Property
    Property [EmailMessage]() As String
        Get
            Return sEmailMessage
        End Get
        Set(ByVal Value As String)
            sEmailMessage = Value
        End Set
    End Property
    Property [NormalIcon]() As Integer
        Get
            Return lNormalIcon
        End Get
        Set(ByVal Value As Integer)
            lNormalIcon = Value
        End Set
    End Property
    Property [FriendIcon]() As Integer
        Get
            Return lFriendIcon
        End Get
        Set(ByVal Value As Integer)
            lFriendIcon = Value
        End Set
    End Property
    Property [OfflineIcon]() As Integer
        Get
            Return lOfflineIcon
        End Get
        Set(ByVal Value As Integer)
            lOfflineIcon = Value
        End Set
    End Property
    Property [BackgroundIcon]() As Integer
        Get
            Return lBackground
        End Get
        Set(ByVal Value As Integer)
            lBackground = Value
        End Set
    End Property
    Property [NoFileLog]() As Boolean
        Get
            Return bNoFileLog
        End Get
        Set(ByVal Value As Boolean)
            bNoFileLog = Value
        End Set
    End Property
    Property [NoBots]() As Boolean
        Get
            Return bNoBots
        End Get
        Set(ByVal Value As Boolean)
            bNoBots = Value
        End Set
    End Property
    Property [Ping]() As Integer
        Get
            Return lPing
        End Get
        Set(ByVal Value As Integer)
            lPing = Value
        End Set
    End Property
    ''' <summary>
    ''' Built from Players and MaxPlayers. For example, 12 players of 16 gives "12/16".
    ''' </summary>
    ReadOnly Property [PlayersString]() As String
        Get
            Return CStr(Players) & "/" & CStr(MaxPlayers)
        End Get
    End Property
    Property [Players]() As Integer
        Get
            Return lPlayers
        End Get
        Set(ByVal Value As Integer)
            lPlayers = Value
        End Set
    End Property
    Property [MaxPlayers]() As Integer
        Get
            Return lMaxPlayers
        End Get
        Set(ByVal Value As Integer)
            lMaxPlayers = Value
        End Set
    End Property
    Property [Map]() As String
        Get
            Return sMap
        End Get
        Set(ByVal Value As String)
            sMap = Value
        End Set
    End Property
    Property [LastRefresh]() As DateTime
        Get
            Return dLastRefresh
        End Get
        Set(ByVal Value As DateTime)
            dLastRefresh = Value
        End Set
    End Property
    Property [ServerName]() As String
        Get
            Return sServerName
        End Get
        Set(ByVal Value As String)
            sServerName = Value
        End Set
    End Property

    'Save
    Public Function GetData(ByVal doc As XmlDocument, ByVal id As Integer) As XmlElement
        ' The element name carries the index, for example id 3 gives "S3". clsServers.Save passes
        ' 1-based positions, while loading walks the child elements in order and does not read
        ' their names.
        Dim e As XmlElement = doc.CreateElement("S" & id)

        XMLAssist.XMLSetAttributeValue(e, "GameName", GameName)
        XMLAssist.XMLSetAttributeValue(e, "Address", Address)
        XMLAssist.XMLSetAttributeValue(e, "QueryPort", QueryPort)
        XMLAssist.XMLSetAttributeValue(e, "GamePort", GamePort)
        XMLAssist.XMLSetAttributeValue(e, "ShortMemo", ShortMemo)
        XMLAssist.XMLSetAttributeValue(e, "CustomGameStartup", CustomGameStartup)
        XMLAssist.XMLSetAttributeValue(e, "LoadToTray", LoadToTray)
        XMLAssist.XMLSetAttributeValue(e, "ManualRefresh", ManualRefresh)
        XMLAssist.XMLSetAttributeValue(e, "NoEmail", NoEmail)
        XMLAssist.XMLSetAttributeValue(e, "NoAlert", NoAlert)
        XMLAssist.XMLSetAttributeValue(e, "EmailMessage", EmailMessage)
        XMLAssist.XMLSetAttributeValue(e, "NormalIcon", NormalIcon)
        XMLAssist.XMLSetAttributeValue(e, "NoFileLog", NoFileLog)
        XMLAssist.XMLSetAttributeValue(e, "FriendIcon", FriendIcon)
        XMLAssist.XMLSetAttributeValue(e, "OfflineIcon", OfflineIcon)
        XMLAssist.XMLSetAttributeValue(e, "BackgroundIcon", BackgroundIcon)
        XMLAssist.XMLSetAttributeValue(e, "UseCustomColors", UseCustomColors)
        XMLAssist.XMLSetAttributeValue(e, "VentPass", VentPass)
        XMLAssist.XMLSetAttributeValue(e, "UseColorMain", UseColorMain)
        XMLAssist.XMLSetAttributeValue(e, "NoBots", NoBots)
        XMLAssist.XMLSetAttributeValue(e, "TransparentIcon", TransparentIcon)
        XMLAssist.XMLSetAttributeValue(e, "LogDetails", LogDetails)
        XMLAssist.XMLSetAttributeValue(e, "LogFile", LogFile)
        XMLAssist.XMLSetAttributeValue(e, "LogPlayers", LogPlayers)
        ' The TeamSpeak fields use short names (TSLogin, TSPass, TSNick, TSChan), and SetData
        ' reads the same names back.
        XMLAssist.XMLSetAttributeValue(e, "TSLogin", TeamSpeakInfo.Login)
        XMLAssist.XMLSetAttributeValue(e, "TSPass", TeamSpeakInfo.Password)
        XMLAssist.XMLSetAttributeValue(e, "TSNick", TeamSpeakInfo.NickName)
        XMLAssist.XMLSetAttributeValue(e, "TSChan", TeamSpeakInfo.Channel)
        ' Writes the field directly; this matches the OverrideParameters property, which just
        ' returns it.
        XMLAssist.XMLSetAttributeValue(e, "OverrideParameters", bParametersOverride)


        ' VB Collection positions start at 1, hence 1 To Count. Each rule adds one PARAM child, in
        ' the order the rules are stored.
        For n As Integer = 1 To colValueMonitor.Count
            e.AppendChild(CType(colValueMonitor.Item(n), MonitoredValue).GetData(doc))
        Next
        Return e
    End Function
    'Load
    Public Sub SetData(ByVal data As XmlElement)
        ' Assigning GameName here, not the field, also runs the game lookup that sets Game.
        GameName = XMLAssist.XMLGetAttributeText(data, "GameName", "")
        Address = XMLAssist.XMLGetAttributeText(data, "Address", "")
        ShortMemo = XMLAssist.XMLGetAttributeText(data, "ShortMemo", "")
        CustomGameStartup = XMLAssist.XMLGetAttributeText(data, "CustomGameStartup", "")
        EmailMessage = XMLAssist.XMLGetAttributeText(data, "EmailMessage", "")
        QueryPort = XMLAssist.XMLGetAttributeAsInteger(data, "QueryPort")
        GamePort = XMLAssist.XMLGetAttributeAsInteger(data, "GamePort")
        NormalIcon = XMLAssist.XMLGetAttributeAsInteger(data, "NormalIcon")
        FriendIcon = XMLAssist.XMLGetAttributeAsInteger(data, "FriendIcon")
        OfflineIcon = XMLAssist.XMLGetAttributeAsInteger(data, "OfflineIcon")
        BackgroundIcon = XMLAssist.XMLGetAttributeAsInteger(data, "BackgroundIcon")
        LoadToTray = XMLAssist.XMLGetAttributeAsBoolean(data, "LoadToTray")
        ManualRefresh = XMLAssist.XMLGetAttributeAsBoolean(data, "ManualRefresh")
        NoEmail = XMLAssist.XMLGetAttributeAsBoolean(data, "NoEmail")
        NoAlert = XMLAssist.XMLGetAttributeAsBoolean(data, "NoAlert")
        UseCustomColors = XMLAssist.XMLGetAttributeAsBoolean(data, "UseCustomColors")
        VentPass = XMLAssist.XMLGetAttributeText(data, "VentPass", "")
        NoFileLog = XMLAssist.XMLGetAttributeAsBoolean(data, "NoFileLog")
        UseColorMain = XMLAssist.XMLGetAttributeAsBoolean(data, "UseColorMain")
        NoBots = XMLAssist.XMLGetAttributeAsBoolean(data, "NoBots")
        LogFile = XMLAssist.XMLGetAttributeText(data, "LogFile", "")
        TransparentIcon = XMLAssist.XMLGetAttributeAsBoolean(data, "TransparentIcon")
        LogDetails = XMLAssist.XMLGetAttributeAsBoolean(data, "LogDetails")
        LogPlayers = XMLAssist.XMLGetAttributeAsBoolean(data, "LogPlayers")
        ' The private structure field is written directly, because going through the TeamSpeakInfo
        ' property would only change a copy.
        tTeamSpeakInfo.Login = XMLAssist.XMLGetAttributeText(data, "TSLogin", "")
        tTeamSpeakInfo.NickName = XMLAssist.XMLGetAttributeText(data, "TSNick", "")
        tTeamSpeakInfo.Password = XMLAssist.XMLGetAttributeText(data, "TSPass", "")
        tTeamSpeakInfo.Channel = XMLAssist.XMLGetAttributeText(data, "TSChan", "")
        bParametersOverride = XMLAssist.XMLGetAttributeAsBoolean(data, "OverrideParameters")

        Dim node As XmlNode
        Dim vm As MonitoredValue
        ' SelectNodes("PARAM") matches only direct children named PARAM, which is what GetData
        ' writes. New rules are added on top of any already in colValueMonitor, so running SetData
        ' twice on one server duplicates every rule.
        For Each node In data.SelectNodes("PARAM")
            vm = New MonitoredValue
            vm.SetData(node)
            colValueMonitor.Add(vm)
        Next

    End Sub


    ''' <summary>
    ''' A value type with four strings, each Nothing until SetData or a caller assigns it.
    ''' </summary>
    Structure TeamSpeakInfoStruct
        Dim NickName As String
        Dim Channel As String
        Dim Login As String
        Dim Password As String
    End Structure
End Class
