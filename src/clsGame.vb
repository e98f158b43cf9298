''' <summary>
''' Describes one supported game: its name, default game and query ports, query engine, launch
''' details and whether it offers RCON. GameProtocol reads Engine to choose TCP for TeamSpeak and
''' UDP for the rest. It uses QueryPort only when the server has no query port of its own, with 0
''' meaning unset, so the server's game port is tried next. clsGames.AddGame fills every field
''' except GamePath and GameParams.
''' </summary>
Public NotInheritable Class clsGame
    Private sGamePath As String
    Private sGameParams As String
    Private sGameName As String
    Private iGamePort As Integer
    Private eEngine As EnumEngine
    Private iQueryPort As Integer
    Private sLaunchName As String
    Private bRcon As Boolean
    ''' <summary>
    ''' Values count up from GameSpy = 0 in declaration order, so inserting a member renumbers every
    ''' member after it.
    ''' </summary>
    Public Enum EnumEngine
        GameSpy = 0
        GameSpy2
        GameSpy3
        GameSpy4
        QW
        Q2
        Q3
        Q4
        Halo
        Halo2
        HalfLife
        Vent
        RavenShield
        FarCry
        TeamSpeak
        NeverWinter
        MoH
        Doom3
        Source
        Steam
    End Enum

    Public Property HasRcon() As Boolean
        Get
            Return bRcon
        End Get
        Set(ByVal Value As Boolean)
            bRcon = Value
        End Set
    End Property

    Public Property GamePath() As String
        Get
            Return sGamePath
        End Get
        Set(ByVal Value As String)
            sGamePath = Value
        End Set
    End Property
    Public Property GameParams() As String
        Get
            Return sGameParams
        End Get
        Set(ByVal Value As String)
            sGameParams = Value
        End Set
    End Property
    Public Property GameName() As String
        Get
            Return sGameName
        End Get
        Set(ByVal Value As String)
            sGameName = Value
        End Set
    End Property
    Public Property GamePort() As Integer
        Get
            Return iGamePort
        End Get
        Set(ByVal Value As Integer)
            iGamePort = Value
        End Set
    End Property
    Public Property Engine() As EnumEngine
        Get
            Return eEngine
        End Get
        Set(ByVal Value As EnumEngine)
            eEngine = Value
        End Set
    End Property
    ''' <summary>
    ''' 0 means the game has no query port of its own.
    ''' </summary>
    Public Property QueryPort() As Integer
        Get
            Return iQueryPort
        End Get
        Set(ByVal Value As Integer)
            iQueryPort = Value
        End Set
    End Property
    Public Property LaunchName() As String
        Get
            Return sLaunchName
        End Get
        Set(ByVal Value As String)
            sLaunchName = Value
        End Set
    End Property
End Class
