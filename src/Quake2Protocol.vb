''' <summary>
''' Queries a Quake 2 style server with a connectionless status request and parses the reply into
''' server settings and a player list. Query holds the server lock and retries the send up to the
''' configured count. On a reply it strips the first line, then runs GetVitals before GetPlayers,
''' because GetPlayers reads the last SettingList entry that GetVitals stores. Quake3Protocol reuses
''' all of the parsing and changes only the request text.
''' </summary>
Public Class Quake2Protocol : Inherits GameProtocol

    Public Sub New(ByVal s As clsServer)
        MyBase.New(s)
        ' Four 0xFF bytes mark a connectionless packet, and the request ends with a line feed.
        QueryString.Add(ChrW(&HFF) & ChrW(&HFF) & ChrW(&HFF) & ChrW(&HFF) & "status" & vbLf)
    End Sub

    Public NotOverridable Overrides Sub Query()
        Dim i As Int32, idx As Int32
        SyncLock sserver
            For i = 1 To modMain.Settings.QueryRetry
                If SendQuery() Then
                    sOutString = EnumPackets()
                    If Not IsNothing(sOutString) Then
                        'throw away quake's descriptor
                        idx = InStr(sOutString, vbLf)
                        If idx > 0 Then
                            ' Starting at idx + 2 drops the line feed and the one character after
                            ' it, so the backslash split in GetVitals begins at the reply's
                            ' key/value text.
                            sOutString = Mid(sOutString, idx + 2)
                        End If
                        GetVitals()
                        GetPlayers()
                        WriteLog()
                        RaiseUpdate()
                        Exit Sub
                    End If
                End If
            Next
            ' Reached only when every retry either failed to send or returned no packets.
            RaiseTimeout()
        End SyncLock
    End Sub

    Protected Overrides Sub GetPlayers()
        Dim sName As String
        Dim sPing As String, sScore As String, bFriend As Boolean
        Dim nFriends As Int32, oFriend As clsFriend
        Dim idx As Int32, idx2 As Int32, Fields() As String
        Dim oPlayer As clsPlayer
        Dim Cnt As Int32, sLastLine As String

        Server.PlayerList = Nothing
        'init playerlist
        Server.PlayerList = New Collection

        'all of the needed stuff should be on one line
        sLastLine = Server.SettingList(Server.SettingList.Length - 1)
        If sLastLine.Length = 0 Then Exit Sub
        ' The last setting's value is followed by the player lines, one per line feed, so
        ' Fields(0) is that value and the later entries are players.
        Fields = Split(sLastLine, vbLf)
        'script reaches into oOldSettings therefore reindex our reference here
        Server.SettingList(Server.SettingList.Length - 1) = Fields(0)

        'extract player name/ping/score
        For Cnt = 1 To Fields.Length - 2
            ' The loop ends at Length - 2 because the text ends with a line feed, which leaves an
            ' empty last entry. Each line holds score, ping and a quoted name, so 12 50 "Bob"
            ' gives score 12, ping 50 and name Bob.
            idx = InStr(Fields(Cnt), " ")
            If idx > 0 Then sScore = Mid(Fields(Cnt), 1, idx - 1)
            idx2 = InStr(idx + 1, Fields(Cnt), " ")
            If idx2 > 0 Then sPing = Mid(Fields(Cnt), idx + 1, idx2 - idx - 1)
            ' Replace starting at position 1 removes every double quote, including any inside the
            ' name.
            sName = Replace(Mid(Fields(Cnt), idx2 + 1), """", "", 1)
            oFriend = IsFriend(sName)
            If Not IsNothing(oFriend) Then
                nFriends += 1
                bFriend = True
            Else
                bFriend = False
            End If
            ' Players with a ping of 0 are kept only when NoBots is False.
            If CInt(sPing) > 0 Or Server.NoBots = False Then
                oPlayer = New clsPlayer(Cnt, sName, CInt(sPing), CInt(sScore), bFriend, oFriend)
                Server.PlayerList.Add(oPlayer)
            End If
        Next
        Server.Players = Server.PlayerList.Count
        Server.Friends = nFriends
    End Sub

    Protected NotOverridable Overrides Sub GetVitals()
        Dim sFields() As String
        Dim sSomeField As String

        sFields = Split(sOutString, "\")

        ' Falls back to sv_hostname when hostname is missing or empty.
        sSomeField = FindKey(sFields, "hostname", "", vbLf, False)
        If sSomeField.Length = 0 Then
            Server.ServerName = FindKey(sFields, "sv_hostname", "", vbLf, False)
        Else
            Server.ServerName = sSomeField
        End If
        Server.Map = FindKey(sFields, "mapname", "", vbLf, False)
        ' Max players tries sv_maxclients, then maxplayers, then maxclients, and is 0 when none is
        ' present. The value -1 marks a key as not found.
        sSomeField = FindKey(sFields, "sv_maxclients", "-1", vbLf, False)
        If sSomeField = "-1" Then
            sSomeField = FindKey(sFields, "maxplayers", "-1", vbLf, False)
            If sSomeField = "-1" Then
                Server.MaxPlayers = CInt(FindKey(sFields, "maxclients", "0", vbLf, False))
            Else
                Server.MaxPlayers = CInt(sSomeField)
            End If
        Else
            Server.MaxPlayers = CInt(sSomeField)
        End If
        Server.Players = 0

        'important for internal mapping
        'important to save off the reference because Find_Key returns a byref copy to the array
        Server.SettingList = sFields
        ' SettingList must hold this array before GetPlayers runs, since that method reads and
        ' rewrites its last entry.
        MyBase.GetVitals()
    End Sub

End Class

Public NotInheritable Class Quake3Protocol : Inherits Quake2Protocol
    Public Sub New(ByVal s As clsServer)
        MyBase.New(s)
        ' Replacing the collection drops the status request added by the base constructor, so only
        ' getstatus is sent.
        QueryString = New Collection
        QueryString.Add(ChrW(&HFF) & ChrW(&HFF) & ChrW(&HFF) & ChrW(&HFF) & "getstatus" & vbLf)
    End Sub

End Class
