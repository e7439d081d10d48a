''' <summary>
''' Asks for an email address and returns OK only when the address box holds non-blank text;
''' otherwise it warns and stays open.
''' </summary>
Public Class frmTestEmail

    Private Sub cmdOK_Click(ByVal sender As System.Object, _
                            ByVal e As System.EventArgs) _
    Handles cmdOK.Click

        ' The window closes only on an address.
        If String.IsNullOrWhiteSpace(txtAddress.Text) Then
            MsgBox("Please enter an email address.", MsgBoxStyle.Exclamation, My.Application.Info.Title)
        Else
            ' Setting DialogResult closes a modally shown form and hands OK back to the ShowDialog
            ' caller.
            Me.DialogResult = Windows.Forms.DialogResult.OK
        End If
        
    End Sub

End Class
