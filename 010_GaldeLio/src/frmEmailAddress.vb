''' <summary>
''' A recipient of the alert e-mails: a name and an address.
''' </summary>
Public Class frmEmailAddress

    Private Sub cmdOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdOK.Click

        ' None cancels the close that cmdOK's OK DialogResult would otherwise cause.
        If Not (New RegexUtils).IsValidEmail(txtAddress.Text) Then
            MsgBox("Please enter a valid email address.", MsgBoxStyle.Exclamation, My.Application.Info.Title)
            Me.DialogResult = Windows.Forms.DialogResult.None
        End If

    End Sub

End Class
