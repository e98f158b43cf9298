Imports System.Net.Sockets

Public NotInheritable Class NWNProtocol
    Inherits GameProtocol

    Public Sub New(ByVal s As clsServer)
        MyBase.New(s)

        QueryString.Add("")
    End Sub

    Public Overrides Sub Query()


        SyncLock sserver
            Dim i As Integer

            For i = 1 To Settings.QueryRetry
                If SendQuery() Then
                    sOutString = EnumPackets()

                    If Not IsNothing(sOutString) Then
                        GetVitals()
                        RaiseUpdate()
                        Exit Sub
                    End If
                End If
            Next

            RaiseTimeout()
        End SyncLock

    End Sub

    Protected Overrides Sub GetVitals()
        'The NWN Query is very simple. No need to hump
        'with the standard structure for vitals query.
        Dim data() As String

        data = Split(sOutString, vbNullChar)

        Server.ServerName = data(3)

        'NWN Query protocol doesn't offer map information.
        Server.Map = "N/A"

        Server.MaxPlayers = CInt(data(5))
        Server.Players = CInt(data(4))

        MyBase.GetVitals()

        WriteLog()
    End Sub

End Class
