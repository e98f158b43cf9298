''' <summary>
''' Defines one GameProtocol subclass per server reply format; each constructor queues its request
''' strings in QueryString, and each parser writes the reply into the shared Server object. Every
''' Query override locks sserver and tries SendQuery up to Settings.QueryRetry times. On the first
''' usable reply it runs GetVitals and then GetPlayers before raising an update, and it raises a
''' timeout when every try fails. Most classes parse one string in sOutString built by EnumPackets,
''' while HalfLifeProtocol and FCProtocol read the PACKET collection directly. The order matters
''' because GetVitals fills SettingList, which MOHProtocol and both Halo player parsers then read,
''' and HaloProtocol2 replaces only the player parsing of HaloProtocol.
''' </summary>
Public NotInheritable Class Doom3Protocol : Inherits GameProtocol
    Sub New(ByVal s As clsServer)
        MyBase.New(s)
        ' The one request SendQuery sends for this format: the getInfo text followed by five null
        ' characters.
        QueryString.Add("ÿÿgetInfo" & Chr(0) & Chr(0) & Chr(0) & Chr(0) & Chr(0))
    End Sub
    ''' <summary>
    ''' A reply counts as usable when SendQuery succeeds and EnumPackets returns something other
    ''' than Nothing. A QueryRetry of zero skips the loop entirely and times out at once.
    ''' </summary>
    Public Overrides Sub Query()
        Dim i, infoStart As Integer
        SyncLock sserver
            For i = 1 To Settings.QueryRetry
                If SendQuery() Then
                    sOutString = EnumPackets()
                    If Not IsNothing(sOutString) Then
                        ' Rules begin after the first Chr(1); for example, Chr(1) at 12 keeps the
                        ' text from 13. Nulls become backslashes only inside this branch, so a
                        ' reply with no Chr(1) keeps its nulls and its leading bytes.
                        infoStart = InStr(sOutString, Chr(1))
                        If infoStart > 0 Then
                            sOutString = Mid(Replace(sOutString, vbNullChar, "\"), infoStart + 1)
                        End If
                        ' GetVitals sets Players to 0 first, and GetPlayers then overwrites that
                        ' with the real count.
                        GetVitals()
                        GetPlayers()
                        WriteLog()
                        RaiseUpdate()
                        Exit Sub
                    End If
                End If
            Next
            RaiseTimeout()
        End SyncLock
    End Sub

    Protected Overrides Sub GetVitals()
        Dim lstRules() As String
        lstRules = Split(sOutString, "\")
        Server.ServerName = FindKey(lstRules, "si_name")
        Server.Map = FindKey(lstRules, "si_map")
        Server.MaxPlayers = FindKey(lstRules, "si_maxPlayers", "0")
        ' A placeholder only; GetPlayers replaces it with the number of players it adds.
        Server.Players = 0
        Server.SettingList = lstRules
        MyBase.GetVitals()
    End Sub

    Protected Overrides Sub GetPlayers()
        Dim idx As Integer
        Dim pingLow As Integer, pingHigh As Integer
        Dim wFriend As clsFriend
        Dim friendcount As Integer
        Dim bFriend As Boolean
        Dim playercount As Integer
        Dim sName, sPing As String
        Dim aPlayer As clsPlayer

        Dim playerData As String
        Dim sScore As String
        Dim pos As Integer

        Server.PlayerList = Nothing
        Server.PlayerList = New Collection

        ' Three backslashes in a row are three nulls in the raw reply and mark the player block.
        ' Starting at idx+2 keeps the last of those backslashes as character 1 of playerData, so
        ' the record offsets below line up. With no marker, the list stays empty and Players stays
        ' 0.
        idx = InStr(sOutString, Chr(92) & Chr(92) & Chr(92))
        If idx <= 0 Then Exit Sub
        playerData = Mid(sOutString, idx + 2)

        sScore = "0"

        'loop thorugh until no more "\" are found (end of packet reached)
        pos = 0
        ' Each record is a separator, seven fixed bytes and a name ending at the next backslash.
        ' Skipping 8 past the separator reaches the name, and the ping bytes sit 2 and 3 past the
        ' separator. For the first record, the separator at 1 puts the ping at 3-4 and the name at
        ' 9.
        While pos < (playerData.Length)
            pos += 8
            idx = InStr(pos + 1, playerData, Chr(92))

            If idx <= 0 Then Exit While

            ' For example, with pos 8 and the next backslash at 20, the name is characters 9
            ' through 19.
            sName = Mid(playerData, pos + 1, idx - pos - 1)

            pingLow = Asc(Mid(playerData, pos - 5, 1))
            pingHigh = Asc(Mid(playerData, pos - 4, 1))
            ' A zero high byte was turned into a backslash by the earlier Replace, so its code 92
            ' is reset to 0.
            If ChrW(pingHigh) = "\" Then pingHigh = 0

            ' The ping is little-endian: a low byte of 40 and a high byte of 1 give 1 * 256 + 40 =
            ' 296.
            sPing = pingHigh * 256 + pingLow

            wFriend = IsFriend(sName)
            If Not IsNothing(wFriend) Then
                friendcount += 1
                bFriend = True
            Else
                bFriend = False
            End If

            ' playercount counts every record, including ones skipped below, so the index numbers
            ' of added players can have gaps.
            playercount += 1

            ' A player with ping 0 is kept only when NoBots is off.
            If CInt(sPing) > 0 Or Not Server.NoBots Then
                aPlayer = New clsPlayer(playercount, sName, sPing, sScore, bFriend, wFriend)
                Server.PlayerList.Add(aPlayer)
            End If

            ' The terminator becomes the next separator: a backslash at 20 sets pos to 19, and the
            ' next pass puts the ping at 22-23 and the name at 28.
            pos = idx - 1
            'loop until we get to the very end of string
            If pos >= playerData.Length Then Exit While
        End While


        Server.Players = Server.PlayerList.Count
        Server.Friends = friendcount

    End Sub


End Class


Public NotInheritable Class Quake4Protocol : Inherits GameProtocol
    Sub New(ByVal s As clsServer)
        MyBase.New(s)
        ' Uses the same request as Doom3Protocol, but parses the reply as raw bytes with nulls
        ' kept.
        QueryString.Add("ÿÿgetInfo" & Chr(0) & Chr(0) & Chr(0) & Chr(0) & Chr(0))
    End Sub
    ''' <summary>
    ''' Joins every packet of the 1-based PACKET collection in arrival order with no separator. An
    ''' empty collection gives an empty string, not Nothing, so Query still parses it.
    ''' </summary>
    Protected Overrides Function EnumPackets() As String
        Dim sData As New System.Text.StringBuilder
        Dim i As Integer
        For i = 1 To PACKET.Count
            sData.Append(PACKET.Item(i))
        Next
        Return sData.ToString
    End Function
    ''' <summary>
    ''' Unlike the other formats, this one leaves the reply untouched before parsing.
    ''' </summary>
    Public Overrides Sub Query()
        Dim i As Integer
        SyncLock sserver
            For i = 1 To Settings.QueryRetry
                If SendQuery() Then
                    sOutString = EnumPackets()
                    If Not IsNothing(sOutString) Then
                        GetVitals()
                        GetPlayers()
                        WriteLog()
                        RaiseUpdate()
                        Exit Sub
                    End If
                End If
            Next
            RaiseTimeout()
        End SyncLock
    End Sub

    Protected Overrides Sub GetVitals()
        Dim ruleStart, ruleEnd As Integer
        Dim ruleBlock As String

        ' The rule block lies between the first null-2-null marker and the next triple null. For
        ' example, a marker at 10 and an end at 50 give Mid(s, 13, 37). Without a marker the end
        ' is searched from the start, and no rules are read.
        ruleStart = InStr(sOutString, vbNullChar & Chr(2) & vbNullChar)
        ruleEnd = InStr(ruleStart + 1, sOutString, vbNullChar & vbNullChar & vbNullChar)
        If ruleStart > 0 And ruleEnd > 0 Then
            ruleBlock = Mid(sOutString, (ruleStart + 3), (ruleEnd - ruleStart - 3))
        End If

        Dim lstRules() As String
        lstRules = Split(ruleBlock, vbNullChar)

        ' Only the server name passes through StripCodes, with the caret as the code marker; the
        ' map and limit are taken as they stand.
        Server.ServerName = StripCodes(FindKey(lstRules, "si_name"), "^")
        Server.Map = FindKey(lstRules, "si_map")
        Server.MaxPlayers = FindKey(lstRules, "si_maxplayers", "0")
        Server.SettingList = lstRules
        MyBase.GetVitals()

    End Sub

    Protected Overrides Sub GetPlayers()
        Dim idx As Integer
        Dim wFriend As clsFriend
        Dim friendcount As Integer
        Dim bFriend As Boolean
        Dim playercount As Integer
        Dim sName, sScore, sClan As String
        Dim aPlayer As clsPlayer

        Server.PlayerList = Nothing
        Server.PlayerList = New Collection

        ' The player block follows the first triple null found at or after character 32. For
        ' example, a triple null at 200 makes playerData start at 203.
        idx = InStr(32, sOutString, vbNullChar & vbNullChar & vbNullChar)
        If idx <= 0 Then Exit Sub

        Dim playerData As String

        playerData = Mid(sOutString, (idx + 3))

        Dim reader As New clsStringProcessor(playerData)
        Dim sPing As String
        playercount = 0
        ' The reads must follow the record layout in this order: short ping, one skipped byte,
        ' integer, name, clan. The loop always reads at least one record and stops only at EOF
        ' after a whole record.
        Do
            ' The ping is read as a short and kept as text, because clsPlayer receives it the same
            ' way as in the other formats.
            sPing = reader.ReadShort.ToString
            reader.ReadByte()
            reader.ReadInt()
            sName = reader.ReadString
            sClan = reader.ReadString
            ' Records carry no score in this layout, so every player gets "0".
            sScore = "0"

            wFriend = IsFriend(sName)
            If Not IsNothing(wFriend) Then
                friendcount += 1
                bFriend = True
            Else
                bFriend = False
            End If

            playercount += 1

            ' A record with an empty name still raises playercount, so later players keep their
            ' record position as their index.
            If sName <> "" Then
                aPlayer = New clsPlayer(playercount, sName, sPing, sScore, bFriend, wFriend)
                Server.PlayerList.Add(aPlayer)
            End If
            If reader.EOF Then Exit Do
        Loop

        Server.Players = Server.PlayerList.Count
        Server.Friends = friendcount
    End Sub


End Class


Public NotInheritable Class MOHProtocol : Inherits GameProtocol
    Sub New(ByVal s As clsServer)
        MyBase.New(s)
        ' The getstatus request: four 0xFF characters, byte 2, the command, a line feed and a
        ' null.
        QueryString.Add("ÿÿÿÿ" & Chr(&H2) & "getstatus" & Chr(10) & Chr(0))
    End Sub
    Public Overrides Sub Query()
        Dim i As Integer
        SyncLock sserver
            For i = 1 To Settings.QueryRetry
                If SendQuery() Then
                    sOutString = EnumPackets()
                    If Not IsNothing(sOutString) Then
                        'trim off the trailing stuff
                        sOutString = Mid(sOutString, 10)
                        GetVitals()
                        GetPlayers()
                        WriteLog()
                        RaiseUpdate()
                        Exit Sub
                    End If
                End If
            Next
            RaiseTimeout()
        End SyncLock
    End Sub

    Protected Overrides Sub GetVitals()
        Dim lstRules() As String
        ' Splitting on backslashes gives the rule fields, and the final field also carries the
        ' newline-separated player lines that GetPlayers splits off.
        lstRules = Split(sOutString, "\")
        Server.ServerName = FindKey(lstRules, "sv_hostname")
        Server.Map = FindKey(lstRules, "mapname")
        Server.MaxPlayers = FindKey(lstRules, "sv_maxclients")
        Server.Players = 0
        Server.SettingList = lstRules
        MyBase.GetVitals()
    End Sub

    Protected Overrides Sub GetPlayers()
        Dim idx As Integer
        Dim wFriend As clsFriend
        Dim friendcount As Integer
        Dim bFriend As Boolean
        Dim sName, sPing As String
        Dim aPlayer As clsPlayer

        ' This method depends on GetVitals having set SettingList already, which Query ensures by
        ' calling it first.
        Server.PlayerList = New Collection
        Dim lastField As String
        ' The last setting holds the final rule value and then one line per player. For example,
        ' "ffa" & vbLf & "12 ""Bob""" & vbLf splits into "ffa", "12 ""Bob""" and an empty line.
        lastField = Server.SettingList(Server.SettingList.Length - 1)
        If lastField.Length = 0 Then Exit Sub

        Dim playerLines() As String
        Dim i As Integer
        Dim sScore As String

        playerLines = Split(lastField, vbLf)
        ' Writes back only the rule value, so SettingList no longer contains the player lines.
        Server.SettingList(Server.SettingList.Length - 1) = playerLines(0)

        For i = 1 To playerLines.Length - 1
            idx = InStr(playerLines(i), " ")
            ' A line with no space ends the loop, and that includes the empty line after the final
            ' line feed.
            If idx <= 0 Then Exit For

            ' From "12 ""Bob""", the space at 3 gives the ping "12" and, with the quotes removed,
            ' the name Bob.
            sName = Replace(Mid(playerLines(i), (idx + 1)), """", "")
            sPing = Mid(playerLines(i), 1, idx - 1)
            wFriend = IsFriend(sName)
            If Not IsNothing(wFriend) Then
                friendcount += 1
                bFriend = True
            Else
                bFriend = False
            End If

            ' CInt requires the text before the space to be numeric; non-numeric text makes it
            ' throw.
            If CInt(sPing) > 0 Or Not Server.NoBots Then
                ' The player's index is its line number in the reply.
                aPlayer = New clsPlayer(i, sName, sPing, sScore, bFriend, wFriend)
                Server.PlayerList.Add(aPlayer)
            End If

        Next
        Server.Players = Server.PlayerList.Count
        Server.Friends = friendcount
    End Sub

End Class

Public NotInheritable Class RVSProtocol : Inherits GameProtocol

    Sub New(ByVal s As clsServer)
        MyBase.New(s)
        ' With no query port set, the port is the game port plus 1000; for example, 2348 gives
        ' 3348.
        QueryString.Add("REPORT")
        If s.QueryPort = 0 Then
            RemotePort = s.GamePort + 1000
        Else
            RemotePort = s.QueryPort
        End If
    End Sub
    Public Overrides Sub Query()
        Dim i As Integer
        SyncLock sserver
            For i = 1 To Settings.QueryRetry
                If SendQuery() Then
                    sOutString = EnumPackets()
                    If Not IsNothing(sOutString) Then
                        GetVitals()
                        GetPlayers()
                        ' This format has no key-value rule list, so GetSettings builds
                        ' SettingList after the player parsing.
                        GetSettings()
                        WriteLog()
                        RaiseUpdate()
                        Exit Sub
                    End If
                End If
            Next
            'try this before timing the server out
            PACKET = Nothing
            RaiseTimeout()
        End SyncLock
    End Sub
    Protected Overrides Sub GetPlayers()
        Dim i As Integer
        Dim wFriend As clsFriend
        Dim friendcount As Integer
        Dim bFriend As Boolean
        Dim sName As String
        Dim sPing, sScore As String
        Dim aPlayer As clsPlayer
        Dim temp() As String

        Dim lstPlayers(), lstPings(), lstScores() As String

        Server.PlayerList = New Collection

        'get the player names
        temp = Split(sOutString, "¶")
        lstPlayers = Split(Mid(temp(8), 2), "/")
        lstPings = Split(Mid(temp(10), 2), "/")
        lstScores = Split(Mid(temp(11), 2), "/")
        ' Element 0 of each list is the text before the first "/", so it is skipped. For example,
        ' "x/Ann/Bo" yields players 1 Ann and 2 Bo. The ping and score lists must be at least as
        ' long as the name list.
        For i = 1 To UBound(lstPlayers)
            sName = lstPlayers(i)
            sPing = lstPings(i)
            sScore = lstScores(i)
            wFriend = IsFriend(sName)
            If Not IsNothing(wFriend) Then
                friendcount += 1
                bFriend = True
            Else
                bFriend = False
            End If
            If CInt(sPing) > 0 Or Not Server.NoBots Then
                aPlayer = New clsPlayer(i, sName, sPing, sScore, bFriend, wFriend)
                Server.PlayerList.Add(aPlayer)
            End If
        Next
        Server.Players = Server.PlayerList.Count
        Server.Friends = friendcount
    End Sub

    Protected Overrides Sub GetVitals()
        Dim temp() As String
        temp = Split(sOutString, "¶")
        ' Fields 3, 2, 5 and 14 hold the name, map, limit and player count, each as a code, a
        ' space and then the value.
        Server.ServerName = RVSData(temp(3))
        Server.Map = RVSData(temp(2))
        Server.MaxPlayers = RVSData(temp(5))
        ' The player count taken here is replaced by the count GetPlayers computes afterwards.
        Server.Players = RVSData(temp(14))
        MyBase.GetVitals()
    End Sub

    Private Function RVSData(ByVal s As String) As String
        Dim i As Integer
        ' For "I1 MyServer" the space is at 3, so the result is "MyServer". With no space InStr
        ' gives 0, and the whole field is returned.
        i = InStr(1, s, " ")
        If i = -1 Then i = 1
        Return Mid(s, i + 1)
    End Function

    Private Sub GetSettings()
        Dim i As Integer
        Dim temp() As String
        Dim scount As Integer
        temp = Split(sOutString, "¶")
        ' There is room for two slots per field. Slot 0 stays unused because scount starts at 1,
        ' and every slot that no qualifying field fills remains Nothing.
        Dim lstRules(UBound(temp) * 2) As String
        scount = 1
        For i = 0 To temp.Length - 1
            ' A field qualifies when its characters 2-3 are exactly "1 ". For example, "I1
            ' MyServer" is stored as key "I1" with value "MyServer".
            If Mid(temp(i), 2, 2).EndsWith("1 ") Then
                lstRules(scount) = Mid(temp(i), 1, 2)
                lstRules(scount + 1) = Mid(temp(i), 4)
                scount = scount + 2
            End If
        Next
        Server.SettingList = lstRules
    End Sub
End Class

Public NotInheritable Class HalfLifeProtocol : Inherits GameProtocol

    Sub New(ByVal s As clsServer)
        MyBase.New(s)
        ' The two replies can arrive in either order, so each parser checks both packets by
        ' prefix.
        QueryString.Add("ÿÿÿÿinfostring" & vbLf)
        QueryString.Add("ÿÿÿÿplayers" & vbLf)
    End Sub
    Public Overrides Sub Query()
        Dim i As Integer
        SyncLock sserver
            For i = 1 To Settings.QueryRetry
                ' At least two packets are required. AndAlso keeps PACKET.Count from being read
                ' when the send fails, and only the first two packets are ever examined.
                If SendQuery() AndAlso PACKET.Count >= 2 Then
                    GetVitals()
                    GetPlayers()

                    WriteLog()
                    RaiseUpdate()
                    Exit Sub
                End If
            Next
            RaiseTimeout()
        End SyncLock
    End Sub

    Protected Overrides Sub GetPlayers()
        Dim wFriend As clsFriend
        Dim friendcount As Integer
        Dim bFriend As Boolean
        Dim sName As String
        Dim sScore As String
        Dim aPlayer As clsPlayer

        Server.PlayerList = New Collection
        Dim playerData As String
        ' The player reply begins with four 0xFF characters followed by "D".
        If Left(PACKET.Item(1), 10).StartsWith("ÿÿÿÿD") Then
            playerData = PACKET.Item(1)
        ElseIf Left(PACKET.Item(2), 10).StartsWith("ÿÿÿÿD") Then
            playerData = PACKET.Item(2)
        Else
            Exit Sub
        End If

        ' Past the prefix, each record is one leading character, the name up to a null, and eight
        ' more characters. sScore takes the code of the first character after the null. For
        ' example, a null at 6 gives name characters 2-5, sScore from 7, and the next name starting
        ' at 16.
        playerData = Mid(playerData, 7)

        Dim lastPos As Integer
        ' The loop ends once no further null follows the current record start.
        lastPos = InStr(1, playerData, vbNullChar)
        Dim recordStart As Integer = 1
        While lastPos > 0
            sName = Mid(playerData, recordStart + 1, (lastPos - recordStart - 1))
            ' The score is the character code of the byte after the name, stored as text; a byte
            ' with code 5 gives "5".
            sScore = AscW(Mid(playerData, lastPos + 1, 1))

            recordStart = lastPos + 9
            lastPos = InStr(recordStart, playerData, vbNullChar)

            wFriend = IsFriend(sName)
            If Not IsNothing(wFriend) Then
                friendcount += 1
                bFriend = True
            Else
                bFriend = False
            End If

            ' The record holds no ping, so the player gets the ping of this reply.
            If lPing > 0 Or Not Server.NoBots Then
                ' Numbering follows the players actually added, so the indices have no gaps.
                aPlayer = New clsPlayer(Server.PlayerList.Count + 1, sName, lPing, sScore, bFriend, wFriend)
                Server.PlayerList.Add(aPlayer)
            End If
        End While

        Server.Players = Server.PlayerList.Count
        Server.Friends = friendcount
    End Sub

    Protected Overrides Sub GetVitals()
        Dim infoData As String
        ' The prefix, four 0xFF characters and "infostringresponse", is 22 characters, so Mid from
        ' 24 also skips one more character before the backslash list.
        If (PACKET.Item(1)).StartsWith("ÿÿÿÿinfostringresponse") Then
            infoData = PACKET.Item(1)
        ElseIf (PACKET.Item(2)).StartsWith("ÿÿÿÿinfostringresponse") Then
            infoData = PACKET.Item(2)
        Else
            Exit Sub
        End If

        Dim lstRules() As String
        lstRules = Split(Mid(infoData, 24), "\")
        Server.ServerName = FindKey(lstRules, "hostname")
        Server.Map = FindKey(lstRules, "map")
        Server.MaxPlayers = FindKey(lstRules, "max")
        ' This count is overwritten by GetPlayers, which counts the records it adds.
        Server.Players = FindKey(lstRules, "players")
        Server.SettingList = lstRules
        MyBase.GetVitals()
    End Sub

End Class

Public Class HaloProtocol : Inherits GameProtocol

    Sub New(ByVal s As clsServer)
        MyBase.New(s)
        'query chr(254) cr(253) 0 "wj" 157(9d) 157(9d) cr(255)x4
        QueryString.Add("þý" & Chr(0) & "w" & "j" & ChrW(157) & ChrW(157) & "ÿÿÿÿ")
    End Sub
    ''' <summary>
    ''' Query and GetVitals are sealed, so a subclass can change only the player parsing.
    ''' </summary>
    Public NotOverridable Overrides Sub Query()
        Dim i As Integer
        SyncLock sserver
            For i = 1 To Settings.QueryRetry
                If SendQuery() Then
                    sOutString = EnumPackets()

                    If Not IsNothing(sOutString) Then
                        ' Drops the first four characters of the reply before splitting on nulls.
                        sOutString = Mid(sOutString, 5)
                        GetVitals()
                        GetPlayers()
                        ' There is no WriteLog here because GetVitals already calls it.
                        RaiseUpdate()
                        Exit Sub
                    End If
                End If
            Next
            RaiseTimeout()
        End SyncLock
    End Sub

    Protected Overrides Sub GetPlayers()
        Dim idx, counter As Integer
        Dim wFriend As clsFriend
        Dim friendcount As Integer
        Dim bFriend As Boolean
        Dim sName As String
        Dim sScore As String
        Dim aPlayer As clsPlayer
        Dim playerData As String

        Server.PlayerList = New Collection
        ' The player count from the settings is used as a character that precedes "player_". For
        ' example, numplayers 3 searches for Chr(3) & "player_", and CInt throws if the value is
        ' not numeric.
        idx = CInt(FindKey(Server.SettingList, "numplayers"))

        idx = InStr(1, sOutString, ChrW(idx) & "player_")
        If idx > 0 Then
            playerData = Mid(sOutString, idx)
        End If

        Dim lstRules() As String
        lstRules = Split(playerData, vbNullChar)

        Dim stopID As Integer

        stopID = UBound(lstRules)
        ' Records are four null-separated fields with the name first and the score next, so names
        ' fall at 5, 9, 13 and so on. The first empty name ends the scan.
        For counter = 5 To stopID Step 4
            If lstRules(counter) = "" Then Exit For
            sName = lstRules(counter)
            sScore = lstRules(counter + 1)
            ' A non-numeric score becomes "0" so that CInt below cannot fail on it.
            If Not IsNumeric(sScore) Then
                sScore = "0"
            End If
            wFriend = IsFriend(sName)
            If Not IsNothing(wFriend) Then
                friendcount += 1
                bFriend = True
            Else
                bFriend = False
            End If
            ' This format carries no ping, so each player gets 0.
            aPlayer = New clsPlayer(Server.PlayerList.Count + 1, sName, 0, CInt(sScore), bFriend, wFriend)
            Server.PlayerList.Add(aPlayer)
        Next
        Server.Players = Server.PlayerList.Count
        Server.Friends = friendcount
    End Sub

    Protected NotOverridable Overrides Sub GetVitals()
        Dim lstRules() As String
        lstRules = Split(sOutString, vbNullChar)

        Server.ServerName = FindKey(lstRules, "hostname")
        Server.Map = FindKey(lstRules, "mapname")
        Server.MaxPlayers = FindKey(lstRules, "maxplayers")
        Server.Players = FindKey(lstRules, "numplayers")
        Server.SettingList = lstRules
        MyBase.GetVitals()
        ' The log is written here, before Query calls GetPlayers, so it reflects the state before
        ' the player list is rebuilt.
        WriteLog()

    End Sub

End Class

Public NotInheritable Class HaloProtocol2 : Inherits HaloProtocol

    Sub New(ByVal s As clsServer)
        MyBase.New(s)
    End Sub

    ''' <summary>
    ''' This layout differs from the base only in its record size and start position.
    ''' </summary>
    Protected Overrides Sub GetPlayers()
        Dim idx, counter As Integer
        Dim wFriend As clsFriend
        Dim friendcount As Integer
        Dim bFriend As Boolean
        Dim sName As String
        Dim sScore As String
        Dim aPlayer As clsPlayer
        Dim playerData As String

        Server.PlayerList = New Collection
        idx = CInt(FindKey(Server.SettingList, "numplayers"))

        idx = InStr(1, sOutString, ChrW(idx) & "player_")
        If idx > 0 Then
            playerData = Mid(sOutString, idx)
        End If

        Dim lstRules() As String
        lstRules = Split(playerData, vbNullChar)

        Dim stopID As Integer

        stopID = UBound(lstRules)
        ' Records are five fields, so names fall at 6, 11, 16 and so on. The score is not checked
        ' here, so a non-numeric value makes CInt throw.
        For counter = 6 To stopID Step 5
            If lstRules(counter) = "" Then Exit For
            sName = lstRules(counter)
            sScore = lstRules(counter + 1)

            wFriend = IsFriend(sName)
            If Not IsNothing(wFriend) Then
                friendcount += 1
                bFriend = True
            Else
                bFriend = False
            End If
            aPlayer = New clsPlayer(Server.PlayerList.Count + 1, sName, 0, CInt(sScore), bFriend, wFriend)
            Server.PlayerList.Add(aPlayer)
        Next
        Server.Players = Server.PlayerList.Count
        Server.Friends = friendcount

    End Sub

End Class

Public NotInheritable Class FCProtocol : Inherits GameProtocol

    Sub New(ByVal s As clsServer)
        MyBase.New(s)
        ' Three requests, for rules, status and players, each made of Chr(127), three 0xFF
        ' characters and a word.
        QueryString.Add(Chr(127) & "ÿÿÿrules")
        QueryString.Add(Chr(127) & "ÿÿÿstatus")
        QueryString.Add(Chr(127) & "ÿÿÿplayers")
    End Sub
    Public Overrides Sub Query()
        Dim i As Integer
        SyncLock sserver
            For i = 1 To Settings.QueryRetry
                ' All three replies must arrive, and GetVitals and GetPlayers then find each one
                ' by its fifth character.
                If SendQuery() AndAlso PACKET.Count = 3 Then
                    GetVitals()
                    GetPlayers()
                    RaiseUpdate()
                    Exit Sub
                End If
            Next
            RaiseTimeout()
        End SyncLock
    End Sub

    Protected Overrides Sub GetPlayers()
        Dim i As Integer
        Dim wFriend As clsFriend
        Dim friendcount As Integer
        Dim bFriend As Boolean
        Dim sName As String
        Dim sPing, sScore As String
        Dim aPlayer As clsPlayer
        Dim playerData As String

        Server.PlayerList = New Collection
        'use players response next
        For i = 1 To PACKET.Count
            ' The player reply has "P" as its fifth character, and its records begin at character
            ' 9.
            If Mid(PACKET.Item(i), 5, 1) = "P" Then
                playerData = Mid(PACKET.Item(i), 9)
                Exit For
            End If
        Next
        ' Len of a missing reply is 0, so the list stays empty.
        If Len(playerData) = 0 Then Exit Sub

        'start playerdata stuff
        Dim b, c, d As Integer
        Dim inName As Boolean
        inName = False


        ' c marks where the current name starts, and inName is set only while a name's terminator
        ' has been found but its record is not yet read.
        c = 1
        For d = 1 To playerData.Length
            If Mid(playerData, d, 1) = vbNullChar Then
                If Not inName Then
                    inName = True
                    sName = Mid(playerData, c, d - c)
                    ' A null directly at c yields an empty name; the scan then moves on without
                    ' advancing c.
                    If sName = "" Then
                        inName = False
                        Continue For
                    End If
                    ' Stepping past the terminator lets the InStr below find the null that follows
                    ' it.
                    d = d + 1
                Else
                    'nothing - don't want the end hit
                End If
            End If

            If inName Then
                ' b is the null after the name's terminator. The score is the character at b+2, the
                ' ping is at b+6, and the next name starts at b+14. For example, b = 20 gives the
                ' score at 22, the ping at 26 and the next name at 34. The For step then resumes at
                ' b+15.
                b = InStr(d, playerData, vbNullChar)

                sPing = Mid(playerData, (b + 6), 1)
                sScore = Mid(playerData, (b + 2), 1)
                If b > 0 Then
                    d = b + 14
                    c = d
                End If
                inName = False

                sName = StripCodes(sName, "$")
                ' Ping and score are single bytes, so their character codes are the values; a byte
                ' of code 50 gives 50.
                sPing = AscW(sPing)
                sScore = AscW(sScore)

                wFriend = IsFriend(sName)
                If Not IsNothing(wFriend) Then
                    friendcount += 1
                    bFriend = True
                Else
                    bFriend = False
                End If

                If CInt(sPing) > 0 Or Not Server.NoBots Then
                    aPlayer = New clsPlayer(Server.PlayerList.Count + 1, sName, CInt(sPing), CInt(sScore), bFriend, wFriend)
                    Server.PlayerList.Add(aPlayer)
                End If
            End If
        Next
        Server.Players = Server.PlayerList.Count
        Server.Friends = friendcount
    End Sub

    Protected Overrides Sub GetVitals()
        Dim vitalString As String
        Dim lstRules() As String

        For cLoop As Integer = 1 To PACKET.Count
            vitalString = PACKET.Item(cLoop)

            ' The status reply, split on nulls, holds the server name in field 4 and the map in
            ' field 7.
            If Mid(vitalString, 5, 1) = "S" Then
                lstRules = Split(vitalString, vbNullChar)
                Server.ServerName = StripCodes(lstRules(4), "$")
                Server.Map = StripCodes(lstRules(7), "$")
            ElseIf Mid(vitalString, 5, 1) = "R" Then
                ' The rules reply is split from character 7 onward.
                lstRules = Split(Mid(vitalString, 7), vbNullChar)
                Server.SettingList = lstRules
                ' The player limit is twice the team limit; for example, 8 gives 16, and a missing
                ' key gives 0.
                Server.MaxPlayers = CInt(FindKey(lstRules, "gr_maxteamlimit", "0")) * 2
            End If
        Next
        ' Players is not set here; GetPlayers fills it from the player list.
        MyBase.GetVitals()
        WriteLog()

    End Sub

End Class
