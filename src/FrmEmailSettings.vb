' Edits the email notification settings in a dialog. Load fills the repeat list and then calls
' Init, which copies the shared Settings values into the controls. Save runs CheckFields, writes
' each value through SaveSetting under the APPNAME "Email" section, copies the same values into
' Settings, and closes with OK. Test runs CheckFields with force set and sends a plain-text
' message through SmtpMail to the entered address.
Option Explicit On 

Imports VB = Microsoft.VisualBasic
Imports System.Data.OleDb
Imports System.Web.Mail

Public Class frmEmailSettings
    Inherits System.Windows.Forms.Form

    Public Sub New()
        MyBase.New()
        InitializeComponent()
    End Sub

    Private Sub cmdCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdCancel.Click
        ' Nothing is written here, so both the stored values and the Settings object keep what
        ' they held before the dialog opened.
        Me.DialogResult = DialogResult.Cancel
        Me.Close()
    End Sub

    Private Sub cmdSave_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdSave.Click


        ' When notifications are disabled, no field is checked before saving, and a port that is
        ' not a number is kept as 0.
        If CheckFields(False) = False Then Exit Sub

        'save settings
        Settings.NotifyEmail = chkEnable.Checked
        SaveSetting(APPNAME, "Email", "Enable", chkEnable.Checked.ToString)
        SaveSetting(APPNAME, "Email", "To", txtTo.Text)
        SaveSetting(APPNAME, "Email", "SMTP", txtSMTP.Text)
        ' The port is stored as Val's number, so "025" is saved as "25".
        SaveSetting(APPNAME, "Email", "Port", CStr(Val(txtPort.Text)))
        SaveSetting(APPNAME, "Email", "Freq", cmbSendRepeat.Text)

        SaveSetting(APPNAME, "Email", "Timeouts", txtTimeOuts.Value.ToString)

        'save the settings to the object
        Settings.EmailTimeouts = txtTimeOuts.Text
        Settings.EmailEnable = chkEnable.Checked
        Settings.EmailPort = Val(txtPort.Text)
        Settings.EmailSMTP = txtSMTP.Text
        Settings.EmailTo = txtTo.Text
        Settings.EmailRepeat = cmbSendRepeat.Text

        'return
        Me.DialogResult = DialogResult.OK
        Me.Close()


    End Sub

    Public Sub Init()
        'setup the control values, called when being loaded
        txtTimeOuts.Value = CInt(Settings.EmailTimeouts)
        txtPort.Text = CStr(Settings.EmailPort)
        txtSMTP.Text = Settings.EmailSMTP
        txtTo.Text = Settings.EmailTo
        chkEnable.Checked = Settings.EmailEnable
        cmbSendRepeat.Text = Settings.EmailRepeat
    End Sub

    Private Sub frmEmailSettings_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load

        cmbSendRepeat.Items.Add("Send only once")
        cmbSendRepeat.Items.Add("30 Minutes")
        cmbSendRepeat.Items.Add("1 Hour")
        cmbSendRepeat.Items.Add("2 Hours")
        cmbSendRepeat.Items.Add("6 Hours")
        cmbSendRepeat.Items.Add("12 Hours")
        cmbSendRepeat.Items.Add("24 Hours")
        cmbSendRepeat.SelectedIndex = 0

        ' Init runs after index 0 is selected, so a stored repeat text replaces the default "Send
        ' only once".
        Init()

    End Sub

    Private Sub cmdTest_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdTest.Click


        Dim EmailMessage As New MailMessage

        If CheckFields(True) = False Then Exit Sub

        ' SmtpServer is a shared property, so the server set here also stays in place for later
        ' SmtpMail.Send calls in the process.
        SmtpMail.SmtpServer = txtSMTP.Text

        EmailMessage.From = "notifier@mail.example"
        EmailMessage.To = txtTo.Text
        EmailMessage.Body = "This is a test message of the BelneTo email notification system!"
        EmailMessage.Subject = "BelneTo Test Message!"
        EmailMessage.BodyFormat = MailFormat.Text

        ' Every failure in Send lands in this one catch and shows the same message; the exception
        ' details are not shown.
        Try
            SmtpMail.Send(EmailMessage)
            MsgBox("Message Sent!", MsgBoxStyle.Information)
        Catch ex As Exception
            MsgBox("Error sending messsage, check your settings!", MsgBoxStyle.Exclamation)
        End Try


    End Sub

    ''' <summary>
    ''' Returns True only when every check passes, since each Exit Function returns the default
    ''' False. Checks run when notifications are enabled, or always when force is True, as for
    ''' the test message.
    ''' </summary>
    Private Function CheckFields(ByVal force As Boolean) As Boolean
        'check ALL fields
        If chkEnable.Checked = True Or force = True Then
            ' The text can be empty when the box has been cleared, even though Value still holds a
            ' number.
            If txtTimeOuts.Text.Length = 0 Then
                MessageBox.Show("PLease specify number of timeouts.", "Aborted", MessageBoxButtons.OK, MessageBoxIcon.Information)
                txtTimeOuts.Focus()
                Exit Function
            End If

            ' Both ends are allowed: 2 and 100 pass, while 1 or 101 abort.
            If txtTimeOuts.Value < 2 Or txtTimeOuts.Value > 100 Then
                MessageBox.Show("Timeouts value must be between 2 and 100", "Aborted", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Exit Function
            End If

            ' IsNumeric runs first so Val is only range-checked on numeric text. For example, "0"
            ' passes here but fails the range check below.
            If txtPort.Text = "" Or Not IsNumeric(txtPort.Text) Then
                MessageBox.Show("Invalid Port! Must be a number between 1 and 65535", "Aborted", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Exit Function
            End If
            ' Val keeps fractions, so "25.5" lies within 1 to 65535 and passes.
            If Val(txtPort.Text) < 1 Or Val(txtPort.Text) > 65535 Then
                MessageBox.Show("Invalid Port! Must be a number between 1 and 65535", "Aborted", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Exit Function
            End If


            If txtSMTP.Text = "" Then
                MessageBox.Show("You must specify a valid SMTP server!", "Aborted", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Exit Function
            End If

            If txtTo.Text = "" Then
                MessageBox.Show("You must specify a ""To"" Address!", "Aborted", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Exit Function
            End If

        End If


        Return True

    End Function

    ''' <summary>
    ''' This keeps the control from resting below 2 when it is stepped down or set from Init.
    ''' </summary>
    Private Sub txtTimeOuts_ValueChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtTimeOuts.ValueChanged

        If txtTimeOuts.Value < 2 Then
            txtTimeOuts.Value = 2
        End If

    End Sub

End Class
