Public NotInheritable Class SourceProtocol
    Inherits GameProtocol

    Public Sub New(ByVal s As clsServer)
        MyBase.New(s)
        QueryString.Add("ÿÿÿÿT")
        QueryString.Add("ÿÿÿÿU")
        QueryString.Add("ÿÿÿÿV")
    End Sub

    Public Overrides Sub Query()
        Dim i As Integer

        SyncLock sserver
            'Returns two packets
            'Def the ugliest so far. Only receives the last packet
            'Has to sort out the first one fromt eh second.

            For i = 1 To Settings.QueryRetry

                If SendQuery() Then
                    'Looking for three packets, a ping response
                    'player ping, challenge and info.
                    If PACKET.Count >= 3 Then
                        'We got something.. Push it up.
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

    Protected Overrides Sub GetPlayers()

        Dim sPlayerName As String
        Dim sPacketProcess As String
        Dim sPlayerScore As String
        Dim p As clsPlayer
        Dim s As clsStringProcessor
        Dim iPlayerCount As Integer
        Dim ii As Integer
        Dim f As clsFriend
        Dim isFriend As Boolean
        Dim iFriends As Integer

        'Reset playerlist
        Server.PlayerList = New Collection

        'First, find the player packet

        'Grrr, the erroneous prefix packet again!
        'This one is "D", so it's ASCII

        If Left(DirectCast(PACKET.Item(1), String), 10).StartsWith("ÿÿÿÿD") Then
            sPacketProcess = DirectCast(PACKET.Item(1), String)
        ElseIf Left(DirectCast(PACKET.Item(2), String), 10).StartsWith("ÿÿÿÿD") Then
            sPacketProcess = DirectCast(PACKET.Item(2), String)
        Else
            Exit Sub
        End If


        'OK, lets push this packet as a byte array to the processor.
        s = New clsStringProcessor(sPacketProcess)

        'This is either constantly FF FF FF FF
        'Or sometmes it's CHALLENGE\0
        'It's just a zero byte.


        s.ReadInt()

        s.ReadByte()

        ' player count
        iPlayerCount = s.ReadByte


        For ii = 1 To iPlayerCount
            'course used to def player count
            'a int player index will start at 0. This should ALWAYS be zero anyway
            s.ReadByte()
            'Hack in here for some weird bug in TFC where the first player data
            'byte is not sent, leaving only the index in the buffer, messing up
            'everything. We need to erase off length to spare the data.

            If ii = 1 Then
                s.IndexSubtract()
            End If

            ' player name. (this reads from the null-terminated string beginning at m_idx.)
            sPlayerName = TrimAtNull(s.ReadString)

            ' player "score" -- commonly the number of times a player has killed or been killed.
            sPlayerScore = CStr(s.ReadInt)

            s.ReadInt()

            f = Me.IsFriend(sPlayerName)
            If Not IsNothing(f) Then
                iFriends = iFriends + 1
                isFriend = True
            Else
                isFriend = False
            End If

            'The record holds no ping, so the player gets the ping of this reply.
            p = New clsPlayer(Server.PlayerList.Count + 1, sPlayerName, lPing, CInt(sPlayerScore), isFriend, f)
            Server.PlayerList.Add(p)
        Next
        Server.Players = Server.PlayerList.Count
        Server.Friends = iFriends

    End Sub

    Protected Overrides Sub GetVitals()

        Dim sPacketProcess As String
        Dim Pr1 As clsStringProcessor
        Dim i As Integer

        'Grrr, the erroneous prefix packet again!
        'This one is "I", so it's ASCII

        For i = 1 To PACKET.Count
            If DirectCast(PACKET(i), String).StartsWith("ÿÿÿÿI") Then
                sPacketProcess = DirectCast(PACKET(i), String)
                Exit For
            End If
        Next
        Pr1 = New clsStringProcessor(sPacketProcess)

        'Header, never changes.
        Pr1.ReadInt()

        'Protocol byte, some define as version, some discard. We discard.
        Pr1.ReadByte()

        ' hostname. (this reads from the null-terminated string beginning at m_idx.)
        Server.ServerName = TrimAtNull(Pr1.ReadString)

        ' map loaded. (also a null-terminated string.)
        Server.Map = TrimAtNull(Pr1.ReadString)

        ' gamefolder, not needed now
        Pr1.ReadString()

        ' game description, not needed now
        Pr1.ReadString()

        ' this number is sent as a short according to the HL docs, but HL sends it as a byte
        Pr1.ReadShort()

        ' number of players
        Server.Players = Pr1.ReadByte()

        ' number of bots, ignore for now
        Pr1.ReadByte()

        Server.MaxPlayers = Pr1.ReadByte()

        ' At this point in the packet, theoretically we'd expect a few more bytes, but
        ' these vary across the different games running on the HL engine (e.g., TFC,
        ' Counter-Strike), and aren't necessary for this implementation, so they're
        ' ignored. 

        'Even more erroneous prefix packets...

        sPacketProcess = ""
        For i = 1 To PACKET.Count
            If DirectCast(PACKET(i), String).StartsWith("ÿÿÿÿE") Then
                sPacketProcess = DirectCast(PACKET(i), String)
                Exit For
            End If
        Next

        'The rules packet is split on null characters.
        Server.SettingList = Split(Mid(sPacketProcess, 8), vbNullChar)
        Server.LastRefresh = Now

        MyBase.GetVitals()
    End Sub

    'This is my attempt at hacking myself around
    'all those eneding slashes.
    Private Function TrimAtNull(ByVal s As String) As String
        Dim p2 As Integer

        p2 = InStr(1, s, vbNullChar)

        If p2 > 0 Then
            Return s.Substring(0, p2 - 1)
        Else
            'If not, return the full string
            Return s
        End If

    End Function

End Class
