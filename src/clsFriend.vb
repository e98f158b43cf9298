''' <summary>
''' Holds one friend entry: the name to look for, whether matching is case-sensitive or partial, a
''' sound file, and a color with a flag for using it. GameProtocol.IsFriend hands these out, and
''' clsPlayer keeps one as its Buddy. Each property simply stores and returns its field without
''' checks, so unset strings are Nothing, numbers 0 and flags False.
''' </summary>
Public NotInheritable Class clsFriend
    Private iID As Integer
    Private sFriend As String
    Private bIsCase As Boolean
    Private bIsPartial As Boolean
    Private sAudioFile As String
    Private iColor As Integer
    Private bUseColor As Boolean
    Public Property UseColor() As Boolean
        Get
            Return bUseColor
        End Get
        Set(ByVal Value As Boolean)
            bUseColor = Value
        End Set
    End Property

    Public Property AudioFile() As String
        Get
            Return sAudioFile
        End Get
        Set(ByVal Value As String)
            sAudioFile = Value
        End Set
    End Property
    ''' <summary>
    ''' Stored as a plain Integer; nothing here limits its range.
    ''' </summary>
    Public Property FriendColor() As Integer
        Get
            Return iColor
        End Get
        Set(ByVal Value As Integer)
            iColor = Value
        End Set
    End Property


    Public Property ID() As Integer
        Get
            ID = iID
        End Get
        Set(ByVal Value As Integer)
            iID = Value
        End Set
    End Property
    Public Property FriendName() As String
        Get
            FriendName = sFriend
        End Get
        Set(ByVal Value As String)
            sFriend = Value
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
    Public Property PartialMatch() As Boolean
        Get
            PartialMatch = bIsPartial
        End Get
        Set(ByVal Value As Boolean)
            bIsPartial = Value
        End Set
    End Property
End Class
