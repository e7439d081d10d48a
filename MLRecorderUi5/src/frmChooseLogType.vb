' Shows a dialog where the user chooses between a soundcard (Device) and an internet (Network)
' log, by clicking a panel or pressing Left/S or Right/I. Each choice moves the red selection
' marker, recolors the labels and sets LogType. Pressing OK counts the existing logs of that type
' in the database and compares the count with the license allowance. DialogResult becomes OK only
' when that check passes, and Escape cancels.
Imports System.Data.SqlClient

Imports GaldeLio.MLCore5.LoggingAudioFormat

Public Class frmChooseLogType

    Private Sub pnlSoundcard_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles pnlSoundcard.Click
        ' The red marker sits 4 pixels left of the chosen panel so that it frames it, and the
        ' other label is greyed to show which type is active.
        pnlRedSelection.Left = pnlSoundcard.Left - 4
        lblSoundcard.ForeColor = Color.Black
        lblInternet.ForeColor = Color.Gray
        LogType = StreamType.Device
    End Sub

    Private Sub pnlInternet_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles pnlInternet.Click
        pnlRedSelection.Left = pnlInternet.Left - 4
        lblInternet.ForeColor = Color.Black
        lblSoundcard.ForeColor = Color.Gray
        LogType = StreamType.Network
    End Sub

#Region " Properties "

    ''' <summary>
    ''' The Type of Log that was chosen by the user
    ''' </summary>
    Public Property LogType As StreamType = StreamType.Device

#End Region 'Properties

#Region " Form Events "

    Private Sub frmChooseLogType_KeyUp(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyUp

        Select Case e.KeyCode
            Case Keys.Escape
                Me.DialogResult = Windows.Forms.DialogResult.Cancel

            ' These keys act only when the other type is selected, so pressing them again does not
            ' re-run the click handler, and e.Handled marks the key as consumed.
            Case Keys.Left, Keys.S
                If LogType = StreamType.Network Then
                    pnlSoundcard_Click(sender, EventArgs.Empty)
                    e.Handled = True

                End If

            Case Keys.Right, Keys.I
                If LogType = StreamType.Device Then
                    pnlInternet_Click(sender, EventArgs.Empty)
                    e.Handled = True

                End If

        End Select

    End Sub

    Private Sub frmChooseLogType_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

    End Sub

    Private Sub cmdOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdOK.Click
        ' When the limit is reached, DialogResult stays unset, so the dialog stays open for the
        ' user to pick another type or cancel.
        If Not CanCreateNewLogTypeWithCurrentLicense(LogType) Then
            MsgBox("You current License does not allow you to create any more " & If(LogType = StreamType.Device, "Soundcard", "Internet") & " Logs.", MsgBoxStyle.Exclamation, My.Application.Info.Title)

        Else
            Me.DialogResult = Windows.Forms.DialogResult.OK

        End If

    End Sub

    Private Function CanCreateNewLogTypeWithCurrentLicense(ByVal type As StreamType)
        EnterMethod(DebugMode.Normal)

        Dim oResult As Object
        Dim sSQL As String
        Dim iAllowed As Integer

        ' Rows whose RequestedState is 2 are not counted against the allowance.
        If type = StreamType.Device Then
            sSQL = "USE MyriadLogging;SELECT COUNT([ID]) FROM " & _
                   "[Log] WHERE " & _
                   "[RequestedState] <> 2 AND " & _
                   "[StreamType]=" & StreamType.Device

            iAllowed = My.Application.ProductFeatures.AllowedDeviceLogs

        Else
            sSQL = "USE MyriadLogging;SELECT COUNT([ID]) FROM " & _
                   "[Log] WHERE " & _
                   "[RequestedState] <> 2 AND " & _
                   "[StreamType]=" & StreamType.Network

            iAllowed = My.Application.ProductFeatures.AllowedNetLogs

        End If

        Try
            Using sqlConnection As SqlConnection = New SqlConnection(My.Application.GetDatabaseConnectionString)

                sqlConnection.Open()

                Using sqlCommand As SqlCommand = New SqlCommand(sSQL, sqlConnection)

                    ' The count is compared with the allowance, so oResult is True only while
                    ' fewer logs exist than are allowed: 3 logs with 4 allowed gives True, and 4
                    ' with 4 gives False.
                    oResult = sqlCommand.ExecuteScalar < iAllowed

                End Using

            End Using

        Catch ex As Exception
            Dim sDetails = "Error reading database: " & ex.Message

            Append(sDetails, DebugMode.Normal, DebugIndent.None)
            ' Any database failure counts as not allowed, which blocks the OK path.
            oResult = False

        End Try

        ExitMethod(DebugMode.Normal)

        Return oResult

    End Function

#End Region 'Form Events

End Class
