' Lists the entries of Settings.MsgHistory in lstHistory, one row per entry with its stamp and
' message text. Loading the form sets LastCount to 1 and calls Render, which fills the list from
' LastCount up to the current count.
Partial Public Class frmMessageLog
    Inherits System.Windows.Forms.Form
    Dim LastCount As Integer
#Region " Windows Form Designer generated code "

    <System.Diagnostics.DebuggerStepThrough()> Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

    End Sub

#End Region

    Private Sub cmdClose_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdClose.Click
        Me.Close()
    End Sub

    Private Sub Render()
        Dim X As Integer
        Dim Item As ListViewItem
        Dim Message As clsHistory

        Me.lstHistory.Items.Clear()
        If Settings.MsgHistory.Count > 0 Then
            ' Indexes run from the newest down to LastCount, each inserted at the top, so rows end
            ' in ascending order: with Count 3 and LastCount 1, the rows read 1, 2, 3.
            For X = Settings.MsgHistory.Count To LastCount Step -1
                Message = CType(Settings.MsgHistory.Item(X), clsHistory)
                Item = New ListViewItem(CStr(Message.Stamp))
                Item.SubItems.Add(Message.Message)
                lstHistory.Items.Insert(0, Item)
            Next
        End If
        ' Records the index just past the last entry shown.
        LastCount = Settings.MsgHistory.Count + 1
    End Sub

    Private Sub frmMessageLog_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        LastCount = 1
        Render()
    End Sub
End Class
