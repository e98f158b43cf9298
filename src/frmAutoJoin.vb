''' <summary>
''' Asked by JoinGame when the server is full. Each button closes the dialog with its own result:
''' Queue gives OK, Join Anyway gives Ignore and Cancel gives Cancel.
''' </summary>
Partial Public Class frmAutoJoin
    Inherits System.Windows.Forms.Form
#Region " Windows Form Designer generated code "

    <System.Diagnostics.DebuggerStepThrough()> Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

    End Sub

#End Region
End Class
