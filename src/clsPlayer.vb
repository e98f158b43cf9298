''' <summary>
''' Holds one player from a server reply: ID, name, score, ping, a friend flag and the matching
''' friend entry, if any. The name goes through StripCodes with "^" both in the constructor and in
''' the Name setter, so every stored name has passed that filter. IsFriend and Buddy are set
''' independently, and nothing here keeps them in step.
''' </summary>
Public NotInheritable Class clsPlayer
    Private sName As String
    Private lScore As Integer
    Private lPing As Integer
    Private iID As Integer
    Private bIsFriend As Boolean
    Private cFriend As clsFriend
    Public Property Buddy() As clsFriend
        Get
            Return cFriend
        End Get
        Set(ByVal Value As clsFriend)
            cFriend = Value
        End Set
    End Property

    Public Sub New(ByVal id As Integer, ByVal name As String, ByVal ping As Integer, ByVal score As Integer, ByVal bfriend As Boolean, Optional ByVal bud As clsFriend = Nothing)
        iID = id
        sName = StripCodes(name, "^")
        lPing = ping
        lScore = score
        IsFriend = bfriend
        ' bud defaults to Nothing, which leaves Buddy empty even when bfriend is True.
        Buddy = bud
    End Sub
    Public Property IsFriend() As Boolean
        Get
            Return bIsFriend
        End Get
        Set(ByVal Value As Boolean)
            bIsFriend = Value
        End Set
    End Property
    Public Property Name() As String
        Get
            Name = sName
        End Get
        Set(ByVal Value As String)
            sName = StripCodes(Value, "^")
        End Set
    End Property
    Public Property Score() As Integer
        Get
            Score = lScore
        End Get
        Set(ByVal Value As Integer)
            lScore = Value
        End Set
    End Property
    Public Property Ping() As Integer
        Get
            Ping = lPing
        End Get
        Set(ByVal Value As Integer)
            lPing = Value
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
End Class
