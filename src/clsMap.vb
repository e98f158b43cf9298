''' <summary>
''' Holds one map entry: the map name, the game it belongs to as a plain name string rather than a
''' clsGame, a sound file, an ID, and flags for partial and case-sensitive matching. The properties
''' only store and return their fields, so unset values stay Nothing, 0 or False.
''' </summary>
Public NotInheritable Class clsMap
    Private iID As Integer
    Private sMap As String
    Private sGame As String
    Private bIsPartial As Boolean
    Private bIsCase As Boolean
    Private sFile As String
    Public Property AudioFile() As String
        Get
            Return sFile
        End Get
        Set(ByVal Value As String)
            sFile = Value
        End Set
    End Property
    Public Property Map() As String
        Get
            Map = sMap
        End Get
        Set(ByVal Value As String)
            sMap = Value
        End Set
    End Property
    Public Property Game() As String
        Get
            Game = sGame
        End Get
        Set(ByVal Value As String)
            sGame = Value
        End Set
    End Property
    ''' <summary>
    ''' Nothing here keeps IDs unique.
    ''' </summary>
    Public Property ID() As Integer
        Get
            ID = iID
        End Get
        Set(ByVal Value As Integer)
            iID = Value
        End Set
    End Property
    Public Property PartialMatch() As Boolean
        Get
            PartialMatch = bIsPartial
        End Get
        Set(ByVal Value As Boolean)
            bIsPartial = Value
        End Set
    End Property
    Public Property CaseSensitive() As Boolean
        Get
            CaseSensitive = bIsCase
        End Get
        Set(ByVal Value As Boolean)
            bIsCase = Value
        End Set
    End Property
End Class
