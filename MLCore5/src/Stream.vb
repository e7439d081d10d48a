Option Explicit On
''' <summary>
''' Holds one logging stream's configuration, read from the database by Load and then normalised by
''' Validate. The shared comparison functions report which groups of settings differ between the
''' running copy and a newly loaded copy.
''' </summary>
Public Class Stream
    ''' <summary>
    ''' Set from the LogId passed to Load. Load then uses it as the key for the Log row, the
    ''' settings dictionary and the hardware lookup.
    ''' </summary>
    Public Property ID As Integer

    Public Property GUID As String
    Public Property Name As String
    Public Property Description As String
    ''' <summary>
    ''' Validate always leaves this ending in the platform directory separator, so callers can
    ''' append file names directly; an empty value becomes just the separator.
    ''' </summary>
    Public Property RootDirectory As String
    Public Property ClientPath As String
    Public Property AutoStart As Boolean

    ''' <summary>
    ''' Load replaces a stored format that is missing or not MP2, MP3, WAV or OPUS with
    ''' LoggingAudioFormat.Default. Only ProductionFormat.Frequency takes part in the restart and
    ''' recorder change checks.
    ''' </summary>
    Public Property ProductionFormat As LoggingAudioFormat
    Public Property StandardFormat As LoggingAudioFormat
    Public Property ArchiveFormat As LoggingAudioFormat
    Public Property PreviewFormat As LoggingAudioFormat
    Public Property CreatePreviews As Boolean

    ''' <summary>
    ''' These three ages are in hours. The constructor and Load's column fallbacks use 336 (14 × 24,
    ''' two weeks), 0 and 1008 (42 × 24, six weeks), and Validate bounds them to 240000, 480000 and
    ''' 720000.
    ''' </summary>
    Public Property StandardiseAfterHours As Integer
    Public Property ArchiveAfterHours As Integer
    Public Property DeleteAfterHours As Integer

    ''' <summary>
    ''' Load falls back to 1 when the StreamType column is missing, and Validate keeps the value
    ''' between 1 and 2.
    ''' </summary>
    Public Property StreamType As LoggingAudioFormat.StreamType
    Public Property DeviceIDOrURL As String
    Public Property AudioChannels As LogChannels
    ''' <summary>
    ''' Only the constructor sets this (to 44100); Load does not read a frequency column.
    ''' </summary>
    Public Property AudioFrequencyDeprecated As Integer
    Public Property OnlyLogMetadataOnChange As Boolean
    Public Property CaptureMetadata As Boolean
    Public Property MetadataFormat As String
    Public Property MetadataFields As String

    ''' <summary>
    ''' This stays Nothing until Load runs with bLoadHardware. HardwareChanged reads Connections on
    ''' both streams, so both must have been loaded with hardware first.
    ''' </summary>
    Public Property Hardware As GaldeLio.HardwareServiceCore5.Connections

    Public Property EnableSilenceDetector As Boolean
    Public Property SilenceStartTriggerSec As Integer
    Public Property SilenceEndTriggerSec As Integer
    Public Property SilenceVolumePercent As Integer
    Public Property SilenceDetectorChannels As Integer

    Public Property PulseHardwareLine As Boolean
    Public Property PulseHardwareServerId As Integer
    Public Property PulseDeviceId As Integer
    Public Property PulseHardwareLineId As Integer
    Public Property PulseHardwareServerName As String
    Public Property PulseHardwareLineName As String
    Public Property PulseDeviceName As String
    ''' <summary>
    ''' Pulse length in seconds, read from SilenceDetector.PulseSeconds and bounded 1..60 by
    ''' Validate.
    ''' </summary>
    Public Property PulseHardwareSs As Integer

    Public Property SilenceAlarmSendEmail As Boolean
    Public Property SilenceAlarmSendEmailTo As String
    Public Property SilenceSendAdminEmail As Boolean

    Public Property DABEnabled As Boolean
    Public Property DABServiceName As String
    ''' <summary>
    ''' After Load this holds the decrypted text of DAB.ServicePassword. If decryption throws, the
    ''' value set before Load is kept, which is empty for a new instance.
    ''' </summary>
    Public Property DABServicePass As String
    Public Property DABPort As Integer
    Public Property DABPassThruEnabled As Boolean
    Public Property DABPassThruAddress As String
    Public Property DABPassThruPort As Integer
    Public Property DABPassThruServiceName As String
    Public Property DABPassThruServicePass As String
    Public Property DABSendLateEmail As Boolean
    ''' <summary>
    ''' Built from Email.LateDabUpdateFrequencyMins in minutes, so a stored 20 gives a 20-minute
    ''' TimeSpan.
    ''' </summary>
    Public Property DABEmailFrequency As TimeSpan

    Public Property CaptureTweets As Boolean
    Public Property CaptureTwitterAccounts As String

    ''' <summary>
    ''' Load stores the connection string it was given here, but only when at least one load flag is
    ''' set.
    ''' </summary>
    Public Property ConnectionStr As String
    ''' <summary>
    ''' Load clears this on entry and fills it only with the message of an exception caught during
    ''' loading or validation.
    ''' </summary>
    Public Property LastError As String

    Public Property EpgImportEnabled As Boolean
    Public Property EpgPort As Integer
    Public Property EpgSendLateEmail As Boolean
    ''' <summary>
    ''' Minutes before a late EPG email. The constructor default is 2 × 60 = 120, and Load passes
    ''' the stored value through ToRange with limits 1 and 1440.
    ''' </summary>
    Public Property EpgLateEmailMins As Integer

    Public Property ImportNowPlaying As Boolean
    ''' <summary>
    ''' NowPlayingPort: Load resets any value outside 0..65535 to 0 and switches ImportNowPlaying
    ''' off with it.
    ''' </summary>
    Public Property NowPlayingPort As Integer

    ''' <summary>
    ''' Loads up to three independent groups: Log table columns, key/value settings, and hardware
    ''' connections. It returns True on success, or when no group is requested. It returns False
    ''' when the Log row is missing or any exception occurs, then sets LastError only in the
    ''' exception case. Validate runs after every successful load, whichever groups were chosen.
    ''' </summary>
    Function Load(ByRef ConnStr As String, ByRef LogId As Integer,
                  ByVal bLoadMainSettings As Boolean,
                  ByVal bLoadOtherSettings As Boolean,
                  ByVal bLoadHardware As Boolean) As Boolean

        ___BRDebug.EnterMethod()
        LastError = ""

        Dim bRV As Boolean = True

        ' With all flags off, the method returns True without touching ConnectionStr or ID.
        If Not bLoadMainSettings AndAlso Not bLoadOtherSettings AndAlso Not bLoadHardware Then
            ___BRDebug.ExitMethod()
            Return bRV 'nothing to do
        End If

        ConnectionStr = ConnStr
        Me.ID = LogId
        Try
            ' The connection stays open for every group, because LoadHardware below reuses it
            ' directly.
            Using SQLConn As New Data.SqlClient.SqlConnection(ConnStr)
                SQLConn.Open()
                If bLoadMainSettings Then
                    ' LogId is numeric, so it is appended to the query text as its decimal form
                    ' after the statement that switches to the logging database.
                    Using command As New Data.SqlClient.SqlCommand("USE MyriadLogging;" &
                                         "SELECT * FROM [Log] WHERE ID = " & LogId, SQLConn)
                        Using reader As Data.SqlClient.SqlDataReader = command.ExecuteReader()
                            ' Each SafeItem call supplies the value used when the column is
                            ' absent. For example, a missing Channels column gives 3.
                            If reader.Read Then
                                Me.Name = DatabaseFn.SafeItem(reader, "Name", "<Untitled>")
                                ' A row with no GUID value gets a freshly generated one, so two
                                ' loads of such a row yield different GUIDs.
                                GUID = DatabaseFn.SafeItem(reader, "GUID", System.Guid.NewGuid.ToString())

                                Me.StreamType = CType(DatabaseFn.SafeItem(Of Integer)(reader, "StreamType", 1), LoggingAudioFormat.StreamType)
                                Me.DeviceIDOrURL = DatabaseFn.SafeItem(reader, "DeviceIDOrURL", "")
                                Me.AudioChannels = CType(DatabaseFn.SafeItem(Of Integer)(reader, "Channels", 3), LogChannels)
                                ' The reader's fallbacks match the constructor's defaults, so a
                                ' missing column leaves the same value a new Stream would have.
                                Me.StandardiseAfterHours = DatabaseFn.SafeItem(Of Integer)(reader, "StandardiseAfterHours", 336)
                                Me.ArchiveAfterHours = DatabaseFn.SafeItem(Of Integer)(reader, "ArchiveAfterHours", 0)
                                Me.DeleteAfterHours = DatabaseFn.SafeItem(Of Integer)(reader, "DeleteAfterHours", 1008)
                                Me.RootDirectory = DatabaseFn.SafeItem(reader, "RootDirectory", "")

                                Me.ClientPath = DatabaseFn.SafeItem(reader, "SharePath", "")
                                ' Soundcard streams never carry a metadata format; the column is
                                ' ignored and the field is blanked.
                                If Me.StreamType = LoggingAudioFormat.StreamType.Soundcard Then
                                    Me.MetadataFormat = ""
                                Else
                                    Me.MetadataFormat = DatabaseFn.SafeItem(reader, "MetadataFormat", "")
                                End If

                            Else
                                ' A missing row is not an exception, so it is signalled through
                                ' bRV and handled after the reader is disposed.
                                bRV = False
                            End If
                        End Using
                    End Using
                    ' This path leaves LastError empty and only writes the message to the debug
                    ' log. Returning here also skips the other groups and Validate.
                    If Not bRV Then
                        Dim msg = "Log with ID " & LogId & " not found"
                        ___BRDebug.ExitMethod(msg)
                        Return bRV
                    End If

                End If

                ' A single SQLDatabase serves both the settings and hardware groups, and it is
                ' built only when one of them is requested.
                Dim sqlDB As SQLDatabase = Nothing
                If bLoadOtherSettings Or bLoadHardware Then
                    sqlDB = New SQLDatabase(ConnStr)
                End If

                If bLoadOtherSettings Then
                    With sqlDB
                        ' All the settings below come from this one dictionary.
                        ' GetDictionarySetting returns the given fallback when a key is absent,
                        ' and that fallback mirrors the constructor's default.
                        Dim dictSettings = .GetLogSettings(Me.ID)
                        Me.Description = CStr(.GetDictionarySetting(dictSettings, "General.Description", ""))

                        ' FromString returns Nothing for an empty or unreadable string, which the
                        ' next check turns into the default format.
                        Me.ProductionFormat = LoggingAudioFormat.FromString(CStr(.GetDictionarySetting(dictSettings, "Audio.ProductionFormat", "")))
                        If Me.ProductionFormat Is Nothing Then
                            Me.ProductionFormat = LoggingAudioFormat.Default()
                        Else
                            ' extra validation
                            Select Case ProductionFormat.Format
                                ' Only these four file formats are accepted; any other parsed
                                ' format is replaced with LoggingAudioFormat.Default.
                                Case LoggingAudioFormat.FileFormat.MP2, LoggingAudioFormat.FileFormat.MP3, LoggingAudioFormat.FileFormat.WAV, LoggingAudioFormat.FileFormat.OPUS
                                    ' okay
                                Case Else
                                    ProductionFormat = LoggingAudioFormat.Default
                            End Select
                        End If

                        Me.StandardFormat = LoggingAudioFormat.FromString(CStr(.GetDictionarySetting(dictSettings, "Audio.StandardFormat", "")))
                        If Me.StandardFormat Is Nothing Then
                            Me.StandardFormat = LoggingAudioFormat.Default()
                        Else
                            'extra validation
                            Select Case StandardFormat.Format
                                Case LoggingAudioFormat.FileFormat.MP2, LoggingAudioFormat.FileFormat.MP3, LoggingAudioFormat.FileFormat.WAV, LoggingAudioFormat.FileFormat.OPUS
                                    ' okay
                                Case Else
                                    StandardFormat = LoggingAudioFormat.Default
                            End Select
                        End If

                        Me.ArchiveFormat = LoggingAudioFormat.FromString(CStr(.GetDictionarySetting(dictSettings, "Audio.ArchiveFormat", "")))
                        If Me.ArchiveFormat Is Nothing Then
                            Me.ArchiveFormat = LoggingAudioFormat.Default()
                        Else
                            Select Case ArchiveFormat.Format
                                Case LoggingAudioFormat.FileFormat.MP2, LoggingAudioFormat.FileFormat.MP3, LoggingAudioFormat.FileFormat.WAV, LoggingAudioFormat.FileFormat.OPUS
                                    ' okay
                                Case Else
                                    ArchiveFormat = LoggingAudioFormat.Default
                            End Select
                        End If

                        ' An empty preview setting falls back to DefaultPreviewFormat, but a
                        ' parsed preview format outside the four accepted types is replaced with
                        ' LoggingAudioFormat.Default.
                        Me.PreviewFormat = LoggingAudioFormat.FromString(CStr(.GetDictionarySetting(dictSettings, "Audio.PreviewFormat", "")))
                        If Me.PreviewFormat Is Nothing Then
                            Me.PreviewFormat = LoggingAudioFormat.DefaultPreviewFormat()
                        Else
                            Select Case PreviewFormat.Format
                                Case LoggingAudioFormat.FileFormat.MP2, LoggingAudioFormat.FileFormat.MP3, LoggingAudioFormat.FileFormat.WAV, LoggingAudioFormat.FileFormat.OPUS
                                    ' okay
                                Case Else
                                    PreviewFormat = LoggingAudioFormat.Default
                            End Select
                        End If

                        ' Val reads the leading number of the stored text, so "1" gives True and
                        ' "0" or an empty string gives False.
                        Me.CreatePreviews = (Val(.GetDictionarySetting(dictSettings, "Audio.CreatePreviews", 0)) <> 0)
                        ' CStr then CBool, so the stored text must be a form CBool accepts, such
                        ' as "True", "False" or a number. Any other text throws, and the outer
                        ' Catch fails the whole Load.
                        Me.CaptureMetadata = CBool(CStr(.GetDictionarySetting(dictSettings, "MetadataCapture.Enabled", False)))
                        Me.MetadataFields = CStr(.GetDictionarySetting(dictSettings, "MetadataCapture.Fields", ""))
                        Me.OnlyLogMetadataOnChange = (Val(.GetDictionarySetting(dictSettings, "MetadataCapture.OnlyOnChange", False)) <> 0)

                        ' Unlike most flags this uses CBool directly, and its fallback is True,
                        ' matching the constructor's AutoStart.
                        Me.AutoStart = CBool(.GetDictionarySetting(dictSettings, "General.Autostart", True))

                        ' The silence detector settings follow the Val(...) <> 0 pattern for flags
                        ' and pass the numeric ones through ToRange. Validate bounds them again
                        ' after loading.
                        Me.EnableSilenceDetector = Val(.GetDictionarySetting(dictSettings, "SilenceDetector.Enabled", False)) <> 0
                        Me.SilenceVolumePercent = CInt(Val(.GetDictionarySetting(dictSettings, "SilenceDetector.Threshold", 10)))
                        ' Both trigger times use the limits 1 and 999 seconds, the same ones
                        ' Validate applies.
                        Me.SilenceStartTriggerSec = CInt(ToRange(Val(.GetDictionarySetting(dictSettings, "SilenceDetector.StartTrigger", 10)), 1, 999))
                        Me.SilenceEndTriggerSec = CInt(ToRange(Val(.GetDictionarySetting(dictSettings, "SilenceDetector.EndTrigger", 2)), 1, 999))
                        ' The detector's channel setting is limited to 1..3 here, but Validate
                        ' does not check it again.
                        Me.SilenceDetectorChannels = CInt(ToRange(Val(.GetDictionarySetting(dictSettings, "SilenceDetector.Channels", 3)), 1, 3))

                        Me.PulseHardwareLine = Val(.GetDictionarySetting(dictSettings, "SilenceDetector.PulseHardwareLine", 0)) <> 0
                        Me.PulseHardwareSs = CInt(Val(.GetDictionarySetting(dictSettings, "SilenceDetector.PulseSeconds", 10)))

                        Me.SilenceAlarmSendEmail = Val(.GetDictionarySetting(dictSettings, "SilenceDetector.SendEmail", False)) <> 0
                        Me.SilenceAlarmSendEmailTo = CStr(.GetDictionarySetting(dictSettings, "SilenceDetector.SendEmailTo", ""))
                        Me.SilenceSendAdminEmail = Val(.GetDictionarySetting(dictSettings, "SilenceDetector.SendAdminEmail", False)) <> 0

                        ' An ID of -1 and a name of "(not set)" are the values used when no pulse
                        ' target has been chosen, as in the constructor.
                        Me.PulseHardwareServerId = CInt(Val(.GetDictionarySetting(dictSettings, "SilenceDetector.PulseServerId", -1)))
                        Me.PulseDeviceId = CInt(Val(.GetDictionarySetting(dictSettings, "SilenceDetector.PulseDeviceId", -1)))
                        Me.PulseHardwareLineId = CInt(Val(.GetDictionarySetting(dictSettings, "SilenceDetector.PulseLineId", -1)))

                        Me.PulseHardwareServerName = CStr(.GetDictionarySetting(dictSettings, "SilenceDetector.PulseServerName", "(not set)"))
                        Me.PulseHardwareLineName = CStr(.GetDictionarySetting(dictSettings, "SilenceDetector.PulseLineName", "(not set)"))
                        Me.PulseDeviceName = CStr(.GetDictionarySetting(dictSettings, "SilenceDetector.PulseDeviceName", "(not set)"))

                        ' Appending "" turns the stored value into text before Val reads it, so a
                        ' stored "1" enables DAB.
                        Me.DABEnabled = Val(.GetDictionarySetting(dictSettings, "DAB.Enabled", False) & "") <> 0
                        Me.DABPort = CInt(Val(.GetDictionarySetting(dictSettings, "DAB.Port", 0)))
                        Me.DABServiceName = CStr(.GetDictionarySetting(dictSettings, "DAB.ServiceName", ""))
                        ' Each decryption has its own Try, so a bad stored password only logs a
                        ' message and leaves the rest of the settings loading.
                        Try
                            Me.DABServicePass = CryptoAES.Decrypt(CStr(.GetDictionarySetting(dictSettings, "DAB.ServicePassword", "")), "CRYPTO_PASSPHRASE", "CRYPTO_SALT", "CRYPTO_IV_16CHAR")
                        Catch ex As Exception
                            ___BRDebug.Append("DAB Service decryption error:" & ex.Message)
                        End Try
                        Me.DABPassThruEnabled = CBool(.GetDictionarySetting(dictSettings, "DAB.PassThruEnabled", False))
                        Me.DABPassThruAddress = CStr(.GetDictionarySetting(dictSettings, "DAB.PassThruIP", ""))
                        ' An empty or missing pass-through port becomes 0 through Val("").
                        Me.DABPassThruPort = CInt(Val(.GetDictionarySetting(dictSettings, "DAB.PassThruPort", "")))
                        Me.DABPassThruServiceName = CStr(.GetDictionarySetting(dictSettings, "DAB.PassThruServiceName", ""))
                        Me.DABSendLateEmail = Val(.GetDictionarySetting(dictSettings, "DAB.SendLateEmail", 0)) <> 0
                        ' CDbl has no Val fallback, so non-numeric text here throws and fails the
                        ' whole Load through the outer Catch.
                        Me.DABEmailFrequency = TimeSpan.FromMinutes(CDbl(.GetDictionarySetting(dictSettings, "Email.LateDabUpdateFrequencyMins", 20)))
                        Try
                            Me.DABPassThruServicePass = CryptoAES.Decrypt(CStr(.GetDictionarySetting(dictSettings, "DAB.PassThruServicePassword", "")), "CRYPTO_PASSPHRASE", "CRYPTO_SALT", "CRYPTO_IV_16CHAR")
                        Catch ex As Exception
                            ___BRDebug.Append("DAB Pass-thru decryption error:" & ex.Message)
                        End Try

                        Me.EpgImportEnabled = CBool(.GetDictionarySetting(dictSettings, "EPG.Enabled", False))
                        ' The EPG port uses the limits 0 and 65535, and an empty setting reads as
                        ' 0 through Val.
                        Me.EpgPort = CInt(ToRange(Val(.GetDictionarySetting(dictSettings, "EPG.Port", "")), 0, 65535))
                        Me.EpgSendLateEmail = CBool(.GetDictionarySetting(dictSettings, "EPG.SendLateEmail", False))
                        ' An empty setting reads as 0 before ToRange applies its limits of 1 and
                        ' 1440.
                        Me.EpgLateEmailMins = CInt(ToRange(Val(.GetDictionarySetting(dictSettings, "EPG.SendLateEmailMins", "")), 1, 1440))

                        Me.CaptureTweets = (Val(.GetDictionarySetting(dictSettings, "MetadataCapture.CaptureTweets", 0)) <> 0)
                        Me.CaptureTwitterAccounts = CStr(.GetDictionarySetting(dictSettings, "MetadataCapture.CaptureTwitterAccounts", ""))

                        Me.ImportNowPlaying = Val(.GetDictionarySetting(dictSettings, "NowPlayingMetadata.Enabled", "0")) <> 0
                        Me.NowPlayingPort = CInt(Val(.GetDictionarySetting(dictSettings, "NowPlayingMetadata.Port", "0")))

                        ' An out-of-range port disables the feature rather than being clamped. For
                        ' example, 70000 ends as port 0 with ImportNowPlaying False.
                        If Me.NowPlayingPort < 0 OrElse Me.NowPlayingPort > 65535 Then
                            Me.NowPlayingPort = 0
                            Me.ImportNowPlaying = False
                        End If


                    End With
                End If
                ' This uses Name as loaded above, so with bLoadMainSettings off every connection's
                ' reference is derived from the current Name, which is empty on a new instance.
                If bLoadHardware Then
                    Me.Hardware = sqlDB.LoadHardware(SQLConn, Me.ID)
                    For Each hc In Hardware.Connections
                        ' Every connection of this stream receives the same reference, derived
                        ' from the stream name.
                        hc.ConnectionReference = GetHardwareConnectionReference(Me.Name)
                    Next
                End If
            End Using
            ' Validate runs after the connection is disposed. An exception it throws is caught
            ' below like any load failure.
            Me.Validate()
            bRV = True
        Catch ex As Exception
            Me.LastError = ex.Message
            ___BRDebug.Append(ex.Message)
            bRV = False
        End Try
        ___BRDebug.ExitMethod()
        Return bRV
    End Function

    ''' <summary>
    ''' Normalises values in place after Load: it adds a trailing separator to RootDirectory and
    ''' bounds the retention hours, stream type, channel mode, silence trigger times, threshold and
    ''' pulse length with ToRange.
    ''' </summary>
    Sub Validate()
        ___BRDebug.EnterMethod()
        ' This needs RootDirectory to be non-Nothing; the constructor and Load's fallback both
        ' supply a string.
        If Not Me.RootDirectory.EndsWith(System.IO.Path.DirectorySeparatorChar) Then
            Me.RootDirectory &= System.IO.Path.DirectorySeparatorChar
        End If

        ' The upper limits here are in hours. For example, 240000 hours is 10000 days.
        Me.StandardiseAfterHours = ToRange(StandardiseAfterHours, 0, 240000)
        Me.ArchiveAfterHours = ToRange(Me.ArchiveAfterHours, 0, 480000)
        Me.DeleteAfterHours = ToRange(Me.DeleteAfterHours, 0, 720000)

        ' Enums are converted to Integer for ToRange and back, so the stored value stays between 1
        ' and 2.
        Me.StreamType = CType(ToRange(CInt(Me.StreamType), 1, 2), LoggingAudioFormat.StreamType)

        Me.AudioChannels = CType(ToRange(CInt(Me.AudioChannels), 1, 3), LogChannels)

        Me.SilenceStartTriggerSec = ToRange(Me.SilenceStartTriggerSec, 1, 999)
        Me.SilenceEndTriggerSec = ToRange(Me.SilenceEndTriggerSec, 1, 999)
        Me.SilenceVolumePercent = ToRange(Me.SilenceVolumePercent, 1, 100)
        ' The pulse length is limited to 1..60 seconds, but Load's fallback and the constructor
        ' both use 10.
        Me.PulseHardwareSs = ToRange(Me.PulseHardwareSs, 1, 60)
        ___BRDebug.ExitMethod()
    End Sub

    ''' <summary>
    ''' Returns True as soon as one DAB or DAB pass-through field differs. VB's string &lt;&gt;
    ''' treats Nothing and "" as equal, so neither side needs non-Nothing strings.
    ''' </summary>
    Shared Function DabChanged(ByRef streamNow As Stream, ByRef NewStream As Stream) As Boolean
        If streamNow.DABEnabled <> NewStream.DABEnabled Then Return True
        If streamNow.DABServiceName <> NewStream.DABServiceName Then Return True
        If streamNow.DABServicePass <> NewStream.DABServicePass Then Return True
        If streamNow.DABPort <> NewStream.DABPort Then Return True
        If streamNow.DABPassThruServiceName <> NewStream.DABPassThruServiceName Then Return True
        If streamNow.DABPassThruServicePass <> NewStream.DABPassThruServicePass Then Return True
        If streamNow.DABPassThruPort <> NewStream.DABPassThruPort Then Return True
        If streamNow.DABPassThruEnabled <> NewStream.DABPassThruEnabled Then Return True
        If streamNow.DABPassThruAddress <> NewStream.DABPassThruAddress Then Return True
        Return False
    End Function

    ''' <summary>
    ''' Counts are compared first. Then each current connection's server is compared with every new
    ''' connection's server by Address, Port and Reference, and the first mismatch returns True.
    ''' </summary>
    Shared Function HardwareChanged(ByRef streamNow As Stream, ByRef NewStream As Stream) As Boolean
        Dim bRV As Boolean = False
        ' A different number of connections returns True before any server is inspected; two empty
        ' lists get past this check and fall through to return False.
        If streamNow.Hardware.Connections.Count <> NewStream.Hardware.Connections.Count Then Return True
        For Each FromConnection In streamNow.Hardware.Connections
            For Each ToConnection In NewStream.Hardware.Connections
                If FromConnection.Server.Address <> ToConnection.Server.Address Then Return True
                If FromConnection.Server.Port <> ToConnection.Server.Port Then Return True
                If FromConnection.Server.Reference <> ToConnection.Server.Reference Then Return True
            Next
            If bRV = True Then Exit For
        Next
        Return bRV
    End Function

    ''' <summary>
    ''' Compares only the capture source, channel mode, production sample rate and root directory.
    ''' Other format fields, such as file type or bit rate, do not count.
    ''' </summary>
    Shared Function RecorderSettingsChanged(ByRef streamNow As Stream, ByRef NewStream As Stream) As Boolean
        If streamNow.StreamType <> NewStream.StreamType Then Return True
        If streamNow.DeviceIDOrURL <> NewStream.DeviceIDOrURL Then Return True
        If streamNow.AudioChannels <> NewStream.AudioChannels Then Return True
        ' Both ProductionFormat values must be non-Nothing, which Load and the constructor ensure.
        If streamNow.ProductionFormat.Frequency <> NewStream.ProductionFormat.Frequency Then Return True
        If streamNow.RootDirectory <> NewStream.RootDirectory Then Return True
        Return False
    End Function

    ''' <summary>
    ''' Compares the now-playing flag and port, returning True on the first difference.
    ''' </summary>
    Shared Function NowPlayingChanged(ByRef streamNow As Stream, ByRef NewStream As Stream) As Boolean
        Dim bRV As Boolean = False
        If streamNow.ImportNowPlaying <> NewStream.ImportNowPlaying Then Return True
        If streamNow.NowPlayingPort <> NewStream.NowPlayingPort Then Return True
        Return bRV
    End Function

    ''' <summary>
    ''' Compares the tweet capture flag and account list text; the comparison goes through VB string
    ''' &lt;&gt;, so Nothing and "" count as equal.
    ''' </summary>
    Shared Function TwitterChanged(ByRef streamNow As Stream, ByRef NewStream As Stream) As Boolean
        Dim bRV As Boolean = False
        If streamNow.CaptureTweets <> NewStream.CaptureTweets Then Return True
        If streamNow.CaptureTwitterAccounts <> NewStream.CaptureTwitterAccounts Then Return True
        Return bRV
    End Function

    ''' <summary>
    ''' Compares all four EPG fields, returning True on the first difference.
    ''' </summary>
    Shared Function EpgChanged(ByRef streamNow As Stream, ByRef NewStream As Stream) As Boolean
        Dim bRV As Boolean = False
        If streamNow.EpgImportEnabled <> NewStream.EpgImportEnabled Then Return True
        If streamNow.EpgPort <> NewStream.EpgPort Then Return True
        If streamNow.EpgSendLateEmail <> NewStream.EpgSendLateEmail Then Return True
        If streamNow.EpgLateEmailMins <> NewStream.EpgLateEmailMins Then Return True
        Return bRV
    End Function

    ''' <summary>
    ''' Compares the silence detector's flags, email target, channels, triggers and threshold. The
    ''' pulse settings are not part of this check.
    ''' </summary>
    Shared Function SilenceDetectorChanged(ByRef streamNow As Stream, ByRef NewStream As Stream) As Boolean
        Dim bRV As Boolean = False
        If streamNow.EnableSilenceDetector <> NewStream.EnableSilenceDetector Then Return True
        If streamNow.SilenceAlarmSendEmail <> NewStream.SilenceAlarmSendEmail Then Return True
        If streamNow.SilenceAlarmSendEmailTo <> NewStream.SilenceAlarmSendEmailTo Then Return True
        If streamNow.SilenceDetectorChannels <> NewStream.SilenceDetectorChannels Then Return True
        If streamNow.SilenceSendAdminEmail <> NewStream.SilenceSendAdminEmail Then Return True
        If streamNow.SilenceStartTriggerSec <> NewStream.SilenceStartTriggerSec Then Return True
        If streamNow.SilenceEndTriggerSec <> NewStream.SilenceEndTriggerSec Then Return True
        If streamNow.SilenceVolumePercent <> NewStream.SilenceVolumePercent Then Return True
        Return bRV
    End Function

    ''' <summary>
    ''' Returns True when any listed field differs between the two streams. Audio formats other than
    ''' production frequency, retention hours, Description, ClientPath, MetadataFormat, AutoStart
    ''' and Hardware are not compared, so changes to them alone return False. All exits pass through
    ''' ExitMethod with a message.
    ''' </summary>
    Shared Function RequiresRestart(ByRef streamNow As Stream, ByRef NewStream As Stream) As Boolean
        ___BRDebug.EnterMethod()
        ' String fields use .Equals on NewStream's value, so each of those properties on NewStream
        ' must be non-Nothing.
        With NewStream
            ' Each difference jumps to the shared label, so the "True" debug exit is written in
            ' one place.
            If Not .AudioChannels.Equals(streamNow.AudioChannels) Then GoTo RestartRequired
            ' Only the production sample rate is compared, not the whole format object.
            If Not .ProductionFormat.Frequency.Equals(streamNow.ProductionFormat.Frequency) Then GoTo RestartRequired
            If Not .CaptureMetadata.Equals(streamNow.CaptureMetadata) Then GoTo RestartRequired
            If Not .CaptureTweets.Equals(streamNow.CaptureTweets) Then GoTo RestartRequired
            If Not .CaptureTwitterAccounts.Equals(streamNow.CaptureTwitterAccounts) Then GoTo RestartRequired
            If Not .DABEnabled.Equals(streamNow.DABEnabled) Then GoTo RestartRequired
            If Not .DABPassThruAddress.Equals(streamNow.DABPassThruAddress) Then GoTo RestartRequired
            If Not .DABPassThruEnabled.Equals(streamNow.DABPassThruEnabled) Then GoTo RestartRequired
            If Not .DABPassThruPort.Equals(streamNow.DABPassThruPort) Then GoTo RestartRequired
            If Not .DABPassThruServiceName.Equals(streamNow.DABPassThruServiceName) Then GoTo RestartRequired
            If Not .DABPassThruServicePass.Equals(streamNow.DABPassThruServicePass) Then GoTo RestartRequired
            If Not .DABPort.Equals(streamNow.DABPort) Then GoTo RestartRequired
            If Not .DABServiceName.Equals(streamNow.DABServiceName) Then GoTo RestartRequired
            If Not .DABServicePass.Equals(streamNow.DABServicePass) Then GoTo RestartRequired
            If Not .DeviceIDOrURL.Equals(streamNow.DeviceIDOrURL) Then GoTo RestartRequired
            If Not .EnableSilenceDetector.Equals(streamNow.EnableSilenceDetector) Then GoTo RestartRequired
            If Not .EpgImportEnabled.Equals(streamNow.EpgImportEnabled) Then GoTo RestartRequired
            If Not .EpgPort.Equals(streamNow.EpgPort) Then GoTo RestartRequired
            If Not .EpgSendLateEmail.Equals(streamNow.EpgSendLateEmail) Then GoTo RestartRequired
            If Not .EpgLateEmailMins.Equals(streamNow.EpgLateEmailMins) Then GoTo RestartRequired
            ' A rename forces a restart; hardware connection references are derived from Name in
            ' Load.
            If Not .Name.Equals(streamNow.Name) Then GoTo RestartRequired
            If Not .OnlyLogMetadataOnChange.Equals(streamNow.OnlyLogMetadataOnChange) Then GoTo RestartRequired
            If Not .PulseDeviceId.Equals(streamNow.PulseDeviceId) Then GoTo RestartRequired
            If Not .PulseDeviceName.Equals(streamNow.PulseDeviceName) Then GoTo RestartRequired
            If Not .PulseHardwareLine.Equals(streamNow.PulseHardwareLine) Then GoTo RestartRequired
            If Not .PulseHardwareLineId.Equals(streamNow.PulseHardwareLineId) Then GoTo RestartRequired
            If Not .PulseHardwareLineName.Equals(streamNow.PulseHardwareLineName) Then GoTo RestartRequired
            If Not .PulseHardwareServerId.Equals(streamNow.PulseHardwareServerId) Then GoTo RestartRequired
            If Not .PulseHardwareServerName.Equals(streamNow.PulseHardwareServerName) Then GoTo RestartRequired
            If Not .PulseHardwareSs.Equals(streamNow.PulseHardwareSs) Then GoTo RestartRequired
            If Not .RootDirectory.Equals(streamNow.RootDirectory) Then GoTo RestartRequired
            If Not .SilenceAlarmSendEmail.Equals(streamNow.SilenceAlarmSendEmail) Then GoTo RestartRequired
            If Not .SilenceAlarmSendEmailTo.Equals(streamNow.SilenceAlarmSendEmailTo) Then GoTo RestartRequired
            If Not .SilenceDetectorChannels.Equals(streamNow.SilenceDetectorChannels) Then GoTo RestartRequired
            If Not .SilenceSendAdminEmail.Equals(streamNow.SilenceSendAdminEmail) Then GoTo RestartRequired
            If Not .SilenceStartTriggerSec.Equals(streamNow.SilenceStartTriggerSec) Then GoTo RestartRequired
            If Not .SilenceEndTriggerSec.Equals(streamNow.SilenceEndTriggerSec) Then GoTo RestartRequired
            If Not .SilenceVolumePercent.Equals(streamNow.SilenceVolumePercent) Then GoTo RestartRequired
            If Not .StreamType.Equals(streamNow.StreamType) Then GoTo RestartRequired
        End With

        ' This line is reached only when every listed field matched.
        ___BRDebug.ExitMethod("RequiresRestart: False")
        Return False

' This is the target of every GoTo above, so the method has a single logged True exit.
RestartRequired:
        ___BRDebug.ExitMethod("RequiresRestart: True")
        Return True

    End Function

    ''' <summary>
    ''' Equality covers only the fields listed below. PreviewFormat, CreatePreviews,
    ''' DeleteAfterHours, GUID, ID, AutoStart, Hardware, the Pulse IDs and names, the EPG, tweet and
    ''' now-playing settings, SilenceDetectorChannels and SilenceAlarmSendEmail do not affect the
    ''' result. Returning False early skips ExitMethod.
    ''' </summary>
    Public Shared Operator =(cls1 As Stream, cls2 As Stream) As Boolean
        ___BRDebug.EnterMethod()
        With cls1
            If Not .Name.Equals(cls2.Name) Then Return False
            If Not .Description.Equals(cls2.Description) Then Return False
            If Not .RootDirectory.Equals(cls2.RootDirectory) Then Return False
            If Not .ClientPath.Equals(cls2.ClientPath) Then Return False
            ' Format objects are compared with LoggingAudioFormat's own Equals, not field by field
            ' here.
            If Not .ProductionFormat.Equals(cls2.ProductionFormat) Then Return False
            If Not .StandardFormat.Equals(cls2.StandardFormat) Then Return False
            If Not .ArchiveFormat.Equals(cls2.ArchiveFormat) Then Return False
            If Not .StandardiseAfterHours.Equals(cls2.StandardiseAfterHours) Then Return False
            If Not .ArchiveAfterHours.Equals(cls2.ArchiveAfterHours) Then Return False
            If Not .StreamType.Equals(cls2.StreamType) Then Return False
            If Not .DeviceIDOrURL.Equals(cls2.DeviceIDOrURL) Then Return False
            If Not .AudioChannels.Equals(cls2.AudioChannels) Then Return False
            If Not .CaptureMetadata.Equals(cls2.CaptureMetadata) Then Return False
            If Not .MetadataFormat.Equals(cls2.MetadataFormat) Then Return False
            If Not .EnableSilenceDetector.Equals(cls2.EnableSilenceDetector) Then Return False
            If Not .SilenceStartTriggerSec.Equals(cls2.SilenceStartTriggerSec) Then Return False
            If Not .SilenceEndTriggerSec.Equals(cls2.SilenceEndTriggerSec) Then Return False
            If Not .SilenceVolumePercent.Equals(cls2.SilenceVolumePercent) Then Return False
            If Not .PulseHardwareLine.Equals(cls2.PulseHardwareLine) Then Return False
            If Not .PulseHardwareSs.Equals(cls2.PulseHardwareSs) Then Return False
            If Not .SilenceAlarmSendEmailTo.Equals(cls2.SilenceAlarmSendEmailTo) Then Return False
            If Not .SilenceSendAdminEmail.Equals(cls2.SilenceSendAdminEmail) Then Return False
            If Not .DABEnabled.Equals(cls2.DABEnabled) Then Return False
            If Not .DABPort.Equals(cls2.DABPort) Then Return False
            If Not .DABServiceName.Equals(cls2.DABServiceName) Then Return False
            If Not .DABServicePass.Equals(cls2.DABServicePass) Then Return False
            If Not .DABPassThruAddress.Equals(cls2.DABPassThruAddress) Then Return False
            If Not .DABPassThruPort.Equals(cls2.DABPassThruPort) Then Return False
            If Not .DABPassThruServiceName.Equals(cls2.DABPassThruServiceName) Then Return False
            If Not .DABPassThruServicePass.Equals(cls2.DABPassThruServicePass) Then Return False

        End With
        ' ExitMethod is reached only on the all-equal path.
        ___BRDebug.ExitMethod()
        Return True
    End Operator

    ''' <summary>
    ''' VB requires &lt;&gt; whenever = is overloaded; this simply negates the field comparison
    ''' above.
    ''' </summary>
    Public Shared Operator <>(cls1 As Stream, cls2 As Stream) As Boolean
        Return Not (cls1 = cls2)
    End Operator

    ''' <summary>
    ''' Gives every string a non-Nothing value, so the .Equals comparisons and Validate's EndsWith
    ''' can run on a fresh instance. The numeric defaults match Load's fallbacks.
    ''' </summary>
    Sub New()
        Me.Name = ""
        Me.Description = ""
        Me.RootDirectory = ""
        Me.ClientPath = ""
        Me.AutoStart = True

        ' ProductionFormat and ArchiveFormat use LoggingAudioFormat.Default, which is also what
        ' Load uses for missing or unsupported formats.
        Me.ProductionFormat = LoggingAudioFormat.Default()
        ' The standard copy defaults to OPUS stereo at 44100 Hz, 16-bit and 128 kbps, unlike the
        ' other formats, which use the library default.
        Me.StandardFormat = New LoggingAudioFormat(LoggingAudioFormat.FileFormat.OPUS,
                                                   LoggingAudioFormat.AudioChannels.Stereo,
                                                   LoggingAudioFormat.AudioFrequency.Hz44100,
                                                   LoggingAudioFormat.AudioBitsPerSample.br16Bit,
                                                   LoggingAudioFormat.AudioBitRate.Kbps_128)
        Me.ArchiveFormat = LoggingAudioFormat.Default()
        Me.PreviewFormat = LoggingAudioFormat.DefaultPreviewFormat()

        ' 336 hours is 14 days before standardising, and 1008 hours is 42 days before deletion; an
        ' archive age of 0 is stored as is.
        Me.StandardiseAfterHours = 336
        Me.ArchiveAfterHours = 0
        Me.DeleteAfterHours = 1008

        ' Soundcard here matches the numeric fallback of 1 that Load uses for a missing StreamType
        ' column.
        Me.StreamType = LoggingAudioFormat.StreamType.Soundcard
        Me.DeviceIDOrURL = ""
        Me.AudioChannels = LogChannels.Both
        Me.AudioFrequencyDeprecated = 44100
        Me.OnlyLogMetadataOnChange = False
        Me.CaptureMetadata = False
        Me.MetadataFormat = ""
        Me.MetadataFields = ""
        Me.EnableSilenceDetector = False
        Me.SilenceStartTriggerSec = 10
        Me.SilenceEndTriggerSec = 2
        Me.SilenceVolumePercent = 10

        Me.SilenceDetectorChannels = 3

        Me.PulseHardwareLine = False
        ' A value of -1 marks a pulse server, device or line that has not been chosen; Load uses
        ' the same fallback.
        Me.PulseHardwareServerId = -1
        Me.PulseDeviceId = -1
        Me.PulseHardwareLineId = -1
        Me.PulseHardwareServerName = "(not set)"
        Me.PulseHardwareLineName = "(not set)"
        Me.PulseDeviceName = "(not set)"
        Me.PulseHardwareSs = 10
        Me.SilenceAlarmSendEmail = False
        Me.SilenceAlarmSendEmailTo = ""
        Me.SilenceSendAdminEmail = False

        Me.DABEnabled = False
        Me.DABServiceName = ""
        Me.DABServicePass = ""
        Me.DABPort = 0 'no port
        Me.DABPassThruAddress = ""
        Me.DABPassThruPort = 0
        Me.DABPassThruServiceName = ""
        Me.DABPassThruServicePass = ""
        ' This gives the same 20 minutes as Load's fallback for Email.LateDabUpdateFrequencyMins.
        Me.DABEmailFrequency = TimeSpan.FromMinutes(20)

        Me.CaptureTweets = False
        Me.CaptureTwitterAccounts = ""

        Me.ConnectionStr = ""
        Me.LastError = ""

        ' EpgImportEnabled is not set here, so it starts as False.
        Me.EpgPort = 9051
        Me.EpgLateEmailMins = 2 * 60

    End Sub

End Class
