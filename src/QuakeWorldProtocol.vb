''' <summary>
''' Parses QuakeWorld status replies, reusing the Quake 2 query and settings parsing and replacing
''' only the player extraction. Player lines follow the last setting's value, and each carries a
''' player number, a score, a ping and a quoted name that may contain spaces.
''' </summary>
Public NotInheritable Class QuakeWorldProtocol : Inherits Quake2Protocol

    Public Sub New(ByVal s As clsServer)
        MyBase.New(s)
    End Sub

    Protected Overrides Sub GetPlayers()
        Dim sName As String, bFriend As Boolean
        Dim nFriends As Int32, oFriend As clsFriend
        Dim oPlayer As clsPlayer
        Dim idx As Int32, Fields() As String
        Dim Cnt As Int32, sLastLine As String

        'init playerlist
        Server.PlayerList = New Collection

        'the player lines follow the last setting's value, as in quake 2
        sLastLine = Server.SettingList(Server.SettingList.Length - 1)
        If Len(sLastLine) = 0 Then Exit Sub
        Fields = Split(sLastLine, vbLf)

        'script reaches into oOldSettings therefore reindex our reference here
        Server.SettingList(Server.SettingList.Length - 1) = Fields(0)


        ' Skips Fields(0), which is the setting value, and the empty entry after the trailing line
        ' feed. Lines with fewer than four tokens are ignored.
        For Cnt = 1 To (Fields.Length - 2)
            Dim sLine() As String = Split(Fields(Cnt), " ")
            If sLine.Length >= 4 Then
                Dim nPlayerNum As Int32 = CInt(sLine(0))
                Dim sPing As String = sLine(3)
                Dim sScore As String = sLine(1)
                'player name lines with spaces, reassemble here
                sName = ""
                ' Name tokens run from index 4 up to the third-last token, leaving out the two
                ' trailing tokens. For example, 3 10 120 45 "Big Guy" 4 5 splits into eight
                ' tokens, and tokens 4 and 5 are rejoined as "Big Guy".
                For idx = 4 To sLine.Length - 3
                    If idx > 4 Then sName = sName & " "
                    sName = sName & sLine(idx)
                Next
                sName = Replace(sName, """", "", 1)
                oFriend = IsFriend(sName)
                If Not IsNothing(oFriend) Then
                    nFriends += 1
                    bFriend = True
                Else
                    bFriend = False
                End If
                ' Unlike Quake 2, the player number comes from the line itself and no ping filter
                ' is applied.
                oPlayer = New clsPlayer(nPlayerNum, sName, CInt(sPing), CInt(sScore), bFriend, oFriend)
                Server.PlayerList.Add(oPlayer)
            End If
        Next

        Server.Players = Server.PlayerList.Count
        Server.Friends = nFriends
    End Sub
End Class
