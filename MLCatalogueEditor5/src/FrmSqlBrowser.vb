' Shows a modal dialog for editing SQL Server connection settings in an embedded connection
' control, and reports whether the user confirmed them. DisplayDetails loads the settings into the
' control and shows the form. The OK button closes the dialog only once the control reports the
' settings valid. After OK, DisplayDetails writes the edits back.
Option Strict Off
Option Explicit On

Imports GaldeLio.MLCore5

Public Class FrmSqlBrowser

    Private mbCancelled As Boolean = True

    Public Function DisplayDetails(ByRef settings As SQLConnSettings, _
                                   ByRef displaySqlEnabled As Boolean, _
                                   Optional ByVal frmParent As System.Windows.Forms.Form = Nothing) As Boolean

        ' With no settings, the form is never shown and the call reports False.
        If settings Is Nothing Then Return False

        mbCancelled = False
        ctlConnection.ConnectionSettings = settings
        ctlConnection.SQLEnabled = displaySqlEnabled

        Dim dlgResult As DialogResult
        If frmParent IsNot Nothing Then
            dlgResult = ShowDialog(frmParent)
        Else
            dlgResult = ShowDialog()
        End If

        ' Any result other than OK counts as cancelled, including closing the window.
        mbCancelled = dlgResult <> DialogResult.OK

        If Not mbCancelled Then
            ' Edits are copied back only on OK, so a cancelled dialog skips
            ' UpdateConnectionSettings.
            ctlConnection.UpdateConnectionSettings()
            dlgResult = DialogResult.OK
        End If

        Hide()

        Return dlgResult = DialogResult.OK

    End Function

    Private Sub frmSQLBrowser_Load(ByVal sender As Object, _
                                   ByVal e As System.EventArgs) Handles MyBase.Load
        ' The default server is offered only when the settings given name none.
        If ctlConnection.comboServerName.Text = "" Then ctlConnection.comboServerName.Text = "localhost\SQLEXPRESS"

    End Sub

    Private Sub cmdCancel_Click(ByVal sender As System.Object, _
                          ByVal e As System.EventArgs) Handles cmdCancel.Click
        mbCancelled = True

    End Sub

    Private Sub cmdOK_Click(ByVal sender As System.Object, _
                            ByVal e As System.EventArgs) Handles cmdOK.Click
        If Not ctlConnection.CheckSettingsValid() Then
            MsgBox("You must enter valid SQL Server Connection settings.", MsgBoxStyle.Exclamation, My.Application.Info.Title)
            ' The dialog stays open, so the user can correct the entries.
            Me.DialogResult = DialogResult.None
            Return
        End If

        mbCancelled = False
        ' Setting DialogResult ends ShowDialog inside DisplayDetails, which then sees OK.
        Me.DialogResult = DialogResult.OK

        Hide()

    End Sub

    Private Sub ctlConnection_Load(ByVal sender As Object, ByVal e As EventArgs) Handles ctlConnection.Load

    End Sub
End Class
