''' <summary>
''' Keyed list of clsGame objects built on a VB Collection, where AddGame uses the game name as the
''' key. Item and Remove take either a 1-based position or that key, and Clear swaps in an empty
''' Collection.
''' </summary>
Public NotInheritable Class clsGames
    Private gms As New Collection

    Public ReadOnly Property Count() As Integer
        Get
            Return (gms.Count)
        End Get
    End Property
    Public Sub Add(ByVal o As Object, ByRef id As String)
        gms.Add(o, id)
    End Sub
    Public Sub AddGame(ByVal GameName As String, ByVal GamePort As Integer, ByVal Engine As clsGame.EnumEngine, Optional ByVal QueryPort As Integer = 0, Optional ByVal LaunchName As String = "", Optional ByVal hasRcon As Boolean = False)
        Dim gm As New clsGame
        gm.Engine = Engine
        gm.GameName = GameName
        gm.GamePort = GamePort
        gm.LaunchName = LaunchName
        gm.QueryPort = QueryPort
        gm.HasRcon = hasRcon
        ' A second game with the same name makes Collection.Add throw an ArgumentException.
        gms.Add(gm, GameName)
    End Sub
    Public Sub Remove(ByVal index As String)
        gms.Remove(index)
    End Sub
    Public Sub Remove(ByVal Index As Integer)
        gms.Remove(Index)
    End Sub
    ''' <summary>
    ''' With an Object index, the Collection picks position or key by the value's runtime type.
    ''' </summary>
    Public Function Item(ByVal Index As Object) As clsGame
        Return gms.Item(Index)
    End Function
    Public Function Item(ByVal Index As Integer) As clsGame
        Return gms.Item(Index)
    End Function
    Public Function Item(ByVal Index As String) As clsGame
        Return gms.Item(Index)
    End Function
    Public Sub Clear()
        gms = New Collection
    End Sub

End Class
