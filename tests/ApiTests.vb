Imports System.Xml

''' <summary>
''' The public calls that no window uses: RCON, crypto, the listener, the XML helpers, the dump and
''' the logs.
''' </summary>
Public Class ApiTests
    Public Sub New()
        Init()
    End Sub

    <Fact>
    Public Sub RconLogsInOnlyWithThePasswordAndRunsACommand()
        Dim Port As Integer = FreePort()
        Dim st As ServerState = State("Bob")
        st.Password = "secret"
        Using gs As New GameServer("rcon", Port, st)
            Dim Wrong As New classRCON
            Assert.True(Wrong.RCON_Connect("127.0.0.1", Port))
            ' The third argument 3 is the Source RCON login type, and the 2 used for "status"
            ' below is its command type; "guess" is not the password set on the state above.
            Wrong.RCON_Send("guess", "", 3)
            ' The login is answered by an empty response and the login's answer, in one read.
            Assert.Equal(0, Receive(Wrong).Command)
            ' The second packet of the pair carries request ID -1, which is how the refused login
            ' shows, where the right password below gives back ID 1.
            Assert.Equal(-1, Receive(Wrong).RequestID)
            Wrong.RCON_Disconnect()

            Dim Rcon As New classRCON
            Assert.True(Rcon.RCON_Connect("127.0.0.1", Port))
            Rcon.RCON_Send("secret", "", 3)
            Assert.Equal(0, Receive(Rcon).Command)
            Dim Reply As classRCON.classRCON_Response = Receive(Rcon)
            ' Both values are compared as one array so that a failure shows both: the login's
            ' answer has request ID 1 and type 2.
            Assert.Equal(New Integer() {1, 2}, New Integer() {Reply.RequestID, Reply.Command})
            Rcon.RCON_Send("status", "", 2)
            Reply = Receive(Rcon)
            Assert.Equal(2, Reply.RequestID)
            Assert.Contains("map     : dm6", Reply.String1)
            ' State("Bob") gives its first player score 10 and ping 50, so the status text lists
            ' "Bob" 10 50, with the map dm6 from the same helper.
            Assert.Contains("""Bob"" 10 50", Reply.String1)
            Rcon.RCON_Disconnect()
        End Using
    End Sub

    ''' <summary>
    ''' The next response, which must come within 5 seconds.
    ''' </summary>
    Private Function Receive(ByVal Rcon As classRCON) As classRCON.classRCON_Response
        ' The blocking receive runs on a task so that a server that never answers fails the assert
        ' after 5 seconds rather than hanging the test; the task itself is left running then.
        Dim t As Tasks.Task(Of classRCON.classRCON_Response) = Tasks.Task.Run(Function() Rcon.RCON_Receive)
        Assert.True(t.Wait(5000))
        Return t.Result
    End Function

    <Fact>
    Public Sub DecryptGivesBackWhatEncryptHid()
        Dim c As New clsCrypto
        ' The second argument is the key, and the same key must be given to decrypt.
        Dim Hidden As String = c.EncryptString("rcon password", "password")

        Assert.NotEqual("rcon password", Hidden)
        Assert.Equal("rcon password", c.DecryptString(Hidden, "password"))
    End Sub

    <Fact>
    Public Sub WebServerTakesAConnection()
        Dim Port As Integer = FreePort()
        ' No start call follows, so the test relies on the constructor alone to have the listener
        ' accepting.
        Dim w As New WebServer(Port)
        Using Client As New TcpClient
            Client.Connect("127.0.0.1", Port)
            Assert.True(Client.Connected)
        End Using
    End Sub

    Private Function Command() As XmlDocument
        Command = New XmlDocument
        ' The text from DecodeString is cut at its trailing NUL characters before loading, because
        ' the XML parser does not accept them; the function's own name holds the result.
        Command.LoadXml(DecodeString(CreateCommand("JOIN", "first", "second")).TrimEnd(ChrW(0)))
    End Function

    <Fact>
    Public Sub CreateCommandReadsBackWithItsParametersAndPayload()
        Dim Doc As XmlDocument = Command()
        Assert.Equal("JOIN", XMLGetCommand(Doc))
        Assert.Equal(2, XMLGetParamCount(Doc))
        ' Parameters are counted from 0, so "second", the later of the two, is at index 1.
        Assert.Equal("second", XMLGetParam(Doc, 1))

        ' A parameter has no payload until a PAYLOAD child is appended to it, and an index past
        ' the two parameters also gives Nothing.
        Assert.Null(XmlGetParamPayload(Doc, 1))
        Doc.SelectSingleNode("//PARAMETER[@INDEX=1]").AppendChild(Doc.CreateElement("PAYLOAD"))
        Assert.Equal("PAYLOAD", XmlGetParamPayload(Doc, 1).Name)
        Assert.Null(XmlGetParamPayload(Doc, 5))
    End Sub

    <Fact>
    Public Sub CopyAttributeCopiesOnlyAnAttributeThatIsThere()
        Dim Doc As XmlDocument = Command()
        Dim Copy As XmlElement = Doc.CreateElement("COPY")

        ' The attribute is copied and True returned only when the source has it; for MISSING
        ' nothing is added to the copy, as the last assert checks.
        Assert.True(XMLCopyAttribute(Doc.DocumentElement, Copy, "COMMAND"))
        Assert.Equal("JOIN", XMLGetAttributeText(Copy, "COMMAND"))
        Assert.False(XMLCopyAttribute(Doc.DocumentElement, Copy, "MISSING"))
        Assert.False(XMLAttributeValueExists(Copy, "MISSING"))
    End Sub

    <Fact>
    Public Sub DumpAndLogsWriteTheirFiles()
        Dim Dump As String = IO.Path.GetTempFileName
        Dim Log As String = IO.Path.GetTempFileName
        Dim History As String = IO.Path.GetTempFileName
        Dim s As New clsServer
        s.ServerName = "Test Server"

        DumpPacket(Dump, "old")
        ' The second dump replaces "old", and each character is written as one Latin-1 byte,
        ' giving 255, 255, 255, 255, 120.
        DumpPacket(Dump, "ÿÿÿÿx")
        ' WriteToLog appends exactly the text given, adding no line break of its own.
        WriteToLog(Log, "a")
        WriteToLog(Log, "b" & vbCrLf)
        ' AppendLog writes only while Logging is on; Finally turns it off again so that later
        ' tests leave no lines in this file.
        Settings.Logging = True
        Settings.LogFile = History
        Try
            AppendLog("Loaded")
            AppendLog("Down", s)
        Finally
            Settings.Logging = False
        End Try

        Assert.Equal(New Byte() {255, 255, 255, 255, 120}, IO.File.ReadAllBytes(Dump))
        Assert.Equal("ab" & vbCrLf, IO.File.ReadAllText(Log))
        Dim Lines() As String = IO.File.ReadAllLines(History)
        Assert.Equal(2, Lines.Length)
        Assert.EndsWith(" : Loaded", Lines(0))
        ' With a server, its ServerName comes between the time and the message.
        Assert.EndsWith(" : Test Server : Down", Lines(1))
        For Each f As String In New String() {Dump, Log, History}
            IO.File.Delete(f)
        Next
    End Sub
End Class
