Imports System
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Public Class classRCON

    ''' <summary>
    ''' Replaced by a fresh socket on each RCON_Connect, since a closed Socket cannot be connected
    ''' again.
    ''' </summary>
    Private _Socket As New Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp)
    Private _Socket_EndPoint As IPEndPoint

    ''' <summary>
    ''' Incremented before each send, so the first request carries 1; reconnecting does not reset
    ''' it.
    ''' </summary>
    Private _RCON_RequestID As Integer

    ''' <summary>
    ''' Holds up to 4097 bytes (upper bound 4096): the packet being read plus any bytes that arrived
    ''' after it.
    ''' </summary>
    Private Buffer(4096) As Byte
    ' Bytes of the next packets that a read brought in after the packet it returned.
    Private Pending As Integer

    Public ReadOnly Property Connected() As Boolean
        Get
            Return _Socket.Connected
        End Get
    End Property

    ''' <summary>
    ''' Returns Length + 1 bytes, Source(Start) through Source(Start + Length), e.g. Start 2 and
    ''' Length 3 copy indexes 2 to 5; it returns Nothing unless Source reaches past Start + Length.
    ''' </summary>
    Private Function GetBytes(ByVal Source() As Byte, ByVal Start As Integer, ByVal Length As Integer) As Byte()
        Try
            If Source.Length > Start + Length Then
                Dim x As Integer
                Dim Result(Length) As Byte
                For x = Start To Start + Length
                    Result(x - Start) = Source(x)
                Next x
                Return Result
            Else
                Return Nothing
            End If
        Catch ex As Exception
            Console.WriteLine(ex.ToString)
        End Try
    End Function

    ''' <summary>
    ''' Concatenates the byte arrays in order, e.g. {1,2} and {3} give {1,2,3}, growing the result
    ''' one byte per copy with ReDim Preserve; all-empty input gives Nothing.
    ''' </summary>
    Private Function CreateCommand(ByVal Param()() As Byte) As Byte()
        Try
            Dim X1 As Integer
            Dim y1 As Integer
            Dim Temp As Integer = 0
            Dim Result() As Byte
            For X1 = 0 To UBound(Param, 1)
                For y1 = 0 To UBound(Param(X1), 1)
                    ReDim Preserve Result(Temp)
                    Result(Temp) = Param(X1)(y1)
                    Temp = Temp + 1
                Next y1
            Next X1
            Return Result
        Catch ex As Exception

        End Try
    End Function

    ''' <summary>
    ''' Only an IP literal is accepted, because IPAddress.Parse does no DNS lookup; a host name or a
    ''' refused connection returns False.
    ''' </summary>
    Public Function RCON_Connect(ByVal IP As String, ByVal Port As Integer) As Boolean
        Try
            _Socket.Close()
            ' Cleared so bytes left over from the old connection are never parsed as a reply on
            ' the new one.
            Pending = 0
            _Socket = New Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp)
            _Socket_EndPoint = New IPEndPoint(System.Net.IPAddress.Parse(IP), Port)
            _Socket.Connect(_Socket_EndPoint)
            Return True
        Catch ex As Exception
            _Socket.Close()
            Return False
        End Try
    End Function

    Public Function RCON_Disconnect() As Boolean
        Try
            _Socket.Close()
            Return True
        Catch ex As Exception

        End Try
    End Function

    ''' <summary>
    ''' Builds one request: a 4-byte length, a 4-byte request ID, a 4-byte Command, then Param1 and
    ''' Param2 as ASCII with one null terminator each, with integers in the machine's byte order.
    ''' The length counts everything after itself, e.g. "status" and "" give 4 + 4 + 7 + 1 = 16, a
    ''' 20-byte packet. Returns True only if the socket was connected and the send did not throw.
    ''' </summary>
    Public Function RCON_Send(ByVal Param1 As String, ByVal Param2 As String, Optional ByVal Command As Integer = 3) As Boolean
        Try
            Dim RequestID() As Byte
            Dim PacketLength() As Byte

            _RCON_RequestID = _RCON_RequestID + 1
            RequestID = BitConverter.GetBytes(_RCON_RequestID)
            Dim _Command() As Byte = BitConverter.GetBytes(Command)
            ' ASCII encoding turns any non-ASCII character into ?.
            Dim _String1() As Byte = ASCIIEncoding.ASCII.GetBytes(Param1 & vbNullChar)
            _String1(UBound(_String1)) = 0
            Dim _String2() As Byte = ASCIIEncoding.ASCII.GetBytes(Param2 & vbNullChar)
            _String2(UBound(_String2)) = 0
            PacketLength = BitConverter.GetBytes(RequestID.Length + _Command.Length + _String1.Length + _String2.Length)
            Dim Param()() As Byte = {PacketLength, RequestID, _Command, _String1, _String2}
            Return RCON_Socket_Send(CreateCommand(Param))
        Catch ex As Exception

        End Try
    End Function

    ''' <summary>
    ''' Returns the next whole packet, or Nothing if reading or parsing threw, e.g. when the body
    ''' has fewer than two null-separated parts.
    ''' </summary>
    Public Function RCON_Receive() As classRCON_Response
        Try
            Dim n As Integer = 0
            Dim PacketLength As Integer
            Dim ServerDataResponseValue As Integer
            Dim ID As Integer
            Dim data As String()
            Dim string1 As String
            Dim string2 As String
            Dim BytesRead As Integer = Pending
            Dim Got As Integer = -1
            ' One whole packet a call: reads until the buffer holds the length and that many bytes,
            ' and keeps what follows for the next call, as a login's two answers come in one read.
            Do While Got <> 0 And (BytesRead < 4 OrElse BytesRead < 4 + BitConverter.ToInt32(Buffer, 0))
                ' When Pending already holds a whole packet, no read happens; a Got of 0 means the
                ' peer closed, which ends the loop with whatever has arrived.
                Got = _Socket.Receive(Buffer, BytesRead, Buffer.Length - BytesRead, SocketFlags.None)
                BytesRead += Got
            Loop
            If n = 0 Then
                PacketLength = BitConverter.ToInt32(Buffer, 0)
                ID = BitConverter.ToInt32(Buffer, 4)
                ServerDataResponseValue = BitConverter.ToInt32(Buffer, 8)
                ' The header fields sit at offsets 0, 4 and 8 and the body starts at 12; Min keeps
                ' the body within the bytes actually read if the connection closed mid-packet.
                data = Split(System.Text.Encoding.ASCII.GetString(Buffer, 12, Math.Min(BytesRead, 4 + PacketLength) - 12), vbNullChar)
            Else
                data = Split(System.Text.Encoding.ASCII.GetString(Buffer, 0, BytesRead), vbNullChar)
            End If
            ' E.g. 30 bytes read for a packet whose length field is 10: that packet ends at byte
            ' 14, so 16 bytes move to the front for the next call.
            Pending = Math.Max(BytesRead - 4 - PacketLength, 0)
            Array.Copy(Buffer, BytesRead - Pending, Buffer, 0, Pending)
            string1 = string1 + data(0)
            string2 = string2 + data(1)
            Return New classRCON_Response(PacketLength, ID, ServerDataResponseValue, string1, string2)
        Catch ex As Exception
            Console.WriteLine(ex.ToString)
        End Try
    End Function

    Private Function RCON_Socket_Send(ByVal Bytes() As Byte) As Boolean
        Try
            If _Socket.Connected Then
                _Socket.Send(Bytes)
                Return True
            End If
        Catch ex As Exception
            Console.Write(ex.ToString)
        End Try
    End Function

    ''' <summary>
    ''' Read-only result of one RCON_Receive; String1 and String2 read as empty rather than Nothing.
    ''' </summary>
    Public Class classRCON_Response

        Private _PacketLength As Integer
        Private _RequestID As Integer
        Private _Command As Integer
        Private _String1 As String
        Private _String2 As String

        Public ReadOnly Property PacketLength() As Integer
            Get
                Return _PacketLength
            End Get
        End Property

        Public ReadOnly Property RequestID() As Integer
            Get
                Return _RequestID
            End Get
        End Property
        Public ReadOnly Property Command() As Integer
            Get
                Return _Command
            End Get
        End Property
        Public ReadOnly Property [String1]() As String
            Get
                If _String1 IsNot Nothing Then
                    Return _String1
                Else
                    Return String.Empty
                End If
            End Get
        End Property
        Public ReadOnly Property [String2]() As String
            Get
                If _String2 IsNot Nothing Then
                    Return _String2
                Else
                    Return String.Empty
                End If
            End Get
        End Property

        Public Sub New(ByVal PacketLength As Integer, ByVal RequestID As Integer, ByVal Command As Integer, ByVal String1 As String, ByVal String2 As String)
            _PacketLength = PacketLength
            _RequestID = RequestID
            _Command = Command
            _String1 = String1
            _String2 = String2
        End Sub

    End Class

End Class
