' Application startup and shutdown for the recorder UI. Startup wires unhandled-exception logging,
' reads the command line, obtains a license from LicenseEngine.PSLicense and decodes its features
' code into ProductFeatures, then initialises the recorder library. Startup is cancelled if no
' valid license is obtained. License events from mLicense are re-raised as this class's own
' events, and expiry, release and renewal also write an encrypted license state to the
' MyriadLogging database. The connection-string helpers read server settings from the registry.
Imports System.Data.SqlClient
Imports System.Reflection
Imports GaldeLio.MLCore5

Namespace My
Partial Friend Class MyApplication
  Public Event LicenseExpired()
  Public Event LicenseExpiryImminent(SecondsToExpiry As Integer)
  Public Event LicenseGetFeaturesCodeFacilites(ByVal FeaturesCode As String, ByRef FeaturesAvailable As String)
  Public Event LicenseReleased()
  Public Event LicenseRenewed()
  ''' <summary>
  ''' Set only after InitialiseRecorderLibrary has run at the end of a successful startup, so
  ''' Shutdown tears the library down only if it was brought up.
  ''' </summary>
  Dim mbInitialisedMF As Boolean
  Public AppMetrics As New GaldeLio.Common5.Metrics(True)
  Private _EvaluationLicense As Boolean
  Private mFeatures As LicenseFeatures
  Private WithEvents mLicense As LicenseEngine.PSLicense
  Public Property EvaluationLicense As Boolean
    Get
      Return _EvaluationLicense
    End Get
    Set(value As Boolean)
      _EvaluationLicense = value
    End Set
  End Property
  Public Property ProductFeatures As LicenseFeatures
    Get
      Return mFeatures
    End Get
    Friend Set(value As LicenseFeatures)
      mFeatures = value
    End Set
  End Property
  Public ReadOnly Property PrinoVikLicense As LicenseEngine.PSLicense
    Get
      Return mLicense
    End Get
  End Property

  Private Sub MyApplication_Shutdown(sender As Object, e As EventArgs) Handles MyBase.Shutdown
    If mbInitialisedMF Then ClientRecorder.TerminateRecorderLibrary()
  End Sub

  Private Sub MyApplication_Startup(sender As Object, e As ApplicationServices.StartupEventArgs) Handles MyBase.Startup
    Dim LicType As LicenseEngine.enInvalidLicense
    Dim bRequestStandardLicense As Boolean
    Dim bRequestProLicense As Boolean
    AddHandler AppDomain.CurrentDomain.UnhandledException, AddressOf AppDomainUnhandledException
    AppMetrics.InitializeApplication("YOUR_METRICS_APP_KEY", "YOUR_METRICS_APP_ID", "RecorderUI")
    ' Are we being forced into a reduced mode standard license ?
    For Each StartArgument As String In e.CommandLine
      ' Arguments are lower-cased, so "/Standard" also matches. "/standard" forces Standard later;
      ' "/standardask" only asks the user, and only when the license is Pro.
      Select Case StartArgument.ToLower
        Case "/standard"
          bRequestStandardLicense = True
        Case "/standardask"
          bRequestProLicense = True
      End Select
    Next
    Dim stR As String = ""
    InitDebug(stR, My.Application.CommandLineArgs.ToList())
    ' Licensing Code Begins
    mLicense = New LicenseEngine.PSLicense

    With mLicense
      .ProductID = 176
      .ProductRegistryKey = "SOFTWARE\PrinoVik\Licensing\Myriad Logging v5\Recorder"

      Dim fvi As FileVersionInfo = FileVersionInfo.GetVersionInfo(Assembly.GetExecutingAssembly().Location)
      .ProductName = "Myriad Logging v" & fvi.FileVersion

      ' 30/60 minutes is 0.5 minutes, so the notice interval is 30 seconds. The threshold is 2
      ' days, which is 172800 seconds.
      .ExpiryNoticeInterval = TimeSpan.FromMinutes(30 / 60).TotalSeconds
      .ExpiryThreshold = TimeSpan.FromDays(2).TotalSeconds

      LicType = .GetLicense()
      mFeatures = New LicenseFeatures
      If LicType = LicenseEngine.enInvalidLicense.ilOK Then
        ' The first 8 characters of the full features code are skipped. Of the rest, hex chars 1-4
        ' hold the product-type bit and net-log count, and chars 5-8 hold the device-log count.
        ' The trailing "&" makes Val read the hex as a Long, so values above 7FFF stay positive.
        ' Example: with FC starting "0A800006", 0A80 And 80 is nonzero, giving Pro. (0A80 And
        ' 3F00)/256 is 2560/256, which gives 10 net logs. (0006 And 7FE)/2 gives 3 device logs.
        Dim FC As String = .FullFeaturesCode.Substring(8)
        mFeatures.ProductType = CType(IIf(Val("&H" & FC.Substring(0, 4) & "&") And &H80S, ProductTypeEnum.Pro, ProductTypeEnum.Standard), ProductTypeEnum)
        mFeatures.AllowedDeviceLogs = CByte(Val(Trim(CStr((Val("&H" & Mid(FC, 5, 4) & "&") And &H7FEs) / 2))))
        mFeatures.AllowedNetLogs = CByte(Val(Trim(CStr((Val("&H" & Mid(FC, 1, 4) & "&") And &H3F00S) / 256))))
        ' This is a BRAND NEW Licence key being entered - make sure that the auto sync with the command line tool does not delete it
        Try
          Using sk As Microsoft.Win32.RegistryKey = My.Computer.Registry.LocalMachine.CreateSubKey("SOFTWARE\PM Software", Microsoft.Win32.RegistryKeyPermissionCheck.ReadWriteSubTree)
            If sk IsNot Nothing Then
              sk.SetValue("Key2" + Hex(176), 0)
            End If
          End Using
        Catch ex As Exception
          ReportError("writing the Myriad Logging License Key to the Registry", ex, False)
        End Try
        ' The license is read again after the registry value is written. A failure writing the
        ' registry is reported but does not stop startup.
        LicType = .GetLicense(True)
      Else
        ' Initialised so that My.User.Name can be included in the log text if the user declines or
        ' fails to enter a license.
        My.User.InitializeWithWindowsUser()
        If MsgBox("GaldeLio Myriad Logging v5 requires Licensing. " + _
                  " Do you want to enter a License now ?", CType(MsgBoxStyle.Question Or MsgBoxStyle.YesNo Or MsgBoxStyle.DefaultButton2, MsgBoxStyle), My.Application.Info.Title) = MsgBoxResult.No Then
          stR = "The application cannot run as a valid License was not found and the user " + My.User.Name + " declined to enter one."
          Append(stR, DebugMode.Normal, DebugIndent.None)
          ' Cancelling here ends the application before the recorder library is initialised, so
          ' mbInitialisedMF stays False and Shutdown skips termination.
          e.Cancel = True
          Exit Sub
        Else
          If Not .RequestNewLicense() Then
            stR = "The application cannot run as a valid License was not found and one was not entered by user " + My.User.Name + "."
            Append(stR, DebugMode.Normal, DebugIndent.None)
            e.Cancel = True
            Exit Sub
          End If
        End If
        ' If we get here then we have a License - refresh the Recorder License
        Dim ctrlr As New System.ServiceProcess.ServiceController
        ' The custom command is sent only if the service is installed and running. Any failure,
        ' such as the service not existing, is logged and startup continues.
        Try
          ctrlr.ServiceName = "GaldeLio Myriad Logging v5 Recorder"
          ctrlr.Refresh()
          If ctrlr.Status = System.ServiceProcess.ServiceControllerStatus.Running Then
            ctrlr.ExecuteCommand(128)
          End If
        Catch ex As Exception
          stR = "Error sending reload License command to Service: " + ex.Message
          Append(stR, DebugMode.Normal, DebugIndent.None)
        End Try
        ' Same decoding as the valid-license branch, applied to the newly entered license.
        Dim FC As String = .FullFeaturesCode.Substring(8)
        mFeatures.ProductType = CType(IIf(Val("&H" & FC.Substring(0, 4) & "&") And &H80S, ProductTypeEnum.Pro, ProductTypeEnum.Standard), ProductTypeEnum)
        mFeatures.AllowedDeviceLogs = CByte(Val(Trim(CStr((Val("&H" & Mid(FC, 5, 4) & "&") And &H7FEs) / 2))))
        mFeatures.AllowedNetLogs = CByte(Val(Trim(CStr((Val("&H" & Mid(FC, 1, 4) & "&") And &H3F00S) / 256))))
      End If
    End With
    ' force standard version ?
    If bRequestStandardLicense Then
      mFeatures.ProductType = ProductTypeEnum.Standard
    ElseIf bRequestProLicense Then
      If mFeatures.ProductType = ProductTypeEnum.Pro Then
        If MsgBox("Do you want to run Myriad Logging Recorder v5 in Professional mode ?",
                  CType(MsgBoxStyle.Question Or MsgBoxStyle.YesNo Or MsgBoxStyle.DefaultButton2, MsgBoxStyle), My.Application.Info.Title) = MsgBoxResult.No Then
          mFeatures.ProductType = ProductTypeEnum.Standard
        End If
      End If
    End If

    ClientRecorder.InitialiseRecorderLibrary()
    AppMetrics.ApplicationStartupFinished()
    mbInitialisedMF = True
  End Sub

  Private Sub AppDomainUnhandledException(sender As Object, e As UnhandledExceptionEventArgs)
    ' do logging here
    Try
      ' ExceptionObject is typed Object, so Message and StackTrace are late-bound. Any failure
      ' while logging is swallowed so the handler itself never throws.
      Dim stR As String = "UNHANDLED EXCEPTION:" & e.ExceptionObject.Message & Environment.NewLine & e.ExceptionObject.StackTrace
      Append(stR, DebugMode.Normal, DebugIndent.None)
    Catch ex As Exception

    End Try
  End Sub
  Private Sub MyApplication_UnhandledException(sender As Object, e As ApplicationServices.UnhandledExceptionEventArgs) Handles MyBase.UnhandledException
    Dim stR As String
    If e.Exception IsNot Nothing Then
      stR = "UNHANDLED EXCEPTION:" + e.Exception.Message + Environment.NewLine + e.Exception.StackTrace
      Append(stR, DebugMode.Normal, DebugIndent.None)
    End If
    ' Any unhandled exception that reaches the application framework ends the application after it
    ' is logged.
    e.ExitApplication = True
  End Sub

  Public Function GetServerConnectionString() As String
    EnterMethod()
    ' The result is the registry-configured connection string with any Initial Catalog removed,
    ' whatever database it names. If the string cannot be parsed, it is returned unchanged.
    GetServerConnectionString = ""
    ' Read Registry and build connection string
    Dim scs As New SQLConnSettings
    scs.ReadSettings(Microsoft.Win32.RegistryHive.LocalMachine, "SOFTWARE\GaldeLio\Myriad Logging v5\Server")
    GetServerConnectionString = scs.AdvancedSettingsString
    ' The connectionstring may point to the "master" database. If so, remove that setting.
    Try
      Dim sqb As New SqlConnectionStringBuilder(GetServerConnectionString)
      If String.IsNullOrWhiteSpace(sqb.InitialCatalog) = False Then
        sqb.InitialCatalog = ""
        GetServerConnectionString = sqb.ConnectionString
      End If
    Catch ex As Exception
      ' do nothing
    End Try
    ExitMethod()
  End Function
  Public Function GetDatabaseConnectionString() As String
    Dim stR As String
    GetDatabaseConnectionString = ""
    ' Relies on GetServerConnectionString having removed any catalog, so the appended Initial
    ' Catalog is the only one present.
    GetDatabaseConnectionString = GetServerConnectionString() & ";Initial Catalog=MyriadLogging"
    Dim logConn As String = GetDatabaseConnectionString
    Try
      Dim lcb As New SqlConnectionStringBuilder(logConn)
      ' Only the logged copy is masked; the returned string keeps the real password. If the string
      ' cannot be parsed, nothing of it is logged.
      If lcb.Password <> "" Then lcb.Password = "*****"
      logConn = lcb.ConnectionString
    Catch ex As Exception
      logConn = "(not shown)"
    End Try
    stR = "Database connection is: " & logConn
    Append(stR, DebugMode.Normal, DebugIndent.None)
  End Function
  Private Sub mLicense_Expired() Handles mLicense.Expired
    ' Opens a database connection on the event thread. Any database or encryption exception
    ' propagates out of this handler before LicenseExpired is raised.
    SetLicenseStateInDatabase(GetDatabaseConnectionString, LicenseEngine.enInvalidLicense.ilNoLicense)
    RaiseEvent LicenseExpired()
  End Sub

  Private Sub mLicense_ExpiryImminent(SecondsToExpiry As Integer) Handles mLicense.ExpiryImminent
    RaiseEvent LicenseExpiryImminent(SecondsToExpiry)
  End Sub

  Private Sub mLicense_GetFeaturesCodeFacilites(FeaturesCode As String, ByRef FeaturesAvailable As String) Handles mLicense.GetFeaturesCodeFacilites
    ' Unlike the startup and renewal decoding, the features code passed in is decoded from its
    ' first character, with no 8-character prefix skipped. The text is built from the same bit
    ' fields.
    Dim ProTyp As Boolean = CBool(IIf(Val("&H" & FeaturesCode.Substring(0, 4) & "&") And &H80S, ProductTypeEnum.Pro, ProductTypeEnum.Standard))
    Dim Devs As Short = CType(Val(Trim(CStr((Val("&H" & Mid(FeaturesCode, 5, 4) & "&") And &H7FEs) / 2))), Short)
    Dim Nets As Short = CType(Val(Trim(CStr((Val("&H" & Mid(FeaturesCode, 1, 4) & "&") And &H3F00S) / 256))), Short)
    ' Index 3 and index 4 pluralise the counts, so exactly 1 gives "Log" and 0 or 2 gives "Logs".
    FeaturesAvailable = String.Format("{0} Edition, {1} Soundcard Log{3}, {2} Internet Log{4}.", If(ProTyp, "Professional", "Standard"), Devs, Nets,
                                         If(Devs <> 1, "s", ""), If(Nets <> 1, "s", ""))

  End Sub

  Private Sub mLicense_Released() Handles mLicense.Released
    SetLicenseStateInDatabase(GetDatabaseConnectionString, LicenseEngine.enInvalidLicense.ilNoLicense)
    RaiseEvent LicenseReleased()
  End Sub

  Private Sub mLicense_Renewed() Handles mLicense.Renewed
    SetLicenseStateInDatabase(GetDatabaseConnectionString, LicenseEngine.enInvalidLicense.ilOK)
    ' Re-decodes the renewed license so that ProductFeatures reflects any changed edition or log
    ' counts before LicenseRenewed is raised.
    Dim FC As String = mLicense.FullFeaturesCode.Substring(8)
    mFeatures.ProductType = CType(IIf(Val("&H" & FC.Substring(0, 4) & "&") And &H80S, ProductTypeEnum.Pro, ProductTypeEnum.Standard), ProductTypeEnum)
    mFeatures.AllowedDeviceLogs = CByte(Val(Trim(CStr((Val("&H" & Mid(FC, 5, 4) & "&") And &H7FEs) / 2))))
    mFeatures.AllowedNetLogs = CByte(Val(Trim(CStr((Val("&H" & Mid(FC, 1, 4) & "&") And &H3F00S) / 256))))
    RaiseEvent LicenseRenewed()
  End Sub
  ''' <summary>
  ''' The state is stored as the encrypted decimal text of its enum value. The catalog is forced to
  ''' MyriadLogging whatever connStr names, and the connection is opened and closed on every call.
  ''' </summary>
  Public Sub SetLicenseStateInDatabase(connStr As String, state As LicenseEngine.enInvalidLicense)
    Dim EncLicState As String = CryptoAES.Encrypt(CInt(state).ToString, "YOUR_CRYPTO_SECRET_1", "YOUR_CRYPTO_SECRET_2", "YOUR_CRYPTO_SECRET_3")
    Dim cb As New SqlConnectionStringBuilder(connStr)
    cb.InitialCatalog = "MyriadLogging"
    Using sqc As New SqlConnection(cb.ToString)
      sqc.Open()
      WriteSettingToDatabase(sqc, "Application.LicenseState", EncLicState, "", False)
    End Using
  End Sub
End Class
End Namespace
