''' <summary>
''' A recipient of the alert e-mails: a name and an address.
''' </summary>
Public Class frmEmailAddress

    Private Sub cmdOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdOK.Click

        ' The window closes only on a valid address.
        If Not (New RegexUtils).IsValidEmail(txtAddress.Text) Then
            MsgBox("Please enter a valid email address.", MsgBoxStyle.Exclamation, My.Application.Info.Title)
        Else
            Me.DialogResult = Windows.Forms.DialogResult.OK
        End If

    End Sub

End Class
