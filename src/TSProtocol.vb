Public NotInheritable Class TSProtocol
    Inherits GameProtocol

    Public Sub New(ByVal s As clsServer)
        MyBase.New(s)
        QueryString.Add("sel " & s.GamePort & vbCrLf)
        QueryString.Add("pl" & vbCrLf)
        QueryString.Add("si" & vbCrLf)
        QueryString.Add("quit" & vbCrLf)
    End Sub

    Public Overrides Sub Query()
        SyncLock sserver

            Dim i, i1, i2, i3 As Integer

            For i = 1 To Settings.QueryRetry

                If SendQuery() Then
                    'We'll be returning 3 success packets.
                    'The first one is the player query, the second
                    'is a super long version response. Both of which
                    'are just an "OK".
                    'The final packet is the server info.

                    ' OK \r\n
                    ' one biiiiiig data string that
                    ' contains ONE player on all
                    ' in tabbed data!
                    ' \r\n OK\r\n
                    ' \r\n
                    sOutString = EnumPackets()

                    If Not IsNothing(sOutString) AndAlso sOutString.Length > 0 Then

                        i1 = InStr(1, sOutString, vbCrLf & "OK" & vbCrLf)

                        'This is where UDP is totally different from
                        'TCP. The packets all join together! Ha ha ha.
                        'But that's OK, 'cause it gives me the opportunity
                        'to split this sucka up using the "version OK"
                        'packet as a separator. (Please note: this is
                        'a general rule of thumb. You should account for
                        'trailing vbCrLf's, and not get too dependent
                        'on canned counters and lengths)

                        If i1 > 0 Then
                            'Skip past the first packet
                            i1 = i1 + 6

                            'Look for the end of player data packet
                            'start looking here.
                            i2 = InStr(i1, sOutString, vbCrLf & "OK" & vbCrLf)

                            If i2 > 0 Then
                                TSPlayers(Mid(sOutString, i1, i2 - (i1)))

                                'Start looking here
                                i2 = i2 + 6

                                i3 = InStr(i2, sOutString, vbCrLf & "OK" & vbCrLf)

                                If i3 > 0 Then
                                    TSInfo(Mid(sOutString, i2, i3 - i2))
                                End If

                                WriteLog()
                                RaiseUpdate()
                                Exit Sub

                            End If

                        End If

                    End If
                End If

            Next

            'To speed things up a little the timeout function
            'might work better as a function call right from
            'this fucker. WaitFor... something better, faster.
            RaiseTimeout()
        End SyncLock

    End Sub

    Private Sub TSPlayers(ByVal s As String)
        Dim sLines() As String
        Dim sFields() As String
        Dim sName As String
        Dim iFriends, i As Integer
        Dim f As clsFriend
        Dim isFriend As Boolean
        Dim p As clsPlayer

        'We'll split it up by linefeeds,
        'then break each line in to tabs.

        Server.PlayerList = New Collection

        sLines = Split(s, vbCrLf)

        'I don't think there's any need to check for a null playername.
        'I think it requires more processing, to be honest. No big deal
        'if I get a null player. It will just show/count a "null" player
        'and thendisconnect immediatly.

        For i = 1 To UBound(sLines)
            sFields = Split(sLines(i), vbTab)

            'Just so we don't pass any illegal queries to the server.
            sName = Replace(sFields(14), """", "")

            f = Me.IsFriend(sName)

            If Not IsNothing(f) Then
                iFriends = iFriends + 1
                isFriend = True
            Else
                isFriend = False
            End If

            p = New clsPlayer( _
                Server.PlayerList.Count + 1, _
                sName, CInt(sFields(7)), 0, isFriend, f)

            'Send it!
            Server.PlayerList.Add(p)

        Next

        'We'll just pick up the
        'actual count of the playerlist collection.
        Server.Players = Server.PlayerList.Count
        Server.Friends = iFriends

    End Sub

    Private Sub TSInfo(ByVal s As String)
        Dim sLines() As String
        Dim i As Integer
        Dim sSettings() As String
        Dim iPos, i1 As Integer

        'Break apart the server info packet.

        sLines = Split(s, vbCrLf)
        ReDim sSettings(sLines.Length * 2)

        i1 = 0
        For i = 0 To UBound(sLines) - 1
            iPos = InStr(1, sLines(i), "=")
            sSettings(i1) = Mid(sLines(i), 1, iPos - 1)
            sSettings(i1 + 1) = Mid(sLines(i), iPos + 1, 255)
            i1 = i1 + 2
        Next

        'chl ignored Don't know, don't care.
        'chr ignored Don't know, don't care.
        'cls ignored Don't' know, don't care.

        MyBase.GetVitals()

        Server.SettingList = sSettings

        Server.ServerName = FindKey(sSettings, "server_name", "", vbLf, False)
        Server.MaxPlayers = CInt(FindKey(sSettings, "server_maxusers", "0", vbLf, False))

    End Sub

End Class
'* info
'    err "unknown command..."
'    listing the following info:
'Encrypted=0
'chl=0
'chr=0
'voiceport=<portnumber>
'fileport=<portnumber>
'cls=CLS </info>
'* "list" of channels
'* "list" of users
