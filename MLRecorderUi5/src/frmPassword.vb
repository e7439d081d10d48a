Imports System.Data.SqlClient
Imports GaldeLio.MLCore5

Public Class frmPassword

  Private _mode As ModeEnum
  Private _passwordAes As String
  Private _connStr As String

  Public Sub New(ByVal mode As ModeEnum, ByVal passwordAes As String, ByVal connectionStr As String)

    MyBase.New()
    'Call the designer-generated code
    InitializeComponent()

    _mode = mode
    Select Case _mode

      Case ModeEnum.Enter
        'if just 'enter password then Change page is not used
        tabModes.Controls.Remove(pnlEnter)
        pnlEnter.Location = New Point(20, 20)
        Me.Controls.Add(pnlEnter)
        Me.MinimumSize = New Size(300, 180)
        Me.Width = 200
        Me.Height = 180
        Me.Text = "Enter Password"


      Case ModeEnum.Change
        'if we are changing the password then Enter tab page is not needed
        tabModes.Controls.Remove(pnlChange)
        pnlChange.Location = New Point(20, 20)
        Me.Controls.Add(pnlChange)
        Me.MinimumSize = New Size(320, 260)
        Me.Width = 320
        Me.Height = 260
        Me.Text = "Change Password"

    End Select
    'no need to see what tabs are available
    tabModes.Visible = False

    _passwordAes = passwordAes
    _connStr = connectionStr

  End Sub

  Private Sub frmPassword_Shown(sender As Object, e As EventArgs) Handles Me.Shown

    If _mode = ModeEnum.Enter Then
      txtEnterPassword.Focus()
    Else
      txtExistingPassword.Focus()
    End If

  End Sub


  Private Sub cmdOK_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdOK.Click

    If _mode = ModeEnum.Enter Then

      'password on database
      'as the first three databases were created without the version columns on the settings table the password was not encrypted
      'if this is the case then the password will be 12345
      'otherwise we decrypt using the hard coded key
      Dim dbPasswordPlain As String
      If _passwordAes = "12345" Then
        dbPasswordPlain = _passwordAes
      Else
        dbPasswordPlain = CryptoAES.Decrypt(_passwordAes, "CRYPTO_PASSPHRASE", "CRYPTO_SALT", "CRYPTO_IV_16CHAR")
      End If
      'password they just entered
      'compare case sensitive
      If Not String.Equals(txtEnterPassword.Text, dbPasswordPlain, StringComparison.Ordinal) Then
        MessageBox.Show("Incorrect password.", My.Application.Info.Title, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        txtEnterPassword.Focus()
        Me.DialogResult = DialogResult.None
        Return
      End If
      Me.DialogResult = DialogResult.OK

    Else

      'password on database
      'as the first three databases were created without the version columns on the settings table the password was not encrypted
      'if this is the case then the password will be 12345
      'otherwise we decrypt using the hard coded key
      Dim dbPasswordPlain As String
      If _passwordAes = "12345" Then
        dbPasswordPlain = _passwordAes
      Else
        dbPasswordPlain = CryptoAES.Decrypt(_passwordAes, "CRYPTO_PASSPHRASE", "CRYPTO_SALT", "CRYPTO_IV_16CHAR")
      End If
      'existing password they just entered
      If Not String.Equals(txtExistingPassword.Text, dbPasswordPlain, StringComparison.Ordinal) Then
        MessageBox.Show("Incorrect existing password.", My.Application.Info.Title, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        txtExistingPassword.Focus()
        Me.DialogResult = DialogResult.None
        Return
      End If

      'new password must not be whitespace
      If String.IsNullOrWhiteSpace(txtNewPassword.Text) Then
        MessageBox.Show("New password cannot be blank.", My.Application.Info.Title, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        txtNewPassword.Focus()
        Me.DialogResult = DialogResult.None
        Return
      End If
      'new and old password should not be the same
      If String.Equals(txtExistingPassword.Text, txtNewPassword.Text, StringComparison.Ordinal) Then
        MessageBox.Show("Existing password & New Password are the same.", My.Application.Info.Title, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        txtNewPassword.Focus()
        Me.DialogResult = DialogResult.None
        Return
      End If

      'compare new password with confirm new password
      If Not String.Equals(txtNewPassword.Text, txtConfirmNewPassword.Text, StringComparison.Ordinal) Then
        MessageBox.Show("New Password & Confirmation are not the same.", My.Application.Info.Title, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        txtNewPassword.Focus()
        Me.DialogResult = DialogResult.None
        Return
      End If

      'change new password on database
      Try
        Using conn As New SqlConnection(_connStr)
          conn.Open()
          DatabaseFn.WriteSettingToDatabase(conn, "Application.SettingsPassword", CryptoAES.Encrypt(txtNewPassword.Text, "CRYPTO_PASSPHRASE", "CRYPTO_SALT", "CRYPTO_IV_16CHAR"), "12345", False)
        End Using
        Me.DialogResult = DialogResult.OK
      Catch ex As Exception
        ' The window stays open, so the caller does not take the password as changed.
        ___BRDebug.ReportError("saving the new password", ex, True)
        Me.DialogResult = DialogResult.None
      End Try

    End If

  End Sub

  Private Sub txtEnterPassword_GotFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtEnterPassword.GotFocus
    'select the text once the focus change has been processed
    txtEnterPassword.BeginInvoke(Sub()
                                   txtEnterPassword.SelectAll()
                                 End Sub)
  End Sub

  Private Sub txtConfirmNewPassword_GotFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtConfirmNewPassword.GotFocus
    'select the text once the focus change has been processed
    txtConfirmNewPassword.BeginInvoke(Sub()
                                        txtConfirmNewPassword.SelectAll()
                                      End Sub)
  End Sub

  Private Sub txtExistingPassword_GotFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtExistingPassword.GotFocus
    'select the text once the focus change has been processed
    txtExistingPassword.BeginInvoke(Sub()
                                      txtExistingPassword.SelectAll()
                                    End Sub)
  End Sub

  Private Sub txtNewPassword_GotFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtNewPassword.GotFocus
    'select the text once the focus change has been processed
    txtNewPassword.BeginInvoke(Sub()
                                 txtNewPassword.SelectAll()
                               End Sub)
  End Sub

  Public Enum ModeEnum
    Enter
    Change
  End Enum

End Class
