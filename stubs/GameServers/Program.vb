' STAND-IN game server program: see GameServer.vb.
'   GameServers <protocol> <port> [name [map [maxplayers [player:score:ping ...]]]]
'   GameServers rcon <port> <password> [name [map [maxplayers [player:score:ping ...]]]]
Module Program
    Sub Main(ByVal args() As String)
        Dim State As New ServerState
        Dim i As Integer = 2
        Dim f() As String

        If args.Length < 2 Then
            Console.WriteLine("GameServers <protocol> <port> [name [map [maxplayers [player:score:ping ...]]]]")
            Console.WriteLine("protocols: gamespy gamespy2 gamespy3 gamespy4 quake2 quake3 quakeworld halflife source steam doom3 quake4 moh ravenshield halo halo2 farcry nwn teamspeak vent rcon")
            Exit Sub
        End If
        If args(0).ToLower = "rcon" And args.Length > 2 Then
            State.Password = args(2)
            i = 3
        End If
        If args.Length > i Then State.Name = args(i)
        If args.Length > i + 1 Then State.Map = args(i + 1)
        If args.Length > i + 2 Then State.MaxPlayers = CInt(args(i + 2))
        For i = i + 3 To args.Length - 1
            f = Split(args(i), ":")
            State.Players.Add(New StubPlayer(f(0), CInt(f(1)), CInt(f(2))))
        Next

        Dim Server As New GameServer(args(0), CInt(args(1)), State)
        Console.WriteLine("Answering " & Server.Protocol & " on 127.0.0.1:" & args(1) & " as """ & State.Name & """; Ctrl+C stops.")
        Thread.Sleep(Timeout.Infinite)
    End Sub
End Module
