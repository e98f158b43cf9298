Imports System.Text

Public NotInheritable Class SteamProtocol
    Inherits GameProtocol

    Private Function GetChallenge() As String
        'Self-Contained transaction, sends and parses a challenge #.

        QueryString = New Collection

        QueryString.Add("ÿÿÿÿW" & vbNullChar)

        If SendQuery() Then

            'This should be it. Only the challeng number.
            If PACKET.Count > 0 Then
                'Copy the cahellenge to our own int and destroy old data.
                GetChallenge = Mid(CStr(PACKET.Item(1)), 6)

            End If

            PACKET = New Collection

        End If

    End Function

    Public Sub New(ByVal s As clsServer)
        MyBase.New(s)

    End Sub

    Public Overrides Sub Query()

        SyncLock sserver

            Dim sChallenge As String
            Dim i As Integer
            sChallenge = ""

            For i = 1 To Settings.QueryRetry

                sChallenge = GetChallenge()

                If Not sChallenge Is Nothing Then
                    'Instantiate query 

                    QueryString = New Collection

                    QueryString.Add("ÿÿÿÿTSource Engine Query" & vbNullChar)
                    QueryString.Add("ÿÿÿÿU" & sChallenge & vbNullChar)

                    If SendQuery() Then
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
        Dim p As clsPlayer
        Dim sPacketProcess As String
        Dim Pr As clsStringProcessor
        Dim count As Integer
        Dim f As clsFriend
        Dim isFriend As Boolean
        Dim sPlayerScore As String

        Server.PlayerList = New Collection

        'First, find the player packet
        'This one is "D", so it's ASCII

        If Left(DirectCast(PACKET.Item(1), String), 10).StartsWith("ÿÿÿÿD") Then
            sPacketProcess = DirectCast(PACKET.Item(1), String)
        ElseIf Left(DirectCast(PACKET.Item(2), String), 10).StartsWith("ÿÿÿÿD") Then
            sPacketProcess = DirectCast(PACKET.Item(2), String)
        Else
            Exit Sub
        End If

        sPacketProcess = Mid(sPacketProcess, 7)

        'OK, lets push this packet as a byte array to the processor.

        Pr = New clsStringProcessor(sPacketProcess)

        Do While Not Pr.EOF
            System.Threading.Thread.Sleep(0)
            Pr.ReadByte()

            sPlayerName = Pr.ReadString

            sPlayerScore = CStr(Pr.ReadByte)


            'This one is always 0, as there is only one "instance"
            'in the target server's session.
            Pr.ReadShort()
            'Player's score, lost function for our purposes
            'again.
            Pr.ReadShort()
            'Player online time, not needed, used by AGR/AUO
            Pr.ReadShort()


            'OK, sometimes a steamsay/sqdate packet has returned "1>" wich marks the BEGINNING
            'of a steamsay \ sqdata packet. We should

            Pr.IndexAdd()

            f = Me.IsFriend(sPlayerName)

            If Not IsNothing(f) Then
                count = count + 1
                isFriend = True
            Else
                isFriend = False
            End If

            'No need to add bots...Should slow things down a little
            'The record holds no ping, so the player gets the ping of this reply.

            If (lPing > 0) Or Server.NoBots = False Then
                p = New clsPlayer(Server.PlayerList.Count + 1, sPlayerName, lPing, CInt(sPlayerScore), isFriend, f)
                Server.PlayerList.Add(p)
            End If

        Loop


        Server.Players = Server.PlayerList.Count
        Server.Friends = count

    End Sub

    Protected Overrides Sub GetVitals()

        'First, find the game data packet.

        Dim sPacketProcess As String
        Dim Pr1 As clsStringProcessor

        If DirectCast(PACKET.Item(1), String).StartsWith("ÿÿÿÿI") Then
            sPacketProcess = DirectCast(PACKET.Item(1), String)
        ElseIf DirectCast(PACKET.Item(2), String).StartsWith("ÿÿÿÿI") Then
            sPacketProcess = DirectCast(PACKET.Item(2), String)
        Else
            Exit Sub
        End If

        sPacketProcess = Mid(sPacketProcess, 7)


        'OK, lets push this packet as a byte array to the processor.
        Pr1 = New clsStringProcessor(sPacketProcess)


        'Protocol version ignored


        'Steam only returns the mapname, not the pathname
        Server.ServerName = Pr1.ReadString
        Server.Map = Pr1.ReadString

        '=========goodies below here
        Pr1.ReadString()
        Pr1.ReadString()
        Pr1.ReadShort()

        Server.Players = Pr1.ReadByte()
        Server.MaxPlayers = Pr1.ReadByte()

        'Bots and player infos is in the Info2 packet.
        Server.SettingList = New String(2) {}

        MyBase.GetVitals()
    End Sub

End Class
