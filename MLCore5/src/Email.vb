' Sends HTML alert emails whose settings, throttle state and recipients come from a SQL Server
' logging database. A caller sets the public properties (type, log id and name, body text,
' optional image, extra recipients and setting names) and then calls SendEmail or SendEmailAsync.
' Both run InternalSendEmail, which first asks IsTimeToSendEmail whether throttling allows a send,
' then checks the SMTP and enable settings. It then gathers recipients and server settings, fills
' a resource template chosen by EmailType and sends through SmtpClient. After a successful send,
' UpdateLastSent stores the time for this LogId, and the next throttle check reads it back.
Imports System.IO
Imports System.Drawing
Imports System.Net.Mail
Imports System.Net.Mime
Imports System.Data.SqlClient

Public Class Email

    ''' <summary>
    ''' The later names are aliases that share values with earlier members, so they reach the same
    ''' Case branches in InternalSendEmail.
    ''' </summary>
    Public Enum EmailTypeEnum
        RecorderTerminated = 1
        ServiceShutdown = 2
        LogDeleteComplete = 3
        DiskSpaceWarning = 4
        SilenceDetected = 5
        RecorderInitialisationFailure = 6
        LicenseExpiry = 7
        LogProcessorErrors = 8
        LateDABUpdate = 9
        DatabaseSize = 10
        ShortFile = 11
        Generic = 12
        LogsStoppedLowDiskSpace = 13
        SilenceEnded = 14
        LateEpgUpdate = 15
        ' Names other parts use for the types above.
        RecorderNotRunning = RecorderTerminated
        emtDiskSpace = DiskSpaceWarning
        RecorderError = RecorderInitialisationFailure
        emtDatabaseSize = DatabaseSize
        ShortFileCheck = ShortFile
        emtLogsStoppedLowDiskSpace = LogsStoppedLowDiskSpace
    End Enum

    ''' <summary>
    ''' Set by the constructor and used for every database access in the class.
    ''' </summary>
    Public Property ConnectionStr As String = ""
    Public Property LastError As String = ""
    Public Property LogId As Integer
    Public Property LogName As String = ""
    Public Property EmailType As EmailTypeEnum
    Public Property Subject As String = ""
    Public Property EmailBody As String = ""
    ''' <summary>
    ''' When True, up to five admin addresses from the application settings head the recipient list.
    ''' </summary>
    Public Property SendToAdminList As Boolean = True
    ''' <summary>
    ''' Plain addresses added after the admin list with an empty display name; Nothing or an empty
    ''' list adds none.
    ''' </summary>
    Public Property AdditionalRecipients As List(Of String)
    ''' <summary>
    ''' When set, it is saved as PNG and linked to the HTML view; only the two silence types place a
    ''' reference to it in the template.
    ''' </summary>
    Public Property EmbeddedImage As Image = Nothing
    ''' <summary>
    ''' InternalSendEmail overwrites UseCredentials, Username, Password, UseSSL and Port from the
    ''' application settings before each send, so values a caller sets here do not reach the SMTP
    ''' client.
    ''' </summary>
    Public Property UseCredentials As Boolean = False
    Public Property Username As String
    Public Property Password As String
    Public Property UseSSL As Boolean = False
    Public Property Port As Integer
    Private Property SMTPServer As String = ""
    Private Property FromAddress As String = ""
    Private Property Recipients As List(Of String)
    ''' <summary>
    ''' Throttle interval in minutes, used as the default when the frequency setting is read; with
    ''' 240, an email last sent at 10:00 may go again from 14:00.
    ''' </summary>
    Public Property DefaultFrequency As Integer = 240 ' Default email frequency in minutes
    ''' <summary>
    ''' Name of a per-email enable setting; a blank name skips the check, and a value that Val reads
    ''' as 0 stops the send.
    ''' </summary>
    Public Property EnabledSettingName As String = ""
    Public Property FrequencySettingName As String = ""
    ''' <summary>
    ''' Name of a Boolean setting that turns throttling on for this email; it is read only when
    ''' UseThrottling is True, and a missing setting counts as True.
    ''' </summary>
    Public Property ThrottleSettingName As String = ""
    ''' <summary>
    ''' When False, IsTimeToSendEmail returns True without touching the database.
    ''' </summary>
    Public Property UseThrottling As Boolean = False
    ''' <summary>
    ''' Key under which the last send time is stored per LogId and read back by the throttle check.
    ''' </summary>
    Public Property LastSentSettingName As String = ""


    ''' <summary>
    ''' Copies the given connection string and changes only the catalog, so every later query goes
    ''' to the logging database whatever catalog the caller named.
    ''' </summary>
    Public Sub New(ByRef ConnStr As String)

        ' Change the connection string Initial Catalog to the logging database
        Dim Builder As New SqlConnectionStringBuilder(ConnStr)
        Builder.InitialCatalog = "MyriadLogging"
        ConnectionStr = Builder.ToString

    End Sub

    ''' <summary>
    ''' Stores the time as text from Date.ToString; IsTimeToSendEmail reads it back with
    ''' Date.TryParse.
    ''' </summary>
    Private Sub UpdateLastSent(ByRef SettingName As String, ByVal lastSent As Date)

        Dim db As New SQLDatabase(ConnectionStr)

        db.SetLogInfoSetting(LogId, SettingName, lastSent.ToString)

    End Sub

    ''' <summary>
    ''' Returns True at once when UseThrottling is off and False when no SMTP server is set. When
    ''' the throttle setting is off, it returns True; otherwise it returns True only if no last send
    ''' time is stored or the interval has passed since it.
    ''' </summary>
    Private Function IsTimeToSendEmail() As Boolean

        ' Check whether throttling is required
        ' Check the last sent date to see if now is greater than or equal to last sent + frequency

        EnterMethod()

        ' If throttling is not turned on, just send the email
        If UseThrottling = False Then
            Dim dbg As String = "UseThrottling is not set"
            ExitMethod(dbg)
            Return True
        End If

        ' The result starts False, so an exception before any branch sets it means no send.
        IsTimeToSendEmail = False

        ' Default the frequency
        Dim Frequency As Double = DefaultFrequency

        ' Captured once, so the comparison below uses one fixed instant.
        Dim Now As Date = Date.Now
        Dim LastSent As Date = Nothing
        Dim db As New SQLDatabase(ConnectionStr)

        Try
            Using conn As New SqlConnection(ConnectionStr)
                conn.Open()

                ' If there's no SMTP server, don't bother
                If String.IsNullOrWhiteSpace(ReadSettingFromDatabase(conn, "Application.SMTPServer", "", False)) Then
                    Dim dbg As String = "SMTP Server is not set"
                    Append(dbg, DebugMode.Normal, DebugIndent.None)
                    Return False
                End If

                Dim ThrottleEmail As Boolean = False
                If Not String.IsNullOrWhiteSpace(ThrottleSettingName) Then
                    ' Defaults to True, so when the setting is missing the log is throttled.
                    ThrottleEmail = ReadSettingFromDatabase(Of Boolean)(conn, ThrottleSettingName, True, False)
                End If

                ' If throttling is turned on, check the frequency
                If ThrottleEmail = True Then
                    If UseThrottling Then
                        ' Override the frequency if it has been specified
                        Frequency = Val(ReadSettingFromDatabase(Of Double)(conn, FrequencySettingName, Frequency, False))

                        ' Then the date/time of the last sent email, if any
                        Dim strLastSent = db.GetLogInfoSetting(conn, LogId, LastSentSettingName, LastSent)

                        ' No stored time, or text that does not parse as a date, counts as never
                        ' sent and allows the send.
                        If Date.TryParse(strLastSent, LastSent) Then
                            ' If last sent + frequency is now or earlier, it is time to send the email again
                            If LastSent.AddMinutes(Frequency) <= Now Then
                                IsTimeToSendEmail = True
                            End If
                        Else
                            IsTimeToSendEmail = True
                        End If
                    End If
                Else
                    ' If we don't need to throttle, just return that we can send the email
                    IsTimeToSendEmail = True
                End If
            End Using
        Catch ex As Exception
            ' The exception is logged and the result keeps whatever value was set before it,
            ' normally False.
            AppendException(DebugMode.Normal, ex)
        End Try

        Dim dbg2 As String = "It is " & If(IsTimeToSendEmail, "time", "not time") & " to send the email"
        ExitMethod(dbg2)

    End Function

    ''' <summary>
    ''' Synchronous entry point; any exception escaping InternalSendEmail is logged and turned into
    ''' a False result.
    ''' </summary>
    Public Function SendEmail() As Boolean

        EnterMethod(DebugMode.Normal)

        Dim success As Boolean = False

        Try
            success = InternalSendEmail()
        Catch ex As Exception
            AppendException(DebugMode.Normal, ex)
        End Try

        ExitMethod(DebugMode.Normal)

        Return success

    End Function

    ''' <summary>
    ''' Returns True only after smtp.Send has returned and the send time has been stored; each
    ''' failure path returns False.
    ''' </summary>
    Private Function InternalSendEmail() As Boolean

        EnterMethod(DebugMode.Normal)

        InternalSendEmail = False

        ' First check whether we need to do anything
        If IsTimeToSendEmail() = False Then
            ExitMethod()
            Return False
        End If

        ' A short-lived connection used only for the gating checks; it is closed before the
        ' message is built.
        Using conn As New SqlConnection(ConnectionStr)
            conn.Open()

            ' If there is no SMTPServer setting, don't send the email
            If String.IsNullOrWhiteSpace(ReadSettingFromDatabase(conn, "Application.SMTPServer", "", False)) Then
                Dim dbg As String = "SMTP Server is not set, not sending email"
                Append(dbg, DebugMode.Normal, DebugIndent.None)
                Return False
            End If

            ' If we are using an email enabling setting, skip the email if it is false
            If Not String.IsNullOrWhiteSpace(EnabledSettingName) Then
                ' The default "-1" makes a missing setting count as enabled; only a value that Val
                ' reads as 0 stops the send.
                If Val(ReadSettingFromDatabase(conn, EnabledSettingName, "-1", False)) = 0 Then
                    Dim dbg As String = "Email setting " & EnabledSettingName & " is set to FALSE, not sending email"
                    Append(dbg, DebugMode.Normal, DebugIndent.None)
                    Return False
                End If
            End If
        End Using

        Dim db As New SQLDatabase(ConnectionStr)
        Dim ImageStream As MemoryStream = Nothing
        Dim htmlView As AlternateView = Nothing
        Dim ImageLink As LinkedResource = Nothing

        ' Get the general settings
        LastError = ""

        ' The Finally below also runs on the early Returns inside this Try, disposing whichever
        ' image and view objects were created.
        Try

            Dim AlertRecipients As New List(Of Tuple(Of String, String))
            ' All application settings are loaded once into a dictionary, and the lookups below
            ' read from it rather than querying again.
            Dim settings = db.GetAppSettings

            ' See if there is an Admin List
            If SendToAdminList Then
                ' Slots 1 to 5 are read; blank addresses are skipped, so gaps are allowed, and
                ' each name comes from the slot with the same index.
                For index = 1 To 5
                    Dim email As String = db.GetDictionarySetting(settings, "Application.EmailAlertAddress." & index.ToString, "")
                    If Not String.IsNullOrWhiteSpace(email) Then
                        Dim name As String = db.GetDictionarySetting(settings, "Application.EmailAlertName." & index.ToString, "")
                        AlertRecipients.Add(New Tuple(Of String, String)(email, name))
                    End If
                Next
            End If

            ' add any additional recipients
            If AdditionalRecipients IsNot Nothing AndAlso AdditionalRecipients.Count Then
                ' Extra recipients carry an empty display name.
                AlertRecipients.AddRange(AdditionalRecipients.Select(Function(e) New Tuple(Of String, String)(e, "")))
            End If

            ' If we have no recipients then we can't continue
            If AlertRecipients.Count = 0 Then
                ' Reached when the admin list is off or empty and no extra recipients were given.
                LastError = "No Email alert recipient addresses specified."
                Append(LastError, DebugMode.Normal, DebugIndent.None)
                Return False
            End If

            ' Get the email Settings
            FromAddress = db.GetDictionarySetting(settings, "Application.FromEmailAddress", "")
            If (String.IsNullOrWhiteSpace(FromAddress)) Then
                LastError = "No from Address specified."
                Append(LastError, DebugMode.Normal, DebugIndent.None)
                Return False
            End If

            SMTPServer = db.GetDictionarySetting(settings, "Application.SMTPServer", "")
            ' Val turns non-numeric text into 0, and the result passes through ToRange with bounds
            ' 0 and 65535; a missing setting gives 25.
            Port = ToRange(Val(db.GetDictionarySetting(settings, "Application.EmailPort", "25")), 0, 65535)
            ' Any nonzero value enables SSL; a missing setting defaults to "0", off.
            UseSSL = Not (Val(db.GetDictionarySetting(settings, "Application.EnableSSLEmail", "0")) = 0)

            ' Get the email username
            Username = db.GetDictionarySetting(settings, "Application.EmailUsername", "")
            ' The password is stored encrypted and is decrypted with CryptoAES before use.
            Password = CryptoAES.Decrypt(db.GetDictionarySetting(settings, "Application.EmailPassword", ""), "CRYPTO_PASSPHRASE", "CRYPTO_SALT", "CRYPTO_IV_16CHAR")

            ' We don't always want to use credentials
            UseCredentials = Not (Val(db.GetDictionarySetting(settings, "Application.UseEmailCredentials", "")) = 0)

            ' Read the body text from the template

            Dim EmailTemplate As String = ""
            ' Normal unless the chosen type raises it to High below.
            Dim Priority As MailPriority = MailPriority.Normal

            ' Only LogDeleteComplete and Generic overwrite Subject; the other types keep the
            ' caller's Subject.
            Select Case EmailType
                Case EmailTypeEnum.RecorderTerminated
                    EmailTemplate = My.Resources.EmailResources.RecorderTerminatedEmail.ToString

                Case EmailTypeEnum.ServiceShutdown
                    EmailTemplate = My.Resources.EmailResources.ServiceShutdownEmail.ToString

                Case EmailTypeEnum.LogDeleteComplete
                    EmailTemplate = My.Resources.EmailResources.LogDeletionCompleteEmail.ToString
                    Subject = "Log Deletion Complete"

                Case EmailTypeEnum.DiskSpaceWarning
                    EmailTemplate = My.Resources.EmailResources.DiskSpaceEmail.ToString
                    Priority = MailPriority.High

                Case EmailTypeEnum.SilenceDetected
                    EmailTemplate = My.Resources.EmailResources.SilenceStartedEmail.ToString
                    Priority = MailPriority.High

                Case EmailTypeEnum.RecorderInitialisationFailure
                    EmailTemplate = My.Resources.EmailResources.RecorderInitialisationFailureEmail.ToString

                Case EmailTypeEnum.LogProcessorErrors
                    EmailTemplate = My.Resources.EmailResources.LogProcessorErrors.ToString

                Case EmailTypeEnum.LateDABUpdate
                    EmailTemplate = My.Resources.EmailResources.LateDABUpdateEmail.ToString
                    Priority = MailPriority.High

                Case EmailTypeEnum.ShortFile
                    EmailTemplate = My.Resources.EmailResources.ShortFileEmail.ToString
                    Priority = MailPriority.High

                Case EmailTypeEnum.LogsStoppedLowDiskSpace
                    EmailTemplate = My.Resources.EmailResources.LogStoppedLowDiskSpaceEmail.ToString
                    Priority = MailPriority.High

                Case EmailTypeEnum.Generic
                    EmailTemplate = My.Resources.EmailResources.GenericEmail.ToString
                    Subject = "Notification"

                Case EmailTypeEnum.LicenseExpiry
                    EmailTemplate = My.Resources.EmailResources.LicenseExpiryEmail.ToString
                    Priority = MailPriority.High

                Case EmailTypeEnum.SilenceEnded
                    EmailTemplate = My.Resources.EmailResources.SilenceStoppedEmail.ToString
                    Priority = MailPriority.High

                Case EmailTypeEnum.LateEpgUpdate
                    EmailTemplate = My.Resources.EmailResources.LateEPGUpdateEmail.ToString
                    Priority = MailPriority.High

                Case EmailTypeEnum.DatabaseSize
                    EmailTemplate = My.Resources.EmailResources.DatabaseSizeEmail.ToString
                    Priority = MailPriority.High

                ' Reached only for values outside 1 to 15, since each alias shares a value with a
                ' listed member.
                Case Else
                    LastError = "Unknown email type"
                    Return False

            End Select


            ' Disposing the message also disposes the alternate views it holds once the send is
            ' over.
            Using message = New MailMessage()
                ' The sender address from the settings is paired with a fixed display name.
                message.From = New MailAddress(FromAddress, "Myriad Logging")

                ' Add them 
                For Each addr In AlertRecipients
                    ' An unparsable address is logged and skipped so the others still receive the
                    ' mail; if none parse, Send throws and the Catch below sets LastError.
                    Try
                        message.To.Add(New MailAddress(addr.Item1, addr.Item2))
                    Catch ex As Exception
                        Append($"Could not parse email address {addr.Item1}", DebugMode.Normal, DebugIndent.None)
                    End Try
                Next

                ' The subject is prefixed with the upper-case machine name, so a host named
                ' studio1 gives "STUDIO1 - Log Deletion Complete".
                message.Subject = $"{My.Computer.Name.ToUpper} - {Subject}"
                message.IsBodyHtml = True
                message.BodyEncoding = System.Text.Encoding.UTF8
                message.Priority = Priority
                ' Substitute items in the template
                EmailTemplate = EmailTemplate.Replace("#ML5_LOGNAME#", LogName)
                EmailTemplate = EmailTemplate.Replace("#ML5_COMPUTERNAME#", My.Computer.Name.ToUpper)
                ' EmailBody is inserted into the HTML as it stands, so any markup in it is
                ' rendered.
                EmailTemplate = EmailTemplate.Replace("#ML5_EMAIL_BODY#", EmailBody)
                EmailTemplate = EmailTemplate.Replace("#COMPANY#", "GaldeLio")
                EmailTemplate = EmailTemplate.Replace("#PRODUCT#", "Myriad Logging")
                EmailTemplate = EmailTemplate.Replace("#YEAR#", Now.Year)

                ' With an image, only the silence types fill the placeholder with text and a cid
                ' reference; other types leave it unreplaced. Without an image, the placeholder is
                ' removed.
                If EmbeddedImage IsNot Nothing Then
                    ' If we have an embedded image, there are additional pieces of the EMail
                    If EmailType = EmailTypeEnum.SilenceDetected Then
                        EmailTemplate = EmailTemplate.Replace("#ML5_SILENCE_IMAGE#",
                                               "<br/>The image shows the audio levels at the time of the silence.<br /><br/><img src='cid:embeddedImage'/>")
                    ElseIf EmailType = EmailTypeEnum.SilenceEnded Then
                        EmailTemplate = EmailTemplate.Replace("#ML5_SILENCE_IMAGE#",
                                              "<br/>The image shows the audio levels at the end of the silence.<br /><br/><img src='cid:embeddedImage'/>")
                    End If
                Else
                    EmailTemplate = EmailTemplate.Replace("#ML5_SILENCE_IMAGE#", "")
                End If

                Append("Creating alternate email view", DebugMode.Normal, DebugIndent.None)
                ' The body is carried by this HTML view; message.Body itself is never set.
                htmlView = AlternateView.CreateAlternateViewFromString(EmailTemplate, Nothing, MediaTypeNames.Text.Html)

                ' Do we have an image to embed in the email
                If EmbeddedImage IsNot Nothing Then

                    Dim ct As ContentType
                    Append("Embedding image", DebugMode.Normal, DebugIndent.None)

                    ' If there is an image to embed, save it to a stream, then add to the view as linked resource
                    ImageStream = New MemoryStream()
                    ' The stream is left at its end after saving, so its position is reset to 0
                    ' for LinkedResource to read the image from the start.
                    EmbeddedImage.Save(ImageStream, System.Drawing.Imaging.ImageFormat.Png)
                    ImageStream.Position = 0
                    ct = New ContentType("image/png")
                    ImageLink = New LinkedResource(ImageStream)
                    ' This Content-ID must match the 'cid:embeddedImage' reference inserted into
                    ' the template above.
                    ImageLink.ContentId = "embeddedImage"
                    ImageLink.ContentType = ct
                    htmlView.LinkedResources.Add(ImageLink)
                    ' A plain-text view first makes the message multipart, so the image goes with the HTML.
                    message.AlternateViews.Add(AlternateView.CreateAlternateViewFromString(Subject, Nothing, MediaTypeNames.Text.Plain))
                End If

                ' Added last, as the preferred alternative, so clients that render HTML show it
                ' rather than the plain subject text.
                message.AlternateViews.Add(htmlView)

                Using smtp = New SmtpClient(SMTPServer, Port)
                    ' When the setting is off, the client keeps its default credential handling.
                    If (UseCredentials = True) Then
                        smtp.UseDefaultCredentials = False
                        smtp.Credentials = New System.Net.NetworkCredential(Username, Password)
                    End If
                    Try
                        ' The idle time is in milliseconds, so the pooled SMTP connection closes
                        ' almost as soon as the send ends.
                        smtp.ServicePoint.MaxIdleTime = 2
                    Catch ex As NotImplementedException
                        ' Mono has no ServicePoint for SmtpClient; its connections are not pooled.
                    End Try
                    smtp.EnableSsl = UseSSL
                    smtp.DeliveryMethod = SmtpDeliveryMethod.Network
                    Append("Sending email", DebugMode.Normal, DebugIndent.None)
                    smtp.Send(message)
                    ' Written only after Send returns, so a failed send leaves the throttle timer
                    ' unchanged.
                    UpdateLastSent(LastSentSettingName, Date.Now)

                End Using

            End Using

            LastError = ""
            InternalSendEmail = True

        Catch ex As Exception
            ' Records the type and server with the exception text for callers that read LastError.
            LastError = $"Failed to send email of type {EmailType.ToString} via {SMTPServer}: {ex.Message}"
            AppendException(DebugMode.Normal, ex)
            InternalSendEmail = False
        Finally
            ' Runs on success, failure and the early Returns above; each object is disposed only
            ' if it was created.
            If ImageStream IsNot Nothing Then
                ImageStream.Dispose()
            End If

            If htmlView IsNot Nothing Then
                htmlView.Dispose()
            End If

            If ImageLink IsNot Nothing Then
                ImageLink.Dispose()
            End If

        End Try

        ExitMethod(DebugMode.Normal)

    End Function

    ''' <summary>
    ''' Runs InternalSendEmail on the thread pool with the same instance state, so overlapping calls
    ''' on one instance share FromAddress, Subject and LastError.
    ''' </summary>
    Public Async Function SendEmailAsync() As Task(Of Boolean)

        EnterMethod(DebugMode.Normal)

        Dim success As Boolean

        Try
            success = Await Task.Run(Of Boolean)(AddressOf InternalSendEmail)
        Catch ex As Exception
            AppendException(DebugMode.Normal, ex)
            success = False
        End Try

        ExitMethod(DebugMode.Normal)

        Return success

    End Function

End Class
