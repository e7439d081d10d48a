Imports System.Data.SqlClient
Imports GaldeLio.MLCore5

''' <summary>
''' The recorder's main window: a tile in the overview and a panel for each log, and the menus that
''' open the other windows.
''' </summary>
Public Class frmMain

    ''' <summary>
    ''' A capture device of this machine: its ID as a log stores it and its name.
    ''' </summary>
    Public Structure AudioDeviceInfo
        Public GUID As String
        Public Description As String
    End Structure

    ''' <summary>
    ''' The capture devices, so the panels of soundcard logs can show a device's name.
    ''' </summary>
    Public mAvailableDevices As New List(Of AudioDeviceInfo)

    Private Const ServiceName As String = "GaldeLio Myriad Logging v5 Recorder"

#Region " Form Events "

    Private Sub frmMain_Load(sender As Object, e As EventArgs) Handles MyBase.Load

        AddHandler My.Application.LicenseExpired, AddressOf License_Expired
        AddHandler My.Application.LicenseExpiryImminent, AddressOf License_ExpiryImminent
        AddHandler My.Application.LicenseReleased, AddressOf License_Released
        AddHandler My.Application.LicenseRenewed, AddressOf License_Renewed

        ListDevices()

        Try
            Dim connStr As String = My.Application.GetDatabaseConnectionString()
            For Each oLog As Tuple(Of Integer, String) In New SQLDatabase(connStr).GetLogNamesAndIds(connStr)
                AddLog(oLog.Item1)
            Next
        Catch ex As Exception
            ___BRDebug.ReportError("reading the Logs from the database", ex, True)
        End Try

    End Sub

    Private Sub frmMain_FormClosed(sender As Object, e As FormClosedEventArgs) Handles Me.FormClosed

        RemoveHandler My.Application.LicenseExpired, AddressOf License_Expired
        RemoveHandler My.Application.LicenseExpiryImminent, AddressOf License_ExpiryImminent
        RemoveHandler My.Application.LicenseReleased, AddressOf License_Released
        RemoveHandler My.Application.LicenseRenewed, AddressOf License_Renewed

        ' Each panel leaves its service connection and its VU listener.
        For Each ctlStream As UUIStream In pnlLogs.Controls.OfType(Of UUIStream)()
            ctlStream.Close()
        Next

    End Sub

#End Region

