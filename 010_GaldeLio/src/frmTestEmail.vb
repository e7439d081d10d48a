Public Class frmTestEmail

    Private Sub cmdOK_Click(ByVal sender As System.Object, _
                            ByVal e As System.EventArgs) _
    Handles cmdOK.Click

        ' None cancels the close that cmdOK's OK DialogResult would otherwise cause.
        If String.IsNullOrWhiteSpace(txtAddress.Text) Then
            MsgBox("Please enter an email address.", MsgBoxStyle.Exclamation, My.Application.Info.Title)
            Me.DialogResult = Windows.Forms.DialogResult.None
        End If
        
    End Sub

End Class
