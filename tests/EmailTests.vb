''' <summary>
''' The Email Settings window, run on a thread of its own, and EmailUpdate's repeat rule, against
''' the test's SMTP listener.
''' </summary>
Public Class EmailTests
    Implements IDisposable
    Private Form As frmEmailSettings
    Private FormThread As Thread

    Public Sub New()
        Init()
        Settings.EmailEnable = False
        Settings.EmailTo = "old@example.com"
        Settings.EmailSMTP = "127.0.0.1"
        Settings.EmailTimeouts = "2"
        Settings.EmailPort = 25
        SaveSetting(APPNAME, "Email", "To", "old@example.com")
    End Sub

    ''' <summary>
    ''' The window closes after each test, also after a failed assert.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Tests whose save closed the window have a finished thread here, so only a window still
        ' open is closed.
        If Not FormThread Is Nothing AndAlso FormThread.IsAlive Then
            ' Close has to run on the window's own thread, hence BeginInvoke; the join is bounded
            ' so that a stuck window cannot hang the run.
            If Form.IsHandleCreated Then Form.BeginInvoke(New MethodInvoker(AddressOf Form.Close))
            FormThread.Join(5000)
        End If
    End Sub

    Private Sub OpenWindow(ByVal Fill As Action)
        Dim Shown As Boolean
        Form = New frmEmailSettings
        AddHandler Form.Shown, Sub() Shown = True
        ' Application.Run gives the window a message loop on this thread, and the test reaches its
        ' controls only through Invoke.
        FormThread = New Thread(Sub() Application.Run(Form))
        FormThread.Start()
        ' Load fills the repeat list and then the fields from Settings; Shown comes after it.
        Assert.True(WaitFor(Function() Shown))
        Form.Invoke(Sub()
                        Form.chkEnable.Checked = True
                        Form.txtTo.Text = "admin@example.com"
                        Form.txtSMTP.Text = "127.0.0.1"
                        Form.txtPort.Text = "25"
                        Form.txtTimeOuts.Value = 3
                        Form.cmbSendRepeat.Text = "1 Hour"
                        ' Fill runs last, on the window's thread, so a test's values replace the
                        ' defaults set just above.
                        Fill()
                    End Sub)
    End Sub

    <Fact>
    Public Sub SaveWritesTheSettingsAndTheRegistry()
        OpenWindow(Sub()
                   End Sub)
        Form.Invoke(Sub() Form.cmdSave.PerformClick())

        ' A successful save closes the window, which ends Application.Run and so the thread.
        Assert.True(FormThread.Join(5000))
        Assert.Equal(New Object() {True, "admin@example.com", "127.0.0.1", 25, "3", "1 Hour"}, New Object() {Settings.EmailEnable, Settings.EmailTo, Settings.EmailSMTP, Settings.EmailPort, Settings.EmailTimeouts, Settings.EmailRepeat})
        ' The repeat choice is kept under the registry name "Freq".
        Assert.Equal(New String() {"True", "admin@example.com", "3", "1 Hour"}, New String() {GetSetting(APPNAME, "Email", "Enable"), GetSetting(APPNAME, "Email", "To"), GetSetting(APPNAME, "Email", "Timeouts"), GetSetting(APPNAME, "Email", "Freq")})
        Settings.EmailEnable = False
    End Sub

    <Theory>
    <InlineData("", "25")>
    <InlineData("admin@example.com", "70000")>
    Public Sub RefusedFieldKeepsTheWindowOpenAndSavesNothing(ByVal ToAddress As String, ByVal Port As String)
        OpenWindow(Sub()
                       Form.txtTo.Text = ToAddress
                       Form.txtPort.Text = Port
                   End Sub)
        Using Boxes As New MessageBoxCloser
            ' BeginInvoke returns at once, so the test thread can wait for the box while the click
            ' handler is still held inside it.
            Form.BeginInvoke(New MethodInvoker(AddressOf Form.cmdSave.PerformClick))
            Assert.True(WaitFor(Function() Boxes.Count = 1))
        End Using

        ' The thread still running after half a second means the window stayed open.
        Assert.False(FormThread.Join(500))
        Assert.Equal("old@example.com", Settings.EmailTo)
        Assert.Equal("old@example.com", GetSetting(APPNAME, "Email", "To"))
    End Sub

    <Fact>
    Public Sub SaveWithNotificationsOffKeepsAPortThatIsNoNumberAsZero()
        OpenWindow(Sub()
                       Form.chkEnable.Checked = False
                       ' With notifications off, an empty port is accepted and stored as the
                       ' number 0, and as "0" in the registry.
                       Form.txtPort.Text = ""
                   End Sub)
        Form.Invoke(Sub() Form.cmdSave.PerformClick())

        Assert.True(FormThread.Join(5000))
        Assert.Equal(New Object() {False, 0, "0"}, New Object() {Settings.EmailEnable, Settings.EmailPort, GetSetting(APPNAME, "Email", "Port")})
    End Sub

    <Fact>
    Public Sub TestSendsTheTestMessage()
        Dim Mail As SmtpListener = MailListener()
        OpenWindow(Sub()
                   End Sub)
        Using Boxes As New MessageBoxCloser
            Form.BeginInvoke(New MethodInvoker(AddressOf Form.cmdTest.PerformClick))
            Assert.True(WaitFor(Function() Boxes.Count = 1))
        End Using

        ' The mail is counted once the box is there, so the send has finished before the box
        ' shows.
        Assert.Equal(1, Mail.Messages.Count)
        Assert.Contains("Test Message!", Mail.Messages(0))
    End Sub

    <Theory>
    <InlineData("30 Minutes", 10, False)>
    <InlineData("30 Minutes", 40, True)>
    <InlineData("24 Hours", 600, False)>
    <InlineData("Send only once", 600, False)>
    <InlineData("Send only once", -1, True)>
    Public Sub EmailUpdateRepeatsAsItsRuleSays(ByVal Repeat As String, ByVal MinutesAgo As Integer, ByVal Sent As Boolean)
        Dim Mail As SmtpListener = MailListener()
        Dim s As New clsServer
        s.GameName = "Quake 3"
        s.Address = "127.0.0.1"
        s.GamePort = 27960
        s.TimedOut = 2
        ' For -1, LastNotify keeps the value a new clsServer has.
        If MinutesAgo >= 0 Then s.LastNotify = Now.AddMinutes(-MinutesAgo).ToString
        Settings.EmailRepeat = Repeat
        Settings.EmailEnable = True
        ' Finally turns notifications off again even when EmailUpdate throws, so that later tests
        ' send nothing.
        Try
            EmailUpdate(s)
        Finally
            Settings.EmailEnable = False
        End Try

        Assert.Equal(If(Sent, 1, 0), Mail.Messages.Count)
    End Sub
End Class
