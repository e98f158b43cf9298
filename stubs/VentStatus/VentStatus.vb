' STAND-IN for the Ventrilo status program that VentProtocol runs (Settings.Ventrilo). It takes the
' same arguments, "-a10 -c2 -t<host:port>[:password]", asks the server at host:port (the "vent"
' mode of the GameServers stand-in) for its state over UDP and prints it in the form VentProtocol
' reads. A server that does not answer within a second gives ERROR.
Imports System.Net
Imports System.Net.Sockets

Module VentStatus
    Sub Main(ByVal args() As String)
        Dim Target() As String = Nothing
        Dim Udp As New UdpClient
        Dim From As New IPEndPoint(IPAddress.Any, 0)
        Dim Query() As Byte = Text.Encoding.ASCII.GetBytes("status")

        For Each a As String In args
            If a.StartsWith("-t") Then Target = Split(a.Substring(2), ":")
        Next
        If Target Is Nothing OrElse Target.Length < 2 Then
            Console.Write("ERROR: usage: VentStatus -a10 -c2 -t<host:port>[:password]" & vbCrLf)
            Exit Sub
        End If

        Try
            Udp.Client.ReceiveTimeout = 1000
            Udp.Send(Query, Query.Length, Target(0), CInt(Target(1)))
            Dim Latin1 As Text.Encoding = Text.Encoding.GetEncoding(28591)
            Dim Reply As String = Latin1.GetString(Udp.Receive(From))
            Dim Count As Integer = CInt(Split(Split(Reply, "CLIENTCOUNT: ")(1), vbCrLf)(0))
            ' A long list of clients comes in several datagrams, until CLIENTCOUNT are there.
            Do While UBound(Split(Reply, "CLIENT: ")) < Count
                Reply = Reply & Latin1.GetString(Udp.Receive(From))
            Loop
            Console.Write(Reply)
        Catch ex As Exception
            Console.Write("ERROR: no server answers at " & Target(0) & ":" & Target(1) & vbCrLf)
        End Try
    End Sub
End Module
