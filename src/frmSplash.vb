''' <summary>
''' Shown on its own thread while the program loads. frmMain closes it through Invoke.
''' </summary>
Partial Public Class frmSplash
    Inherits System.Windows.Forms.Form
#Region " Windows Form Designer generated code "

    <System.Diagnostics.DebuggerStepThrough()> Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

    End Sub

#End Region

    Private Sub frmSplash_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' The form is created before Main sets APPNAME, so the text is filled in here.
        lblTitle.Text = APPNAME
        lblVersion.Text = "Version " & APPVER.ToString & vbCrLf & "Loading..."
    End Sub
End Class
