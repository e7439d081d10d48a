' Declares the controls, layout constants and per-edit state of a designer-generated Windows Forms
' settings form, as one part of a partial class. The controls are declared WithEvents, so Handles
' clauses can bind event handlers to them. The constants give fixed positions in the tab controls
' and the hardware list columns. The private fields hold the form's working state: flags, the
' stream object, four audio formats, each with a matching StorageInfo, and saved folder values.
Option Strict Off
Imports GaldeLio.Common5
Imports GaldeLio.MLCore5

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Public Class frmStream
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Container the designer uses for non-visual components owned by the form.
    ''' </summary>
    Private components As System.ComponentModel.IContainer
    Friend WithEvents txtDABLateEmailFrequency As System.Windows.Forms.TextBox
    Friend WithEvents lblDABEmailAfter As System.Windows.Forms.Label
    Friend WithEvents chkSendDABLateEmail As System.Windows.Forms.CheckBox
    Friend WithEvents tabSubMetadata As System.Windows.Forms.TabControl
    Friend WithEvents tabMetaDAB As System.Windows.Forms.TabPage
    Friend WithEvents fraProOnly As System.Windows.Forms.GroupBox
    Friend WithEvents lblProOnly As System.Windows.Forms.Label
    Friend WithEvents tabMetaTwitter As System.Windows.Forms.TabPage
    Friend WithEvents tabMetaNowPlaying As System.Windows.Forms.TabPage
    Friend WithEvents fraNowPlaying As System.Windows.Forms.GroupBox
    Friend WithEvents lblNowPlayingPort As System.Windows.Forms.Label
    Friend WithEvents txtNowPlayingPort As System.Windows.Forms.TextBox
    Friend WithEvents chkListenNowPlaying As System.Windows.Forms.CheckBox
    Friend WithEvents tabMetaEPG As System.Windows.Forms.TabPage
    Friend WithEvents lblVolumeAbove As System.Windows.Forms.Label
    Friend WithEvents txtSilenceEndTrigger As USelectTextBox
    Friend WithEvents lblTriggerStart As System.Windows.Forms.Label
    Friend WithEvents lblSilenceThreshold As System.Windows.Forms.Label
    Friend WithEvents lblTriggerEnd As System.Windows.Forms.Label
    Friend WithEvents lblLateEPGMins As System.Windows.Forms.Label
    Friend WithEvents lblLateEPGAfter As System.Windows.Forms.Label
    Friend WithEvents chkLateEPGEmail As System.Windows.Forms.CheckBox
    Friend WithEvents txtEPGPort As USelectTextBox
    Friend WithEvents lblEPGPort As System.Windows.Forms.Label
    Friend WithEvents txtLateEPGEmailMins As USelectTextBox
    Friend WithEvents fraCreatePreviews As System.Windows.Forms.GroupBox
    Friend WithEvents chkCreatePreviews As System.Windows.Forms.CheckBox
    Friend WithEvents lblPreviewFormat As System.Windows.Forms.Label
    Friend WithEvents cmdEditPreviewFormat As System.Windows.Forms.Button
    Friend WithEvents cmdHwLineMoveDown As System.Windows.Forms.Button
    Friend WithEvents cmdHwLineMoveUp As System.Windows.Forms.Button
    Friend WithEvents colCapture As System.Windows.Forms.ColumnHeader
    Friend WithEvents colDisplay As System.Windows.Forms.ColumnHeader
    Friend WithEvents pnlPreviewFormatColour As System.Windows.Forms.Panel

    ''' <summary>
    ''' Zero-based positions of the main tab pages. They must follow the order of the pages in the
    ''' TabPages collection, so reordering pages means renumbering these constants.
    ''' </summary>
    Private Const TabGeneral As Integer = 0
    Private Const TabStorageAndFormats As Integer = 1
    Private Const TabAudioSource As Integer = 2
    Private Const TabHardware As Integer = 3
    Private Const TabSilenceDetector As Integer = 4
    Private Const TabMetadata As Integer = 5

    ''' <summary>
    ''' Zero-based positions within tabSubMetadata. Now Playing is at 0 even though tabMetaDAB is
    ''' declared first, because the collection order counts, not the order of field declarations.
    ''' </summary>
    Private Const SubTabNowPlaying As Integer = 0
    Private Const SubTabDab As Integer = 1
    Private Const SubTabTwitter As Integer = 2
    Private Const SubTabEpg As Integer = 3

    ''' <summary>
    ''' Column indices start at 1, so column 0 has no constant here. For example,
    ''' HardwareColumnStatus = 7 is the eighth column.
    ''' </summary>
    Private Const HardwareColumnDeviceName As Integer = 1
    Private Const HardwareColumnLineIndex As Integer = 2
    Private Const HardwareColumnRemoteLineName As Integer = 3
    Private Const HardwareColumnLocalLineName As Integer = 4
    Private Const HardwareColumnCaptureEnabled As Integer = 5
    Private Const HardwareColumnDisplayEnabled As Integer = 6
    Private Const HardwareColumnStatus As Integer = 7

    Private mbIsNew As Boolean
    Private mbEdited As Boolean

    Private mStream As UIStream

    Private mLogId As Integer

    Private mbLoading As Boolean

    Private mclsMFRecorder As ClientRecorder

    ''' <summary>
    ''' Four audio formats, each paired by role with the StorageInfo field of the same prefix
    ''' declared below.
    ''' </summary>
    Private mProductionFormat As LoggingAudioFormat
    Private mStandardFormat As LoggingAudioFormat
    Private mArchiveFormat As LoggingAudioFormat
    Private mPreviewFormat As LoggingAudioFormat

    ''' <summary>
    ''' Storage details that match the formats above one for one: production, standard, archive and
    ''' preview.
    ''' </summary>
    Private mProductionInfo As StorageInfo
    Private mStandardInfo As StorageInfo
    Private mArchiveInfo As StorageInfo
    Private mPreviewInfo As StorageInfo

    Private mLastFailedHardwareServerAddress As String

    'Used to determine whether to execute content of txtFolder_validating 
    'Since this could be running any folder manipluation when the system is not 
    'ready to do that, we only want to execute this once the user has 
    'manually browsed to the folder 
    '(i.e. following the postback from the browse_Click event)
    Private mbDirectoryBrowsed As Boolean

    Private mLargestDrive As String

    Private mOriginalDirectory As String
    Private mOriginalShareName As String
End Class
