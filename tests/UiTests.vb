Imports System.Data.SqlClient
Imports System.IO
Imports System.Reflection
Imports System.Windows.Forms
Imports GaldeLio.MLCore5
Imports Xunit

''' <summary>
''' The recorder's user interface (010, MLRecorderUi5.exe) under Xvfb, against the SQL Server stand-in that .ci/run
''' starts. Behind the licence check the tests create its windows themselves and hand them licence features of
''' their own.
''' </summary>
Public Class UiTests

    Private Shared ReadOnly Folder As String = Path.GetDirectoryName(New Uri(GetType(UiTests).Assembly.CodeBase).LocalPath)
    Private Shared ReadOnly ConnStr As String = "Data Source=127.0.0.1," & XDocument.Load(Path.Combine(Folder, "SqlServerStandIn.exe.config"))...<add>.First(Function(a) a.@key = "Port").@value &
                                                ";Initial Catalog=MyriadLogging;User ID=GaldeLio;Password=GaldeLio"
    Private Shared ReadOnly Features As New LicenseFeatures With {.ProductType = ProductTypeEnum.Pro, .AllowedDeviceLogs = 4, .AllowedNetLogs = 4}

    Private Shared Function AddLog(name As String) As Integer
        Dim root = Path.Combine(Path.GetTempPath, name)
        Directory.CreateDirectory(root)
        Using conn As New SqlConnection(ConnStr), cmd As New SqlCommand("USE MyriadLogging;INSERT INTO [Log] ([Name],[StreamType],[DeviceIDOrURL],[Channels],[RootDirectory],[RequestedState]) VALUES (@Name,2,'http://127.0.0.1:1/',3,@Root,0);SELECT SCOPE_IDENTITY()", conn)
            cmd.Parameters.AddWithValue("@Name", name)
            cmd.Parameters.AddWithValue("@Root", root)
            conn.Open()
            Return CInt(cmd.ExecuteScalar)
        End Using
    End Function

    ''' <summary>
    ''' Runs the windows' messages until the value is there.
    ''' </summary>
    Private Shared Function WaitFor(Of T)(value As Func(Of T), Optional seconds As Integer = 30) As T
        Dim until = Date.Now.AddSeconds(seconds)
        Do
            Application.DoEvents()
            Dim result = value()
            If result IsNot Nothing AndAlso Not result.Equals(False) Then Return result
            Threading.Thread.Sleep(20)
        Loop While Date.Now < until
        Return value()
    End Function

    ''' <summary>
    ''' Answers the next message box, keeping its text, until the timer it returns is disposed.
    ''' </summary>
    Private Shared Function AnswerMessage(answer As DialogResult, texts As List(Of String)) As Timer
        Dim timer As New Timer With {.Interval = 50}
        AddHandler timer.Tick, Sub()
                                   Dim box = Application.OpenForms.Cast(Of Form).FirstOrDefault(Function(f) f.Visible AndAlso f.GetType.Name = "MessageBoxForm")
                                   If box Is Nothing Then Exit Sub
                                   timer.Stop()
                                   texts.Add(CStr(box.GetType.GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(box)))
                                   box.DialogResult = answer
                               End Sub
        timer.Start()
        Return timer
    End Function

    <Fact>
    Public Sub LaunchChecksOpenTheMainWindowWithAPanelPerLog()
        Dim names = {"UI " & Guid.NewGuid.ToString("N"), "UI " & Guid.NewGuid.ToString("N")}
        names.ToList.ForEach(Sub(n) AddLog(n))

        Dim launch As New frmLaunchChecks(Features)
        launch.Show()
        Dim main = WaitFor(Function() Application.OpenForms.OfType(Of frmMain).FirstOrDefault)
        Try
            Assert.False(launch.Visible)
            Dim panels = main.pnlLogs.Controls.OfType(Of UUIStream).Select(Function(p) p.Stream.BaseStream.Name).ToList
            Dim tiles = main.ctlOverview.Controls.OfType(Of UOverviewItem).Select(Function(t) t.Stream.BaseStream.Name).ToList
            Assert.All(names, Sub(n) Assert.Contains(n, panels))
            Assert.All(names, Sub(n) Assert.Contains(n, tiles))
        Finally
            main.Close()
        End Try
        ' The launch window, the application's main form when the program starts it, closes with the main window.
        Assert.True(launch.IsDisposed)
    End Sub

    <Fact>
    Public Sub PasswordAcceptsTheStoredPasswordAndRefusesAnother()
        Using conn As New SqlConnection(ConnStr)
            conn.Open()
            WriteSettingToDatabase(conn, "Application.SettingsPassword", "12345", "12345")
        End Using
        ' The first databases held the password in plain text; a change stores it encrypted.
        Dim messages As New List(Of String)
        Using frm As New frmPassword(frmPassword.ModeEnum.Change, "12345", ConnStr), answer = AnswerMessage(DialogResult.OK, messages)
            frm.Show()
            frm.txtExistingPassword.Text = "12345"
            frm.txtNewPassword.Text = "Studio 7"
            frm.txtConfirmNewPassword.Text = "Studio 7"
            frm.cmdOK.PerformClick()
            Assert.Equal(DialogResult.OK, frm.DialogResult)
        End Using
        Dim stored As String
        Using conn As New SqlConnection(ConnStr)
            conn.Open()
            stored = ReadSettingFromDatabase(conn, "Application.SettingsPassword", "")
        End Using
        Assert.NotEqual("Studio 7", stored)

        For Each typed In {"Studio 7", "studio 7"}
            Using frm As New frmPassword(frmPassword.ModeEnum.Enter, stored, ConnStr), answer = AnswerMessage(DialogResult.OK, messages)
                frm.Show()
                frm.txtEnterPassword.Text = typed
                frm.cmdOK.PerformClick()
                Assert.Equal(If(typed = "Studio 7", DialogResult.OK, DialogResult.None), frm.DialogResult)
            End Using
        Next
        Assert.Equal({"Incorrect password."}, messages)
    End Sub

    <Fact>
    Public Sub WithTheRefusingLicenceTheProgramEndsAfterItsLicenceQuestion()
        Using ui = Process.Start(New ProcessStartInfo("mono", Path.Combine(Folder, "MLRecorderUi5.exe")) With {.UseShellExecute = False})
            Try
                ' The question's window bears the program's name; Enter gives its default answer, No.
                Using xdo = Process.Start(New ProcessStartInfo("xdotool", "search --sync --onlyvisible --name ^MLRecorderUi5$ key --window %1 Return") With {.UseShellExecute = False})
                    Dim answered = xdo.WaitForExit(60000)
                    If Not answered Then xdo.Kill()
                    Assert.True(answered, "The licence question did not appear.")
                End Using
                Assert.True(ui.WaitForExit(30000), "The program did not end.")
                Assert.Equal(0, ui.ExitCode)
            Finally
                If Not ui.HasExited Then ui.Kill()
            End Try
        End Using
    End Sub

End Class
