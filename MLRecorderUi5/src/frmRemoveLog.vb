' Lets the user pick a log and ask the recorder service to mark it as deleted. Opening the combo
' box's drop-down reloads the log ids and names from the database, sorted by name. The remove
' button takes the selected id, asks for confirmation, calls DeleteLog through a client obtained
' from CommsManager, and then raises LogDeleted with that id. Pressing Escape closes the form.
Imports GaldeLio.Common5
Imports GaldeLio.MLCore5

Public Class frmRemoveLog

    Public Event LogDeleted(sender As Object, e As LogDeletedEventArgs)

    Private Sub frmRemoveLog_KeyUp(sender As Object, e As KeyEventArgs) Handles MyBase.KeyUp
        If e.KeyCode = Keys.Escape Then
            Me.Close()
        End If
    End Sub

    Private Sub ListLogs()
        Dim Logs As List(Of Tuple(Of Integer, String)) = New SQLDatabase(My.Application.GetDatabaseConnectionString()).GetLogNamesAndIds(My.Application.GetDatabaseConnectionString())
        ' Sorts by display name with String.Compare, so the drop-down is alphabetical rather than
        ' in database order.
        Logs.Sort(Function(a, b) String.Compare(a.Item2, b.Item2))
        cboLog.DataSource = Logs
        ' The bound value is the log id (Item1) and the shown text is the name (Item2).
        cboLog.ValueMember = "Item1"
        cboLog.DisplayMember = "Item2"

        ' If we have at least one log, then select it
        Try
            ' On an empty list this assignment throws, and the exception is swallowed so the combo
            ' box simply has no selection.
            cboLog.SelectedIndex = 0
        Catch ex As Exception
            ' If we failed to select the first index, then too bad
        End Try
    End Sub

    Private Sub cmdRemove_Click(sender As Object, e As EventArgs) Handles cmdRemove.Click
        ' See which item is selected and prompt the user before deleting
        Dim logToRemove As Tuple(Of Integer, String) = TryCast(cboLog.SelectedItem, Tuple(Of Integer, String))
        ' TryCast yields Nothing when nothing is selected, so the click does nothing.
        If logToRemove IsNot Nothing Then
            ' DefaultButton2 makes No the default button, so pressing Enter does not confirm the
            ' deletion.
            If MsgBox("Are you sure you want to remove '" & logToRemove.Item2 & "' and all its audio ?" & StrDup(2, Environment.NewLine) & "WARNING: This cannot be undone.", MsgBoxStyle.Question + MsgBoxStyle.YesNo + MsgBoxStyle.DefaultButton2, My.Application.Info.Title) = MsgBoxResult.Yes Then
                Using comms As CommsManager = New CommsManager
                    Dim wcfClient As IServiceEndpoint = Nothing
                    ' When no client is obtained, the click ends without any message.
                    If comms.GetGlobalClient(wcfClient) Then
                        Try
                            ' Mark the log as deleted
                            wcfClient.DeleteLog(logToRemove.Item1)

                            ' Deselect the removed log index
                            cboLog.SelectedIndex = -1

                            ' Inform the user that the log was marked for deletion
                            MsgBox("The Log has been marked as deleted." & StrDup(2, Environment.NewLine) & "Deletion may take up to some time depending on the amount of recorded audio.", MsgBoxStyle.Information, My.Application.Info.Title)

                            ' Raised only after DeleteLog has returned without an exception. An
                            ' exception thrown by a LogDeleted handler also lands in the Catch
                            ' below and shows the communication-failure message.
                            RaiseEvent LogDeleted(Me, New LogDeletedEventArgs(logToRemove.Item1))
                        Catch ex As Exception
                            MsgBox("The Log could not be marked as deleted as a communication failure occurred while attempting to contact the GaldeLio Myriad Logging v5 Recorder Service.", MsgBoxStyle.Exclamation, My.Application.Info.Title)
                        End Try
                    End If
                End Using
            End If
        End If
    End Sub

    ''' <summary>
    ''' The list is rebuilt each time the drop-down opens, so it shows the logs currently in the
    ''' database.
    ''' </summary>
    Private Sub cboLog_DropDown(sender As Object, e As EventArgs) Handles cboLog.DropDown
        ListLogs()
    End Sub

    Public Class LogDeletedEventArgs
        Inherits EventArgs

        ''' <summary>
        ''' The constructor always overwrites the -1 default.
        ''' </summary>
        Public Property LogID As Integer = -1

        Public Sub New(ByRef iLogId As Integer)
            LogID = iLogId
        End Sub

    End Class

End Class