#Region " Logs "

    Private Sub ListDevices()
        Try
            For i As Integer = 0 To ClientRecorder.EnumerateCaptureDevices() - 1
                mAvailableDevices.Add(New AudioDeviceInfo With {.GUID = ClientRecorder.GetCaptureDeviceID(i), .Description = ClientRecorder.GetDeviceName(i)})
            Next
        Catch ex As Exception
            ___BRDebug.AppendException(DebugMode.Normal, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Adds the log's tile and its panel, which then connects to the log in the service.
    ''' </summary>
    Private Sub AddLog(logId As Integer)

        Dim oStream As New UIStream
        If Not oStream.Load(My.Application.GetDatabaseConnectionString(), logId) Then
            ___BRDebug.ReportError("loading the Log " & logId, oStream.LastError, True)
            Exit Sub
        End If

        ctlOverview.Controls.Add(New UOverviewItem With {.Stream = oStream})

        Dim ctlStream As New UUIStream
        ctlStream.SetStream(oStream, Me)
        pnlLogs.Controls.Add(ctlStream)
        ctlStream.Start()

    End Sub

    Private Sub RemoveLog_LogDeleted(sender As Object, e As frmRemoveLog.LogDeletedEventArgs)

        For Each ctlStream As UUIStream In pnlLogs.Controls.OfType(Of UUIStream)().Where(Function(c) c.Stream.BaseStream.ID = e.LogID).ToList()
            ctlStream.Close()
            pnlLogs.Controls.Remove(ctlStream)
            ctlStream.Dispose()
        Next

        For Each ctlItem As UOverviewItem In ctlOverview.Controls.OfType(Of UOverviewItem)().Where(Function(c) c.Stream.BaseStream.ID = e.LogID).ToList()
            ctlOverview.Controls.Remove(ctlItem)
            ctlItem.Dispose()
        Next

    End Sub

#End Region

#Region " Menus "

    Private Sub mnuNewLog_Click(sender As Object, e As EventArgs) Handles mnuNewLog.Click

        Using frmType As New frmChooseLogType
            If frmType.ShowDialog(Me) <> DialogResult.OK Then Exit Sub

            Using frm As New frmStream
                frm.NewLog(frmType.LogType)
                If frm.ShowDialog(Me) = DialogResult.OK Then
                    AddLog(frm.Stream.BaseStream.ID)
                End If
            End Using
        End Using

    End Sub

    Private Sub mnuRemoveLog_Click(sender As Object, e As EventArgs) Handles mnuRemoveLog.Click

        Using frm As New frmRemoveLog
            AddHandler frm.LogDeleted, AddressOf RemoveLog_LogDeleted
            frm.ShowDialog(Me)
        End Using

    End Sub

    Private Sub mnuExit_Click(sender As Object, e As EventArgs) Handles mnuExit.Click
        Me.Close()
    End Sub

    ''' <summary>
    ''' The application settings are kept behind the settings password.
    ''' </summary>
    Private Sub mnuOptions_Click(sender As Object, e As EventArgs) Handles mnuOptions.Click

        If Not AskPassword(frmPassword.ModeEnum.Enter) Then Exit Sub

        Using frm As New frmOptions
            frm.ReadSettings()
            frm.ShowDialog(Me)
        End Using

    End Sub

    Private Sub mnuService_Click(sender As Object, e As EventArgs) Handles mnuService.Click

        Using frm As New frmService
            frm.ServiceName = ServiceName
            frm.ShowDialog(Me)
        End Using

    End Sub

    Private Sub mnuChangePassword_Click(sender As Object, e As EventArgs) Handles mnuChangePassword.Click
        AskPassword(frmPassword.ModeEnum.Change)
    End Sub

    ''' <summary>
    ''' Shows the password window in the mode given, with the stored password (or its default).
    ''' True when the user got through it with OK.
    ''' </summary>
    Private Function AskPassword(mode As frmPassword.ModeEnum) As Boolean

        Dim connStr As String = My.Application.GetDatabaseConnectionString()
        Dim strPassword As String
        Try
            Using conn As New SqlConnection(connStr)
                conn.Open()
                strPassword = ReadSettingFromDatabase(conn, "Application.SettingsPassword", "12345")
            End Using
        Catch ex As Exception
            ___BRDebug.ReportError("reading the settings password", ex, True)
            Return False
        End Try

        Using frm As New frmPassword(mode, strPassword, connStr)
            Return frm.ShowDialog(Me) = DialogResult.OK
        End Using

    End Function

#End Region

#Region " Licence "

    ' The licence engine raises its events on its own threads.

    Private Sub License_Expired()
        BeginInvoke(Sub() SetLicenseState("The licence has expired.", False))
    End Sub

    Private Sub License_Released()
        BeginInvoke(Sub() SetLicenseState("The licence has been released.", False))
    End Sub

    Private Sub License_Renewed()
        BeginInvoke(Sub() SetLicenseState("", True))
    End Sub

    Private Sub License_ExpiryImminent(SecondsToExpiry As Integer)
        BeginInvoke(Sub() SetLicenseState("The licence expires in " & TimeSpan.FromSeconds(SecondsToExpiry).ToString("d\.hh\:mm\:ss") & ".", True))
    End Sub

    ''' <summary>
    ''' Shows the licence's state; without a licence no new log can be created.
    ''' </summary>
    Private Sub SetLicenseState(text As String, licensed As Boolean)
        lblLicense.Text = text
        mnuNewLog.Enabled = licensed
    End Sub

#End Region

End Class
