Public Class GameSpyProtocol : Inherits GameProtocol

    Public Sub New(ByRef s As clsServer)
        MyBase.New(s)

        'gamespy protocols are a 'catch all' group for games that speak the gamespy protocol
        '2 'classes' are defined within gamespy, one for old gamespy servers (half-life),
        'and one for newer servers.  
        'first add our sendstring
        If s.Game.LaunchName = "bf2" Then
            QueryString.Add(ChrW(&HFE) & ChrW(&HFD) & ChrW(0) & ChrW(0) & ChrW(0) & ChrW(0) & ChrW(0) & ChrW(&HFF) & ChrW(&HFF) & ChrW(0) & ChrW(1))
        ElseIf s.Game.LaunchName = "vietcong2" Then
            QueryString.Add("\basic\\info\\rules\\players\")
        Else
            QueryString.Add("\status\" & vbCrLf)
        End If

        'then set the remoteport
        If s.QueryPort = 0 Then
            Select Case s.Game.LaunchName
                Case "ut2003", "ut2004", "devastation", "unreal2"
                    RemotePort = s.GamePort + 10
                Case "avp2", "nolf", "nolf2", "swbf"
                    RemotePort = s.GamePort
                Case Else
                    RemotePort = s.GamePort + 1
            End Select
        Else
            RemotePort = s.QueryPort
        End If

    End Sub

    Public NotOverridable Overrides Sub Query()
        Dim i As Int32
        SyncLock sserver
            For i = 1 To modMain.Settings.QueryRetry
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
                Threading.Thread.Sleep(0)
            Next
        End SyncLock
        PACKET = Nothing
        RaiseTimeout()
    End Sub

    'gamespy version of the function, used only for the older style servers here
    'elsewhere in game and protocol 2 are overriden
    Protected Overrides Function EnumPackets() As String
        Dim sKeyName As String, sKeyValue As String, bFoundOne As Boolean
        Dim sBuffer As New System.Text.StringBuilder, nPacket As Int32
        Dim idx, i As Int32, sPacket As String, nPackets As Int32

        If Not IsNothing(PACKET) Then
            For i = 1 To PACKET.Count
                sPacket = DirectCast(PACKET(i), String)
                If InStr(sPacket, "\final\\") > 0 Then
                    idx = InStrRev(sPacket, "\")
                    If idx > 0 Then
                        sKeyValue = sPacket.Substring(idx)
                        Exit For
                    End If
                End If
            Next

            'if the final key is found
            If sKeyValue <> "" Then
                'determine last packet returned
                nPackets = CInt(sKeyValue.Substring(InStrRev(sKeyValue, ".")))
                'determine key value
                sKeyName = sKeyValue.Substring(0, InStr(sKeyValue, ".") - 1)
                'package sanity test
                If nPackets > PACKET.Count Then Return Nothing
                'furball packets until we hit final packet
                For nPacket = 1 To nPackets
                    bFoundOne = False
                    For i = 1 To PACKET.Count
                        sPacket = DirectCast(PACKET(i), String)
                        If sPacket.EndsWith(sKeyName & "." & nPacket) Then
                            sBuffer.Append(sPacket, 1, InStrRev(sPacket, "\") - 9)
                            bFoundOne = True
                        End If
                    Next
                    'bad packet enumeration if we can't find every key
                    If bFoundOne = False Then Return Nothing
                Next
            Else
                Return Nothing
            End If

            'return null if we got garbage
            If sBuffer.ToString.Length = 0 Then Return Nothing

            Return sBuffer.ToString
        End If

    End Function

    Protected Overrides Sub GetPlayers()
        Dim sName As String, sPing As String, sScore As String, bFriend As Boolean
        Dim nFriends As Int32, oFriend As clsFriend, Cnt As Int32, oPlayer As clsPlayer

        'init playerlist
        Server.PlayerList = New Collection

        'in an ideal world our total would match up with players much better instead of
        'all this string churn  but it is what it is
        For Cnt = 0 To Server.Players - 1
            sName = FindKey(Server.SettingList, "playername_" & Cnt, "", vbLf, False)
            If sName.Length = 0 Then sName = FindKey(Server.SettingList, "player_" & Cnt, "", vbLf, False)
            sPing = FindKey(Server.SettingList, "ping_" & Cnt, "", vbLf, False)
            If sPing.Length = 0 Then sPing = "0"
            sScore = FindKey(Server.SettingList, "score_" & Cnt, "", vbLf, False)
            If sScore.Length = 0 Then
                sScore = FindKey(Server.SettingList, "frags_" & Cnt, "", vbLf, False)
                If sScore.Length = 0 Then sScore = "0"
            End If
            oFriend = IsFriend(sName)
            If Not IsNothing(oFriend) Then
                nFriends += 1
                bFriend = True
            Else
                bFriend = False
            End If
            oPlayer = New clsPlayer((Cnt + 1), sName, CInt(sPing), CInt(sScore), bFriend, oFriend)
            Server.PlayerList.Add(oPlayer)
        Next

        Server.Friends = nFriends
    End Sub

    Protected Overrides Sub GetVitals()
        Dim sFields() As String
        sFields = Split(sOutString, "\")

        Server.ServerName = FindKey(sFields, "hostname", "", vbLf, False)
        Server.Map = FindKey(sFields, "mapname", "", vbLf, False)
        Server.MaxPlayers = CInt(FindKey(sFields, "maxplayers", "0", vbLf, False))
        Server.Players = CInt(FindKey(sFields, "numplayers", "0", vbLf, False))
        'important to save off the reference because Find_Key returns a byref copy to the array
        Server.SettingList = sFields
        MyBase.GetVitals()
    End Sub
End Class

Public NotInheritable Class GameSpyProtocol2 : Inherits GameSpyProtocol
    Public Sub New(ByRef s As clsServer)
        MyBase.New(s)
    End Sub

    Protected Overloads Overrides Function EnumPackets() As String
        Dim sKeyName As String, sKeyValue As String, pidx As Int32, bFoundOne As Boolean
        Dim sBuffer As New System.Text.StringBuilder, nPacket As Int32
        Dim idx, i As Int32, sPacket As String, nPackets As Int32


        For i = 1 To PACKET.Count
            sPacket = DirectCast(PACKET(i), String)
            If InStr(sPacket, "\final\") > 0 Then
                idx = InStr(sPacket, "\queryid\")
                pidx = InStr(idx + 10, sPacket, "\")
                If idx > 0 Then
                    sKeyValue = Mid(sPacket, idx + 9, pidx - idx - 9)
                    Exit For
                End If
            End If
        Next



        If sKeyValue <> "" Then
            'determine last packet returned
            nPackets = CInt(sKeyValue.Substring(InStrRev(sKeyValue, ".")))
            'determine key value
            sKeyName = sKeyValue.Substring(0, InStr(sKeyValue, ".") - 1)
            'package sanity test
            If nPackets > PACKET.Count Then Exit Function
            'furball packets until we hit final packet
            For nPacket = 1 To nPackets
                bFoundOne = False
                For i = 1 To PACKET.Count
                    sPacket = DirectCast(PACKET(i), String)
                    'check for final packet
                    If sPacket.EndsWith("\final\") Then
                        'gspy2 gives us npacket.current\final\, ex. 3.3\final\
                        'so we have to account for that and increase the length of the search
                        sKeyValue = sKeyName & "." & nPacket & "\final\"
                        If sPacket.EndsWith(sKeyValue) Then
                            'up to the "\" before queryid, as for the other packets
                            sBuffer.Append(sPacket, 1, InStrRev(sPacket, "\") - Len(sKeyValue) - 9)
                            bFoundOne = True
                        End If
                    Else
                        sKeyValue = sKeyName & "." & nPacket
                        If sPacket.EndsWith(sKeyValue) Then
                            sBuffer.Append(sPacket, 1, InStrRev(sPacket, "\") - 9)
                            bFoundOne = True
                        End If
                    End If
                Next
                'bad packet enumeration if we can't find every key
                If bFoundOne = False Then Exit Function
            Next
        End If

        'return null if we got garbage
        If sBuffer.Length = 0 Then Return Nothing
        Return sBuffer.ToString

    End Function
End Class


Public NotInheritable Class GameSpyProtocol3 : Inherits GameSpyProtocol
    Public Sub New(ByRef s As clsServer)
        MyBase.New(s)
    End Sub

    Protected Overloads Overrides Function EnumPackets() As String
        Dim i As Int32, sb As New System.Text.StringBuilder
        For i = 1 To PACKET.Count
            sb.Append(PACKET(i))
        Next
        Return sb.ToString
    End Function

End Class


Public NotInheritable Class GameSpyProtocol4 : Inherits GameSpyProtocol
    Public Sub New(ByRef s As clsServer)
        MyBase.New(s)
    End Sub
    Protected Overloads Overrides Function EnumPackets() As String
        Return "OK"
    End Function
    Protected Overrides Sub GetPlayers()
        Dim sName As String
        Dim oFriend As clsFriend
        Dim bFriend As Boolean
        Dim nFriends As Int32
        Dim oPlayer As clsPlayer
        Dim idxStart As Int32
        Dim idxEnd As Int32
        Dim indents As Int32
        Dim Cnt As Int32
        Dim nPlayerNum As Int32
        Dim i As Int32
        Dim ss As String
        Dim sAttrList() As String
        Dim oAttr As String
        Dim sAttr() As String
        Dim nLen As Int32

        'in an ideal world our total would match up with players much better instead of
        'all this string churn  but it is what it is
        'init playerlist
        Server.PlayerList = New Collection
        Server.Friends = 0

        If Server.Game.LaunchName = "vietcong2" Then Exit Sub

        For Cnt = 1 To PACKET.Count
            Threading.Thread.Sleep(0)
            idxStart = InStr(PACKET(Cnt), "player_" & vbNullChar)
            If idxStart > 0 Then
                'offset start by attribute name +1
                idxStart = idxStart + 9
                If Mid(PACKET(Cnt), idxStart, 1) = vbNullChar Then Exit Sub
                idxEnd = InStr(idxStart, PACKET(Cnt), vbNullChar & vbNullChar)
                If idxEnd = 0 Then
                    nLen = Len(PACKET(Cnt))
                Else
                    nLen = idxEnd - idxStart
                End If
                If nLen <= 0 Then Exit For
                'set indents so we know what attr we're dealing with
                'gs4 packs players together in order so we can use the indent
                'to identify the various players on a server
                ss = Mid(PACKET(Cnt), idxStart, nLen)
                sAttrList = Split(ss, vbNullChar)
                indents = Asc(Mid(PACKET(Cnt), idxStart - 1, 1)) + 1
                'split out attribute list
                For i = 0 To sAttrList.Length - 1
                    Threading.Thread.Sleep(0)
                    'get attr
                    sName = sAttrList(i)
                    'set playername
                    If i = 0 And indents = nPlayerNum Then
                        CType(Server.PlayerList(indents), clsPlayer).Name = sName
                    Else
                        nPlayerNum += 1
                        'update our friend and clan list
                        oFriend = IsFriend(sName)
                        If Not IsNothing(oFriend) Then
                            nFriends += 1
                            bFriend = True
                        Else
                            bFriend = False
                        End If
                        'add a new player to the list
                        oPlayer = New clsPlayer(nPlayerNum, sName, 0, 0, bFriend, oFriend)
                        Server.PlayerList.Add(oPlayer)
                    End If
                Next
            End If
        Next

        If Server.PlayerList.Count > 0 Then

            'how exactly do we know which score goes with which name
            '....we don't, so we wait for our packets to gather on the same 
            'server.  in gs3, information order is the same for the same
            'reasons
            nPlayerNum = 0

            For Cnt = 1 To PACKET.Count
                Threading.Thread.Sleep(0)
                idxStart = InStr(PACKET(Cnt), "score_" & vbNullChar)
                If idxStart > 0 Then
                    'offset start by attribute name +1
                    idxStart = idxStart + 8
                    idxEnd = InStr(idxStart, PACKET(Cnt), vbNullChar & vbNullChar)
                    If idxEnd = 0 Then idxEnd = Len(CStr(PACKET(Cnt)))
                    nLen = idxEnd - idxStart
                    If nLen <= 0 Then Exit For
                    ss = Mid(PACKET(Cnt), idxStart, nLen)
                    sAttr = Split(ss, vbNullChar)
                    For i = 0 To sAttr.Length - 1
                        Threading.Thread.Sleep(0)
                        'get attr
                        oAttr = sAttr(i)
                        nPlayerNum += 1
                        If nPlayerNum > Server.PlayerList.Count Then Exit For
                        oPlayer = CType(Server.PlayerList(nPlayerNum), clsPlayer)
                        If IsNumeric(oAttr) Then oPlayer.Score = CInt(oAttr)
                    Next
                End If
            Next

            nPlayerNum = 0

            For Cnt = 1 To PACKET.Count
                Threading.Thread.Sleep(0)
                idxStart = InStr(PACKET(Cnt), "ping_" & vbNullChar)
                If idxStart > 0 Then
                    'offset start by attribute name +1
                    idxStart = idxStart + 7
                    idxEnd = InStr(idxStart, PACKET(Cnt), vbNullChar & vbNullChar)
                    If idxEnd = 0 Then idxEnd = Len(CStr(PACKET(Cnt)))
                    nLen = idxEnd - idxStart
                    If nLen <= 0 Then Exit For
                    ss = Mid(PACKET(Cnt), idxStart, nLen)
                    sAttr = Split(ss, vbNullChar)
                    For i = 0 To sAttr.Length - 1
                        Threading.Thread.Sleep(0)
                        'get attr
                        oAttr = sAttr(i)
                        nPlayerNum += 1
                        If nPlayerNum > Server.PlayerList.Count Then Exit For
                        oPlayer = CType(Server.PlayerList(nPlayerNum), clsPlayer)
                        If IsNumeric(oAttr) Then oPlayer.Ping = CInt(oAttr)
                    Next
                End If
            Next

        End If

        Server.Friends = nFriends
        Server.Players = Server.PlayerList.Count

    End Sub

    Protected Overrides Sub GetVitals()
        'gs4 has all kinds of stuff packed together, even in the active with no more
        'finding a value - values appear to be packed together with their indent punctuation
        'in the case of hostname, the preceding chr is chr(12)
        ' gs4 is adds a layer of complexity because it sends data interleaved, some of it may be 100% before the start
        ' element.  I suspect this is spawned at a per/thread level, especially for the more recent release
        ' protocols.
        Dim i As Int32, sSettings() As String, nHostPacket As Int32
        Dim idxEnd As Int32

        ' locate the hostname key block
        ' if we can't find it, return
        For i = 1 To PACKET.Count
            Threading.Thread.Sleep(0)
            If InStr(CStr(PACKET(i)), "hostname" & vbNullChar) > 0 Then
                nHostPacket = i
                Exit For
            End If
        Next i
        If nHostPacket = 0 Then Exit Sub


        If Server.Game.LaunchName = "vietcong2" Then
            'after we find hostname, it runs to the end of the packet
            idxEnd = Len(PACKET(nHostPacket))
        Else
            'to the end of the next name or 2 nulls
            idxEnd = InStr(12, PACKET(nHostPacket), vbNullChar & vbNullChar)
        End If

        If idxEnd > 0 Then
            'split each packet into its distinct fields
            sSettings = Split(Mid(PACKET(nHostPacket), 12, idxEnd - 12), vbNullChar)
            Server.ServerName = FindKey(sSettings, "hostname", "", vbLf, True)
            Server.Map = FindKey(sSettings, "mapname", "", vbLf, True)
            'parse our info now
            Server.MaxPlayers = CInt(FindKey(sSettings, "maxplayers", "0", vbLf, False))
            Server.Players = CInt(FindKey(sSettings, "numplayers", "0", vbLf, False))
        End If

        'important for internal mapping
        'important to save off the reference because Find_Key returns a byref copy to the array
        Server.SettingList = sSettings

    End Sub
End Class
