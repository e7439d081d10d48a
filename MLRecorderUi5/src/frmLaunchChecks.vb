Imports System.Data.SqlClient
Imports GaldeLio.MLCore5

''' <summary>
''' The start form: it checks that the database can be reached and then hands the application over
''' to the main window.
''' </summary>
Public Class frmLaunchChecks

    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

    End Sub

    ''' <summary>
    ''' Starts the user interface with the licence features given, for code that starts it itself
    ''' (the program's start decodes them from its licence instead).
    ''' </summary>
    Public Sub New(features As LicenseFeatures)
        Me.New()
        My.Application.ProductFeatures = features
    End Sub

    Private Sub frmLaunchChecks_Shown(sender As Object, e As EventArgs) Handles Me.Shown

        lblStatus.Text = "Connecting to the database..."
        lblStatus.Refresh()

        Dim strError As String = ""
        Using conn As New SqlConnection(My.Application.GetDatabaseConnectionString())
            If Not QuickOpen(conn, 15000, strError) Then
                MsgBox("Myriad Logging Recorder v5 could not connect to its database:" & StrDup(2, Environment.NewLine) & If(strError = "", "The connection timed out.", strError), MsgBoxStyle.Critical, My.Application.Info.Title)
                Me.Close()
                Exit Sub
            End If
        End Using

        lblStatus.Text = "Loading the Logs..."
        lblStatus.Refresh()

        ' This window stays the application's main form, hidden, and closes with the main window,
        ' which ends the application.
        Dim frm As New frmMain
        AddHandler frm.FormClosed, Sub() Me.Close()
        frm.Show()
        Me.Hide()

    End Sub

End Class
