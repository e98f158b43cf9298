''' <summary>
''' Queries a Ventrilo voice server by running the external status program named in
''' Settings.Ventrilo and parsing its text output, rather than using sockets. Query holds the lock
''' on sserver, times the child process to get a ping, and treats empty or "ERROR" output as a
''' timeout. It then fills the server's name, counts and ping through GetVentData and rebuilds the
''' player list through VentPlayers before raising an update.
''' </summary>
Public NotInheritable Class VentProtocol
    Inherits GameProtocol

    Public Sub New(ByVal s As clsServer)
        MyBase.New(s)
    End Sub

    Public Overrides Sub Query()
        SyncLock sserver

            ' Without a program path no query can run, so this is reported as a timeout.
            If Settings.Ventrilo = "" Then
                RaiseTimeout()
                Exit Sub
            End If

            Dim p As Process
            Dim sOutput As String
            Dim iTicks As Integer
            Dim sVentPass As String

            ' Without a password sVentPass stays Nothing, so the arguments end at the server ID;
            ' otherwise ":password" is appended.
            If Server.VentPass <> "" Then
                sVentPass = ":" & Server.VentPass
            End If

            iTicks = Environment.TickCount

            p = New Process
            p.StartInfo.RedirectStandardOutput = True
            p.StartInfo.FileName = Settings.Ventrilo
            p.StartInfo.CreateNoWindow = True
            p.StartInfo.UseShellExecute = False
            p.StartInfo.WindowStyle = ProcessWindowStyle.Hidden
            p.StartInfo.Arguments = "-a10 -c2 -t" & Server.ServerID & sVentPass

            p.Start()
            ' Read before the wait: a child whose output fills the pipe waits for the reader.
            sOutput = p.StandardOutput.ReadToEnd
            p.WaitForExit()

            ' This ping spans process start-up and the whole run, not only the network round trip.
            lPing = Environment.TickCount - iTicks

            p.Close()
            p.Dispose()

            If Left(sOutput, 5) = "ERROR" Or sOutput = "" Then
                RaiseTimeout()
                Exit Sub
            End If

            ' Note, we'll override the generic data here.
            MyBase.GetVitals()
            WriteLog()

            Server.ServerName = GetVentData("NAME", sOutput)
            Server.MaxPlayers = CInt(GetVentData("MAXCLIENTS", sOutput))
            Server.Players = CInt(GetVentData("CLIENTCOUNT", sOutput))
            Server.Ping = lPing
            Server.SettingList = Nothing

            VentPlayers(sOutput)

            RaiseUpdate()

        End SyncLock
    End Sub

    ''' <summary>
    ''' Finds the first occurrence of key, skips the key plus one separator character, and returns
    ''' the trimmed text up to the next CRLF; for "NAME: Foo" followed by CRLF this gives "Foo".
    ''' Returns Nothing if the key or the line end is missing.
    ''' </summary>
    Private Function GetVentData(ByVal key As String, ByVal data As String) As String
        Dim iPos1, iPos2 As Integer

        iPos1 = InStr(1, data, key)

        If iPos1 > 0 Then
            iPos2 = InStr(iPos1 + 1, data, vbCrLf)
            If iPos2 > 0 Then
                Return Trim(Mid(data, iPos1 + Len(key) + 1, iPos2 - (iPos1 + Len(key) + 1)))
            End If
        End If
    End Function

    Public Sub VentPlayers(ByVal s As String)
        Dim iPos1, iPos2 As Integer
        Dim sFields() As String
        Dim sLine As String
        Dim sPlayerName As String
        Dim iPlayerPing As Integer
        Dim isFriend As Boolean
        Dim p As clsPlayer
        Dim iFriends As Integer
        Dim f As clsFriend

        Server.PlayerList = New Collection

        iPos1 = InStr(1, s, "CLIENT:")
        While iPos1 > 0

            iPos2 = InStr(iPos1, s, vbCrLf)
            If iPos2 > 0 Then

                ' Each line is comma-separated KEY=VALUE pairs; field 3 supplies the ping and
                ' field 5 the name, each taken after its first "=".
                sLine = Trim(Mid(s, iPos1 + 6, iPos2 - (iPos1 + 6)))
                sFields = Split(sLine, ",")

                sPlayerName = Mid(sFields(5), InStr(1, sFields(5), "=") + 1)

                iPlayerPing = CInt(Mid(sFields(3), InStr(1, sFields(3), "=") + 1))

                f = Me.IsFriend(sPlayerName)

                If Not IsNothing(f) Then
                    iFriends = iFriends + 1
                    isFriend = True
                Else
                    isFriend = False
                End If

                p = New clsPlayer( _
                    Server.PlayerList.Count + 1, _
                    sPlayerName, _
                    iPlayerPing, 0, isFriend, f)

                'Send it!
                Server.PlayerList.Add(p)

            End If

            ' Searching from one past the last match reads each CLIENT: line once and ends when
            ' InStr returns 0.
            iPos1 = InStr(iPos1 + 1, s, "CLIENT:")

        End While
        ' Server.Players is not recounted here, so it keeps the CLIENTCOUNT value set in Query.
        Server.Friends = iFriends

    End Sub

End Class
