''' <summary>
''' Fills the about box's caption and labels from the application's assembly info when the form
''' loads.
''' </summary>
Public Class frmAbout

    Private Sub frmAbout_Load(sender As Object, e As EventArgs) Handles Me.Load
        Text = "About " & My.Application.Info.Title
        lblTitle.Text = My.Application.Info.Title
        ' Version.ToString gives all four parts, as major.minor.build.revision.
        lblVersion.Text = "Version " & My.Application.Info.Version.ToString
        lblCopyright.Text = My.Application.Info.Copyright
    End Sub

End Class
