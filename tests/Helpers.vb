Imports System.Reflection

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' What the tests share: the program's start as Main does it up to the windows (through its own
''' private routines), a main window that is never shown, to which servers are added as frmMain adds
''' them, and ways to wait for threads and to answer dialogs.
''' </summary>
Friend Module Helpers
    Friend Main As frmMain
    Private Started As Boolean

    Friend Sub Init()
        If Started Then Exit Sub
        Started = True
        APPNAME = "MireRen Tests"
        ' Each run starts from the program's defaults, not from paths an earlier run saved elsewhere.
        Try
            DeleteSetting(APPNAME)
        Catch ex As ArgumentException
        End Try
        Settings.MsgHistory = New Collection
        CallPrivate("InitGames")
        CallPrivate("LoadSettings")
        Games.AddGame("Test Source Game", 27015, clsGame.EnumEngine.Source, 0, "css", False)
        Settings.QueryRetry = 1
        ' Tray balloons rather than sliders, so that the tests' events fill no slider slots.
        Settings.VisType = 0
        Main = New frmMain
    End Sub

    Friend Sub CallPrivate(ByVal Name As String)
        GetType(frmMain).Assembly.GetType("MireRen.modMain").GetMethod(Name, BindingFlags.NonPublic Or BindingFlags.Static).Invoke(Nothing, Nothing)
    End Sub

    ''' <summary>
    ''' A free port that no earlier test of the run was given, so that each server's ServerID is new
    ''' to frmMain.
    ''' </summary>
    Friend Function FreePort() As Integer
        Do
            Dim l As New TcpListener(IPAddress.Loopback, 0)
            l.Start()
            FreePort = CType(l.LocalEndpoint, IPEndPoint).Port
            l.Stop()
        Loop Until Given.Add(FreePort)
    End Function
    Private Given As New HashSet(Of Integer)

    ''' <summary>
    ''' A server of that game at 127.0.0.1:port, given its row and protocol by frmMain.
    ''' </summary>
    Friend Function NewServer(ByVal GameName As String, ByVal Port As Integer) As clsServer
        Dim s As New clsServer
        s.GameName = GameName
        s.Address = "127.0.0.1"
        s.GamePort = Port
        s.QueryPort = Port
        Main.AddServer(s)
        Return s
    End Function

    Friend Function State(ByVal ParamArray Players() As String) As ServerState
        Dim st As New ServerState
        st.Name = "Test Server"
        st.Map = "dm6"
        st.MaxPlayers = 16
        For Each p As String In Players
            st.Players.Add(New StubPlayer(p, 10 + st.Players.Count, 50 + st.Players.Count))
        Next
        Return st
    End Function

    Friend Function AddFriend(ByVal Name As String, Optional ByVal PartialMatch As Boolean = False, Optional ByVal CaseSensitive As Boolean = False) As clsFriend
        Dim f As New clsFriend
        f.FriendName = Name
        f.PartialMatch = PartialMatch
        f.CaseSensitive = CaseSensitive
        Settings.Friends.Add(f)
        Return f
    End Function

    Friend Function WaitFor(ByVal Condition As Func(Of Boolean), Optional ByVal Seconds As Integer = 10) As Boolean
        Dim Until As Date = Now.AddSeconds(Seconds)
        Do Until Condition()
            If Now > Until Then Return False
            Thread.Sleep(50)
        Loop
        Return True
    End Function

    ''' <summary>
    ''' The open windows at this moment: other threads open and close theirs meanwhile.
    ''' </summary>
    Friend Function Forms() As Form()
        Do
            Try
                Return Application.OpenForms.Cast(Of Form).ToArray
            Catch ex As InvalidOperationException
            End Try
        Loop
    End Function

    Friend Function OpenForm(Of T As Form)() As T
        For Each f As Form In Forms()
            If TypeOf f Is T Then Return CType(f, T)
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Waits on another thread for a window of type T to open, then clicks the button that Pick
    ''' chooses on it.
    ''' </summary>
    Friend Sub Answer(Of T As Form)(ByVal Pick As Func(Of T, Button))
        Dim th As New Thread(Sub()
                                 Dim f As T = Nothing
                                 If WaitFor(Function()
                                                f = OpenForm(Of T)()
                                                Return Not f Is Nothing AndAlso f.IsHandleCreated
                                            End Function) Then
                                     f.Invoke(Sub() Pick(f).PerformClick())
                                 End If
                             End Sub)
        th.IsBackground = True
        th.Start()
    End Sub

    ''' <summary>
    ''' Closes the message boxes that the code under test shows, and counts each once: a closed box
    ''' can stay a while in OpenForms.
    ''' </summary>
    Friend Class MessageBoxCloser
        Implements IDisposable
        Private Running As Boolean = True
        Private Closed As New List(Of Form)

        Friend ReadOnly Property Count As Integer
            Get
                Return Closed.Count
            End Get
        End Property

        Friend Sub New()
            Dim th As New Thread(Sub()
                                     Do While Running
                                         For Each f As Form In Forms()
                                             If f.GetType.Name.Contains("MessageBox") AndAlso f.IsHandleCreated AndAlso Not Closed.Contains(f) Then
                                                 f.Invoke(Sub() f.Close())
                                                 Closed.Add(f)
                                             End If
                                         Next
                                         Thread.Sleep(50)
                                     Loop
                                 End Sub)
            th.IsBackground = True
            th.Start()
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Running = False
        End Sub
    End Class

    ''' <summary>
    ''' A UDP server on 127.0.0.1 that answers each datagram with the given packets, for replies
    ''' that the stand-in server does not give.
    ''' </summary>
    Friend Class Replier
        Implements IDisposable
        Private Udp As UdpClient

        Friend Sub New(ByVal Port As Integer, ByVal Packets() As String)
            Udp = New UdpClient(New IPEndPoint(IPAddress.Loopback, Port))
            Dim th As New Thread(Sub()
                                     Dim From As New IPEndPoint(IPAddress.Any, 0)
                                     Try
                                         Do
                                             Udp.Receive(From)
                                             For Each p As String In Packets
                                                 Udp.Send(Text.Encoding.GetEncoding(28591).GetBytes(p), p.Length, From)
                                             Next
                                         Loop
                                     Catch ex As Exception
                                     End Try
                                 End Sub)
            th.IsBackground = True
            th.Start()
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Udp.Close()
        End Sub
    End Class

    ''' <summary>
    ''' The SMTP listener of the run, emptied of the messages of earlier tests.
    ''' </summary>
    Friend Function MailListener() As SmtpListener
        If Listener Is Nothing Then Listener = New SmtpListener
        Listener.Messages.Clear()
        Return Listener
    End Function
    Private Listener As SmtpListener

    ''' <summary>
    ''' A small SMTP listener on 127.0.0.1 port 25, where the program sends its mail; it keeps the
    ''' text of each message.
    ''' </summary>
    Friend Class SmtpListener
        Friend Messages As New List(Of String)
        Private Listener As New TcpListener(IPAddress.Loopback, 25)

        Friend Sub New()
            Listener.Start()
            Dim th As New Thread(AddressOf Accept)
            th.IsBackground = True
            th.Start()
        End Sub

        Private Sub Accept()
            Dim Client As TcpClient
            Dim Line As String
            Dim Text As String
            Try
                Do
                    Client = Listener.AcceptTcpClient
                    Dim Reader As New IO.StreamReader(Client.GetStream)
                    Dim Writer As New IO.StreamWriter(Client.GetStream)
                    Writer.NewLine = vbCrLf
                    Writer.AutoFlush = True
                    Writer.WriteLine("220 test")
                    Do
                        Line = Reader.ReadLine
                        If Line Is Nothing Then Exit Do
                        Select Case UCase(Left(Line, 4))
                            Case "DATA"
                                Writer.WriteLine("354 go on")
                                Text = ""
                                Do
                                    Line = Reader.ReadLine
                                    If Line Is Nothing OrElse Line = "." Then Exit Do
                                    Text = Text & Line & vbCrLf
                                Loop
                                Messages.Add(Text)
                                Writer.WriteLine("250 OK")
                            Case "QUIT"
                                Writer.WriteLine("221 bye")
                                Exit Do
                            Case Else
                                Writer.WriteLine("250 OK")
                        End Select
                    Loop
                    Client.Close()
                Loop
            Catch ex As Exception
            End Try
        End Sub
    End Class
End Module
