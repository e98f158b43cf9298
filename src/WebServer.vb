' Listens for TCP connections on every IPv4 interface at the given port. Each accepted connection
' is closed at once, and the listener then waits for the next one.
Imports System.Net
Imports System.Net.Sockets
Public Class WebServer

    Private m_oMainSock As TcpClient

    Public Sub New(ByVal iPort As Integer)
        Dim le As IPEndPoint
        le = New IPEndPoint(IPAddress.Any, iPort)
        Dim s As Socket
        s = New Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp)
        Try
            s.Bind(le)
            ' The number 100 is the backlog, the queue of pending connections held before they are
            ' accepted.
            s.Listen(100)
            s.BeginAccept(AddressOf onIncomingConnection, s)

        Catch ex As Exception
        End Try

    End Sub

    Private Sub onIncomingConnection(ByVal ar As IAsyncResult)
        Dim listener As Socket = ar.AsyncState
        Dim sock As Socket = listener.EndAccept(ar)
        ' No request is served on the connection, so it is closed rather than left open.
        sock.Close()
        ' Starting a new accept inside the callback keeps the loop alive. Without it, only the
        ' first connection would be taken.
        listener.BeginAccept(AddressOf onIncomingConnection, listener)
    End Sub
    Private Sub SockListener()

        Do
            System.Threading.Thread.Sleep(10)
        Loop
    End Sub
End Class
