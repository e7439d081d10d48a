Imports GaldeLio.MLCore5

Partial Friend Module ModMain
    ''' <summary>
    ''' 100 * 1024 * 1024 = 104,857,600 bytes, or 100 MiB.
    ''' </summary>
    Public Const RecorderMaxRamUse As Long = 100 * 1024 * 1024
    Public AppMetrics As New Common5.Metrics(True)
    Private Const RESTART_MINS As Integer = 2
    Private Const TwitterConsumerKey As String = "YOUR_TWITTER_CONSUMER_KEY"
    Private Const TwitterConsumerKeySecret As String = "YOUR_TWITTER_CONSUMER_SECRET"

    ''' <summary>
    ''' Assigning a new object to a WithEvents field moves its Handles bindings to that object, and
    ''' setting it to Nothing detaches them.
    ''' </summary>
    Private WithEvents mRecorder As ClientRecorder
    Private mfPeakLeft As Single, mfPeakRight As Single
    ''' <summary>
    ''' A System.Timers.Timer starts disabled and raises Elapsed on thread-pool threads, so these
    ''' handlers can run at the same time as each other and as the main thread.
    ''' </summary>
    Private WithEvents mRecorderTimer As New Timers.Timer(1000)
    Private mRecorderStartAttempts As Integer
    Private mStreamMetadataEvent As [Event]
    Private mEvents As New List(Of [Event])
    Private mDABEvent As [Event]
    Private WithEvents mEPGServer As EpgReceiver
    Private WithEvents mDABServer As DabServer
    Private WithEvents mLogSettingsNotify As NotifiedQuery
    Private WithEvents mLogOtherSettingsNotify As NotifiedQuery
    Private WithEvents mHardwareNotify As NotifiedQuery
    Private WithEvents mclsComms As MLCore5.CommsManager
    Private mFeatures As LicenseFeatures
    ''' <summary>
    ''' Starts unsignalled. Once Set, it stays signalled and releases every waiter until Reset.
    ''' </summary>
    Private mExitEvent As New Threading.ManualResetEvent(False)
    Private mLogReference As Integer
    Private mstrConn As String
    Private mStream As Stream
    Private mSilenceDetector As SilenceDetector
    Private mRuntime As IServiceRecorderEndpoint
    Private mStartupState As StartupState
    Private mConverterPath As String
    Private mLastSegmentTime As Date
    Private mStartingRecorder As Boolean, mMetadataEventTimes As New Dictionary(Of String, Nullable(Of Date))

    Private WithEvents mNowPlayingServer As NowPlayingServer
    Private mRecordCacheSizeMs As Integer
    Private WithEvents mVUTimer As New Timers.Timer(333) '1/3 second
    ''' <summary>
    ''' Not created here, so its Elapsed handler stays unbound until an instance is assigned.
    ''' </summary>
    Private WithEvents mHardwareServerTimer As Timers.Timer

    Private WithEvents mCheckStatusesTimer As New Timers.Timer(10000)
    ''' <summary>
    ''' 120,000 ms is two minutes.
    ''' </summary>
    Private WithEvents mTwitterTimer As New Timers.Timer(120000)
    Private WithEvents mRecorderMessageTimer As New Timers.Timer(5000)
    Private WithEvents mLogProcessorTimer As New Timers.Timer(60 * 1000) '1 minute

    Private mSegmentsRecorded As Long
    Private mMetricSendTime As Date
    Private mLastMetricSent As Date
    Private mMetricSentThisHour As Boolean
    Private mStatusListener As StatusListener
    Private WithEvents mRecorderMappedFile As RecorderMappedFileInterface

    Private _maxProcessors As Integer = 2
    Private _logProcessorPriority As Threading.ThreadPriority = Threading.ThreadPriority.Normal
    Private _shutdownReason As String = ""

    'get windows to give us the exit signal
    Private mHandlerRoutine As ModCommon.PHANDLER_ROUTINE

End Module
