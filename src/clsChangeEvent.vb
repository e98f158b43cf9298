''' <summary>
''' clsLog holds one sample of player count, ping and time. clsHistory holds a message stamped with
''' its creation time, which can be prefixed with a server's id.
''' </summary>
Public Class clsLog
    Private iPlayers As Integer
    Private iPing As Integer
    Private dStamp As Date

    Public Property Players() As Integer
        Get
            Players = iPlayers
        End Get
        Set(ByVal Value As Integer)
            iPlayers = Value
        End Set
    End Property
    Public Property Ping() As Integer
        Get
            Ping = iPing
        End Get
        Set(ByVal Value As Integer)
            iPing = Value
        End Set
    End Property
    Public Property Stamp() As Date
        Get
            Stamp = dStamp
        End Get
        Set(ByVal Value As Date)
            dStamp = Value
        End Set
    End Property
End Class


Public Class clsHistory
    Private dStamp As Date
    Private sMsg As String

    Public Sub New(ByVal msg As String)
        ' The stamp is the local time when the object is built, not when it is added anywhere.
        Me.dStamp = Now
        Me.sMsg = msg
    End Sub
    Public Sub New(ByVal msg As String, ByVal server As clsServer)
        Me.dStamp = Now
        ' When server is Nothing, the message is kept as given. Otherwise ServerID and a space are
        ' prepended, so ServerID "S1" with msg "started" gives "S1 started".
        If Not IsNothing(server) Then
            Me.sMsg = server.ServerID & " " & msg
        Else
            Me.sMsg = msg
        End If
    End Sub

    Public Property Message() As String
        Get
            Message = sMsg
        End Get
        Set(ByVal Value As String)
            sMsg = Value
        End Set
    End Property
    Public Property Stamp() As Date
        Get
            Stamp = dStamp
        End Get
        Set(ByVal Value As Date)
            dStamp = Value
        End Set
    End Property
End Class
