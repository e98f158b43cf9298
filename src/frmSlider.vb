''' <summary>
''' A pop-up run by clsSlider on a thread of its own. It sits at the bottom right of the working
''' area, one form height higher for each slot above 1, and closes itself after a few seconds or on
''' a click, which frees its slot.
''' </summary>
Partial Public Class frmSlider
    Inherits System.Windows.Forms.Form
#Region " Windows Form Designer generated code "

    <System.Diagnostics.DebuggerStepThrough()> Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

    End Sub

#End Region

    Private Slot As Integer

    Public Sub Init(ByVal title As String, ByVal text As String, ByVal server As clsServer, ByVal slot As Integer)
        lblTitle.Text = title
        lblText.Text = text
        Me.Slot = slot
    End Sub

    Private Sub frmSlider_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Placed once the form has its final size.
        Dim wa As Rectangle = Screen.PrimaryScreen.WorkingArea
        Me.Location = New Point(wa.Right - Me.Width, wa.Bottom - Me.Height * Slot)
        tmrClose.Start()
    End Sub

    Private Sub Slider_Close(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tmrClose.Tick, MyBase.Click, lblTitle.Click, lblText.Click
        ' The timer keeps running: Mono ignores Close while a modal window elsewhere disables the
        ' slider, and the next tick tries again.
        Me.Close()
    End Sub
End Class
