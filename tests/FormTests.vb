''' <summary>
''' The details window and the pop-up slider, each running on a thread of its own.
''' </summary>
Public Class FormTests
    Public Sub New()
        Init()
    End Sub

    <Fact>
    Public Sub DetailsShowTheAnswerAndThenTheTimeout()
        Dim Port As Integer = FreePort()
        ' A new list, so friends that earlier tests added cannot color these rows.
        Settings.Friends = New Collection
        AddFriend("Bob")
        ' Alice has a color of her own, while Bob keeps the default Settings.FriendColor.
        With AddFriend("Alice")
            .UseColor = True
            .FriendColor = Color.Orange.ToArgb
        End With

        ' The two players get score 10 and ping 50, and 11 and 51, from the State helper.
        Using gs As New GameServer("gamespy4", Port, State("Bob", "Alice"))
            Dim s As clsServer = NewServer("Battlefield 2", Port)
            Dim Details As New frmServerDetails(s)
            ' The server reaches the window through this field, and closing the window sets it
            ' back to Nothing, as the end of the test checks.
            s.ServerDetails = Details
            Dim t As New Thread(Sub() Application.Run(Details))
            t.Start()
            Try
                Assert.True(WaitFor(Function() Details.IsHandleCreated))

                s.ServerProtocol.Query()
                ' Read on the window's thread, which fills the players and then the settings in one go.
                Assert.True(WaitFor(Function() CInt(Details.Invoke(Function() Details.lstPlayers.Items.Count)) = 2))
                Assert.Contains("Name: Test Server", Details.lblInfo.Text)
                Assert.Contains("Players: 2/16", Details.lblInfo.Text)
                With Details.lstPlayers
                    Assert.Equal(New String() {"Bob", "10", "50"}, New String() {.Items(0).Text, .Items(0).SubItems(1).Text, .Items(0).SubItems(2).Text})
                    Assert.Equal(Color.FromArgb(Settings.FriendColor), .Items(0).ForeColor)
                    ' ARGB values are compared because Color equality also compares names, and
                    ' Color.Orange is a named color while the list item's color may not be.
                    Assert.Equal(Color.Orange.ToArgb, .Items(1).ForeColor.ToArgb)
                End With
                Assert.Contains(Details.lstSettings.Items.Cast(Of ListViewItem), Function(i) i.Text = "mapname" And i.SubItems(1).Text = "dm6")

                ' Silent is set on the running server's state, so the next query gets no answer.
                gs.State.Silent = True
                s.ServerProtocol.Query()
                Assert.True(WaitFor(Function() Details.lblInfo.Text.Contains("The server does not answer.")))

                Details.Invoke(Sub() Details.cmdClose.PerformClick())
                Assert.True(t.Join(5000))
                Assert.Null(s.ServerDetails)
            Finally
                ' After a failed assert the window may still be open; it is closed on its own
                ' thread so that the join can end.
                If t.IsAlive And Details.IsHandleCreated Then Details.BeginInvoke(New MethodInvoker(AddressOf Details.Close))
                t.Join(5000)
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub QueuedMessageShowsInASliderUntilClicked()
        Dim Slide As frmSlider = Nothing
        Dim Area As Rectangle = Screen.PrimaryScreen.WorkingArea
        Slider.Queue("Title", "Text of the message")

        Assert.True(WaitFor(Function()
                                ' A new snapshot is taken on each try, because other threads open
                                ' and close windows meanwhile.
                                Slide = Forms().OfType(Of frmSlider).FirstOrDefault(Function(f) f.lblTitle.Text = "Title")
                                Return Not Slide Is Nothing AndAlso Slide.IsHandleCreated
                            End Function))
        Assert.Equal("Text of the message", Slide.lblText.Text)
        ' Bottom right of the working area, one slider height above the other for each slot.
        Assert.Equal(Area.Right, Slide.Right)
        ' Whatever slot the slider took, its distance from the bottom is a whole number of slider
        ' heights.
        Assert.Equal(0, (Area.Bottom - Slide.Bottom) Mod Slide.Height)

        ' OnClick is protected, so reflection raises the label's Click as a user's click would.
        Slide.Invoke(Sub() GetType(Control).GetMethod("OnClick", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(Slide.lblText, New Object() {EventArgs.Empty}))
        Assert.True(WaitFor(Function() Slide.IsDisposed))
    End Sub
End Class
