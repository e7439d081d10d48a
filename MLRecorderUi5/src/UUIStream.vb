' Drives one recording stream's panel: source, folder, VU meters, hardware lines, metadata and
' message log, plus start, stop and settings actions sent to the service over a duplex net.tcp
' channel. SetStream must run before Load and Start, since both read the stream and SetStream
' builds the channel factory; Start then lets a timer retry ConnectToService until it succeeds.
' Service callbacks arrive on WCF threads and are marshalled to the UI thread, where
' ServiceConnectionState and SetLogState switch the panel's look. Every log line passes through
' AddMessageToCollection, whose collection feeds the tree view; VU levels arrive over UDP.
Imports System.ComponentModel
Imports System.Collections.ObjectModel
Imports System.Net
Imports System.Net.Sockets
Imports System.ServiceProcess
Imports System.ServiceModel

Imports GaldeLio.MLCore5
Imports GaldeLio.HardwareServiceCore5


''' <summary>
''' Callbacks run one at a time (ConcurrencyMode.Single). Because UseSynchronizationContext is off,
''' they run on WCF threads rather than the UI thread, so every callback below goes through
''' BeginInvoke, Invoke or mSyncContext before touching controls. Integer.MaxValue lifts the
''' object-graph limit for large callback payloads.
''' </summary>
<CallbackBehavior(AutomaticSessionShutdown:=True, ConcurrencyMode:=ConcurrencyMode.Single, UseSynchronizationContext:=False, MaxItemsInObjectGraph:=Integer.MaxValue)>
Public Class UUIStream
    Implements IUiCallbackEndpoint

#Region "Private Members"

    'Reference to the encapsulated Live stream.
    Private mStream As UIStream

    'Service Connection
    Private WithEvents mChannelFactory As DuplexChannelFactory(Of IServiceUiEndpoint)
    ''' <summary>
    ''' Built once in the constructor and reused for every channel factory, including the one
    ''' rebuilt after a factory fault.
    ''' </summary>
    Private mBinding As NetTcpBinding
    ''' <summary>
    ''' Set in SetStream from the stream ID; the faulted-factory handler reuses it to rebuild the
    ''' factory.
    ''' </summary>
    Private mServiceAddress As EndpointAddress
    ''' <summary>
    ''' The channel proxy. It is Nothing until the first ConnectToService, so calls made on it
    ''' before then throw and land in the callers' Catch blocks.
    ''' </summary>
    Private mServiceConnection As IServiceUiEndpoint
    ''' <summary>
    ''' Same object as mServiceConnection, seen as ICommunicationObject. Assigning it in
    ''' ConnectToService moves the Opened, Closed and Faulted handlers onto the current channel.
    ''' </summary>
    Private WithEvents mServiceComm As ICommunicationObject
    ''' <summary>
    ''' Stores CInt of the last connection state, so -1 means connected and 0 disconnected. The -10
    ''' start value differs from both, so the first assignment of either state counts as a change
    ''' and paints the panel. Until then the getter reports True, because -10 is not zero.
    ''' </summary>
    Private mbConnectedToService As Integer = -10 'Not Init
    ''' <summary>
    ''' A Windows Forms timer, so its ticks run on the UI thread. The state setter starts it through
    ''' BeginInvoke and GetServerMessagesAsync through mSyncContext.
    ''' </summary>
    Private WithEvents mConnectToServiceTimer As Timer

    'Container Form.
    Private mfrmMain As frmMain

    Private mbCommsInitialised As Boolean

    'Logging
    Private mState As LogState = LogState.Stopped
    ''' <summary>
    ''' State used by the header paint: StartPending and StopPending draw STARTING... or
    ''' STOPPING.... The three recording-state handlers overwrite it with the settled state, so the
    ''' next header paint draws no pending text.
    ''' </summary>
    Private mNewState As LogState
    ''' <summary>
    ''' Cap shared by mServiceMessages and the tree view; both drop their oldest entries to stay
    ''' within it.
    ''' </summary>
    Private mMaxMessages As Integer = 200

    'Output message timer
    Private mMessagesTimer As Timer

    'Fonts.
    Private mLogStateFont As Font

    'Vu Open
    Private mbVUOpen As Boolean

    'open
    Private mbActive As Boolean

    'Service connectivity
    Private mServiceController As ServiceController
    Private mServiceStatus As ServiceControllerStatus = ServiceControllerStatus.Stopped

    ''' <summary>
    ''' Message log window bound to mServiceMessages. It is kept while open, so a second
    ''' double-click restores it instead of opening another.
    ''' </summary>
    Private WithEvents mfrmMessages As Global.GaldeLio.frmErrorLog
    ''' <summary>
    ''' Extended info window. It is reset to Nothing when it closes, so cmdInfo can open a fresh
    ''' one.
    ''' </summary>
    Private WithEvents mfrmExtendedInfo As frmExtendedInfo

    ''' <summary>
    ''' The panel's log. Its CollectionChanged handler copies additions into tvwInMessages, and the
    ''' log window is given this same instance.
    ''' </summary>
    Private WithEvents mServiceMessages As ObservableCollection(Of String)

    'Sync with UI on callbacks.
    Private mSyncContext As Threading.SynchronizationContext

    ''' <summary>
    ''' Bound in Load to port 19000 plus the stream ID and read by InstanceUdpClientThread.
    ''' </summary>
    Private _InstanceUdpClient As UdpClient


#End Region

#Region "Connection to UI"

    ''' <summary>
    ''' Creates a channel from the current factory, opens it and calls the service's Connect,
    ''' returning True only if all three steps succeed. Any exception, such as one from the
    ''' five-second open timeout, is passed to the debug log and yields False. The result is written
    ''' to ServiceConnectionState, which on True stops the retry timer and loads the log state.
    ''' </summary>
    Private Function ConnectToService() As Boolean

        Call ___BRDebug.EnterMethod(DebugMode.Normal)

        Dim bRet As Boolean

        Try

            mServiceConnection = mChannelFactory.CreateChannel(mServiceAddress)
            ' Assigning here moves the WithEvents handlers onto the new channel before Open, so
            ' its Opened event already reaches mServiceComm_Opened.
            mServiceComm = mServiceConnection

            mServiceConnection.Open()
            ' Open only brings up the session; Connect is then sent as the first service call on
            ' it.
            mServiceConnection.Connect()

            bRet = True

        Catch ex As Exception

            bRet = False
            Call ___BRDebug.AppendException(___BRDebug.DebugMode, ex)

        End Try

        ' Written on both outcomes. The setter ignores an unchanged state, so a run of failed
        ' attempts repaints the panel only once.
        ServiceConnectionState = bRet

        Call ___BRDebug.ExitMethod(DebugMode.Normal)

        Return bRet

    End Function

    ''' <summary>
    ''' Marks the link down first, then closes the channel and then the factory. Each close falls
    ''' back to Abort when it throws, because a faulted WCF object cannot be closed gracefully but
    ''' can always be aborted.
    ''' </summary>
    Private Sub DisconnectFromService()

        Call ___BRDebug.EnterMethod(DebugMode.Normal)

        ' Setting False queues the disconnected look through BeginInvoke, and that look also
        ' starts the reconnect timer.
        ServiceConnectionState = False

        Try

            mServiceConnection.Disconnect()
            mServiceConnection.Close()

        Catch ex As Exception

            'Abort
            TryCast(mServiceConnection, ICommunicationObject)?.Abort()

        End Try

        Try

            ' A closed factory can create no more channels until SetStream or the fault handler
            ' builds a new one.
            mChannelFactory.Close()

        Catch ex As Exception

            mChannelFactory.Abort()

        End Try

        Call ___BRDebug.ExitMethod(DebugMode.Normal)

    End Sub

    ''' <summary>
    ''' Closed also follows an Abort, so the graceful and aborted shutdown paths both end in the
    ''' disconnected state.
    ''' </summary>
    Private Sub mServiceComm_Closed(sender As Object, e As EventArgs) Handles mServiceComm.Closed
        ServiceConnectionState = False
    End Sub

    Private Sub mServiceComm_Closing(sender As Object, e As EventArgs) Handles mServiceComm.Closing

    End Sub

    Private Sub mServiceComm_Opened(sender As Object, e As EventArgs) Handles mServiceComm.Opened
        ServiceConnectionState = True
    End Sub

    Private Sub mServiceComm_Opening(sender As Object, e As EventArgs) Handles mServiceComm.Opening
        'Nothing to do.
    End Sub

    ''' <summary>
    ''' A faulted channel cannot be reused. Aborting it releases it, and the state change restarts
    ''' the reconnect timer, which creates a new channel on a later tick. Abort errors are ignored
    ''' because the channel is dropped either way.
    ''' </summary>
    Private Sub mServiceComm_Faulted(sender As Object, e As EventArgs) Handles mServiceComm.Faulted

        Try

            mServiceComm.Abort()

        Catch ex As Exception

        End Try

        ServiceConnectionState = False

    End Sub

    Private Sub mChannelFactory_Faulted(sender As Object, e As EventArgs) Handles mChannelFactory.Faulted
        ' A faulted factory makes no more channels, so the next attempt gets a new one.
        mChannelFactory.Abort()
        ' Rebuilt with the same binding and address, and with Me again as the callback instance,
        ' so the timer's next ConnectToService uses this fresh factory.
        mChannelFactory = New DuplexChannelFactory(Of IServiceUiEndpoint)(Me, CommsManager.WithoutTransactionFlow(mBinding), mServiceAddress)
        ServiceConnectionState = False
    End Sub

    ''' <summary>
    ''' Stopping first keeps ticks from piling up while ConnectToService blocks, for up to the
    ''' five-second open timeout. The timer is restarted only on failure; on success the state
    ''' setter leaves it stopped.
    ''' </summary>
    Private Sub mConnectToServiceTimer_Tick(sender As Object, e As EventArgs) Handles mConnectToServiceTimer.Tick

        mConnectToServiceTimer.Stop()

        If Not ConnectToService() Then

            mConnectToServiceTimer.Start()

        End If

    End Sub

    ''' <summary>
    ''' Reads True whenever the stored value is non-zero. Setting a different value stores CInt of
    ''' it (-1 or 0) and queues the UI update to the UI thread with BeginInvoke. Setting the same
    ''' value again does nothing, so repeated Closed and Faulted events repaint only once.
    ''' </summary>
    Private Property ServiceConnectionState As Boolean
        Get

            Return (mbConnectedToService <> 0)

        End Get
        Set(bState As Boolean)

            'Changed?
            If CInt(bState) <> mbConnectedToService Then

                'Changed
                mbConnectedToService = CInt(bState)

                ' BeginInvoke throws when the control has no window handle or is disposed; the
                ' exception is swallowed here.
                Try

                    BeginInvoke(
                        Sub()
                            ' Re-reads the field instead of capturing bState, so every queued
                            ' update draws the latest state. For example, if True and then False
                            ' are queued, both run with 0 and show disconnected.
                            Dim bConnected As Boolean = CBool(mbConnectedToService)

                            If (bConnected) Then

                                'Stop trying to connect.
                                mConnectToServiceTimer.Stop()

                                'Ok
                                Me.pnlServiceConnection.BackColor = Color.LimeGreen

                                'Show log buttons.
                                ShowLogButtons(True)
                                ' On connection the panel asks the service for its current log
                                ' state, so the buttons and banner match a recording that was
                                ' already running when the UI connected.
                                Call SetLogState(CType(mServiceConnection.GetLogState, LogState))

                            Else

                                'Keep trying to connec to service.
                                mConnectToServiceTimer.Start()

                                'Connection lost
                                Me.pnlServiceConnection.BackColor = Color.Red

                                'Hide log buttons
                                Call ShowLogButtons(False)

                                'set undefined. ( will display a 'service not found' icon on pnlstatus)
                                SetLogState(LogState.Undefined)

                            End If

                        End Sub)

                Catch ex As Exception
                    'For now don't worry about this error

                End Try

            End If

        End Set

    End Property


#End Region

#Region "Constructor and Initialization"

    Public ReadOnly Property Stream As UIStream
        Get
            Return mStream
        End Get
    End Property

    ''' <summary>
    ''' Clearing mbActive ends the UDP loop after its next receive or error. The drive-space timer
    ''' is stopped and the service link is closed.
    ''' </summary>
    Public Sub Close()

        mbActive = False

        tmrDriveSpace.Stop()

        DisconnectFromService()

    End Sub

    ''' <summary>
    ''' Prepares everything that does not depend on a stream: the binding, the retry timer, the
    ''' message collection and the message-fetch timer. The address and channel factory wait for
    ''' SetStream, because the endpoint name carries the stream ID.
    ''' </summary>
    Public Sub New()

        '-----------------------------------------------------------------------------------------------
        ' Name:            New()
        ' Inputs:          none.
        ' Returns:         none.
        ' 
        ' Description:     Class constructor
        '-----------------------------------------------------------------------------------------------

        InitializeComponent()

        'Sync control.
        mSyncContext = Threading.SynchronizationContext.Current

        Me.lblTotalDiskSpaceUsed.Text = ""

        Me.lblSource.Text = ""
        Me.lblPath.Text = ""

        'Service connectivity settings.
        mConnectToServiceTimer = New Timer()
        ' Two seconds between attempts. When an attempt runs to the five-second open timeout, the
        ' next one starts two seconds after it ends.
        mConnectToServiceTimer.Interval = 2000

        ' net.tcp without security, as every endpoint of the service.
        mBinding = New NetTcpBinding(SecurityMode.None)

        ' Open and close give up after five seconds, so a missing service fails quickly and the
        ' retry timer takes over.
        Dim timeout As TimeSpan = TimeSpan.FromSeconds(5)

        mBinding.OpenTimeout = timeout
        mBinding.CloseTimeout = timeout
        ' The longest send and receive timeouts keep the duplex session open while no calls or
        ' callbacks pass. A finite ReceiveTimeout would drop an idle session.
        mBinding.SendTimeout = CommsManager.MaxSendTimeout
        mBinding.ReceiveTimeout = TimeSpan.MaxValue

        ' Buffered net.tcp transfer requires MaxBufferSize to equal MaxReceivedMessageSize, so
        ' both take ByteValues.Megabytes(2). CInt is needed because MaxBufferSize is an Integer
        ' while the received size is a Long.
        mBinding.MaxBufferSize = CInt(ByteValues.Megabytes(2))
        mBinding.MaxReceivedMessageSize = ByteValues.Megabytes(2)

        mServiceController = New ServiceController

        ' User painting with double buffering inside WM_PAINT reduces flicker when the panel
        ' repaints.
        Me.SetStyle(ControlStyles.AllPaintingInWmPaint Or ControlStyles.OptimizedDoubleBuffer Or ControlStyles.UserPaint, True)

        mServiceMessages = New ObservableCollection(Of String)

        'Set font for banner

        Me.pnlHeader.Font = New Font("Tahoma", 13)

        'Timer for reading 'Messages' to display in the GUI.
        mMessagesTimer = New Timer
        ' Fires 20 ms after OnRecordingStarted starts it. GetMessagesOnTimer stops it on the first
        ' tick, so each start fetches the backlog once.
        mMessagesTimer.Interval = 20
        AddHandler mMessagesTimer.Tick, AddressOf GetMessagesOnTimer


    End Sub

    ''' <summary>
    ''' Asks the service for the current metadata and hands it to DisplayMetadata, which ignores
    ''' blank text. Any failure, including a call made before a channel exists, shows the
    ''' placeholder instead.
    ''' </summary>
    Private Sub GetMetadata()
        '-----------------------------------------------------------------------------------------------
        ' Name:            GetMetadata()
        ' Inputs:          none.
        ' Returns:         none.
        ' 
        ' Description:     Retrieves current metadata for display in the UI
        '-----------------------------------------------------------------------------------------------

        Try

            'get metadata
            Dim strMetadata As String = mServiceConnection.GetMetadata
            DisplayMetadata(strMetadata)

        Catch ex As Exception

            Me.lblMetadata.Text = "(No metadata available)"

        End Try

    End Sub

    ''' <summary>
    ''' Runs after SetStream has set mStream, which the drive-space tick and the UDP port both read.
    ''' Calling the tick directly fills in the disk estimate at once, and the tick's own final Start
    ''' begins the periodic refresh.
    ''' </summary>
    Private Sub UUIStream_Load(
                               ByVal sender As Object,
                               ByVal e As System.EventArgs) _
                               Handles MyBase.Load
        '-----------------------------------------------------------------------------------------------
        ' Name:        UUIStream_Load()
        ' Inputs:      as standard
        ' Returns:     void
        '-----------------------------------------------------------------------------------------------

        tmrDriveSpace_Tick(Me, EventArgs.Empty)

        'Force update of UI
        mState = CType(-1, LogState)

        'Draw fonts.
        mLogStateFont = New Font("Tahoma", 10)

        ' Lite has no hardware list. The message tree widens into that space, and the connection
        ' indicator, its caption and the source label shift to match, keeping six pixels between
        ' them.
        If My.Application.ProductFeatures.ProductType = ProductTypeEnum.Lite Then
            Me.lvwHardware.Visible = False
            Me.tvwInMessages.Width = 757
            Me.pnlServiceConnection.Left = 755
            Me.lblServiceConnectionCap.Left = Me.pnlServiceConnection.Left - Me.lblServiceConnectionCap.Width - 6
            Me.lblSource.Width = Me.lblServiceConnectionCap.Left - lblSource.Left - 6
        End If

        'Get form.
        Me.mfrmMain = TryCast(Me.ParentForm, frmMain)

        'Listen for VU meter values.
        Try

            'From service on UDP
            Me._InstanceUdpClient = New UdpClient(19000 + mStream.BaseStream.ID)
            ' The listener bound just above uses port 19000 plus the stream ID, so stream 7
            ' listens on 19007. Receive blocks, so the loop runs on a pool thread. If binding
            ' throws, the Catch logs it and no loop starts.
            Threading.ThreadPool.QueueUserWorkItem(AddressOf InstanceUdpClientThread)

        Catch ex As Exception

            Dim strLogMessage As String = ToFixedFormat(Date.Now, DateFormatEnum.dfYYYYMMDDHHMMSS) & " Stream: Error opening UDP listener for VU meters: " & ex.Message
            AddMessageToCollection(strLogMessage)

        End Try

    End Sub

    ''' <summary>
    ''' Binds the panel to a stream and rebuilds everything derived from it: labels, meter
    ''' visibility, the matching overview tile, the hardware list for Pro, and a channel factory for
    ''' that stream's endpoint. The settings dialog calls it again, so each step replaces earlier
    ''' values instead of adding to them.
    ''' </summary>
    Public Sub SetStream(
                        ByVal objStream As Global.GaldeLio.UIStream,
                        ByRef parent As Global.GaldeLio.frmMain)
        '-----------------------------------------------------------------------------------------------
        ' Name:            SetStream()
        ' Inputs:          UIStream
        ' Returns:         none.
        ' 
        ' Description:     sets the stream on the user control and intialises display with stream 
        '                  properties.
        '------------------------------------------------------------------------------------------------

        Call ___BRDebug.EnterMethod(DebugMode.Normal)

        'Suspend layout.
        Me.SuspendLayout()

        'Get stream object
        mStream = objStream

        'ASSIGN BASESTREAM
        Dim oBaseStream As Global.GaldeLio.MLCore5.Stream
        oBaseStream = Me.mStream.BaseStream

        'Set Source.  Not applicable to Live
        If oBaseStream.StreamType = LoggingAudioFormat.StreamType.DABRadio Then

            ' For DAB, the stored device ID is looked up by GUID among the main form's devices so
            ' the label can show the device description. A blank GUID on the result selects the
            ' Unknown device text.
            Dim deviceInfo = parent.mAvailableDevices.Where(
                Function(d As Global.GaldeLio.frmMain.AudioDeviceInfo)
                    Return d.GUID = oBaseStream.DeviceIDOrURL
                End Function).FirstOrDefault()

            If String.IsNullOrWhiteSpace(deviceInfo.GUID) Then
                Me.lblSource.Text = "Unknown device: " & deviceInfo.Description
            Else
                Me.lblSource.Text = deviceInfo.Description
            End If

        Else
            ' Other stream types show the stored device ID or URL as it is.
            Me.lblSource.Text = oBaseStream.DeviceIDOrURL
        End If

        'Set path.
        Me.lblPath.Text = oBaseStream.RootDirectory

        'Peak bars.
        Dim bShowLeft As Boolean = False
        Dim bShowRight As Boolean = False
        ' The left meter shows for LeftOnly or bBoth, the right for RightOnly or bBoth. Any other
        ' channel setting hides both meters.
        bShowLeft = (oBaseStream.AudioChannels = Global.GaldeLio.MLCore5.LogChannels.LeftOnly Or oBaseStream.AudioChannels = Global.GaldeLio.MLCore5.LogChannels.bBoth)
        bShowRight = (oBaseStream.AudioChannels = Global.GaldeLio.MLCore5.LogChannels.RightOnly Or oBaseStream.AudioChannels = Global.GaldeLio.MLCore5.LogChannels.bBoth)


        Me.ctlPeakLeft.Visible = bShowLeft
        Me.ctlPeakRight.Visible = bShowRight

        'Set metadata
        Me.lblMetadata.Text = "(No metadata available)"
        Me.pnlHeader.Refresh()

        'SET UISTREAM

        'Update overview with new stream
        If parent IsNot Nothing Then
            Dim ctlOverviewItem As Global.GaldeLio.UOverviewItem
            ' The overview tile with the same stream ID gets the new UIStream, so after a settings
            ' change it points at the same object as this panel.
            ctlOverviewItem = parent.ctlOverview.Controls.OfType(Of Global.GaldeLio.UOverviewItem)().Where(Function(c As Global.GaldeLio.UOverviewItem) c.Stream.BaseStream.ID = oBaseStream.ID).FirstOrDefault()
            If ctlOverviewItem IsNot Nothing Then
                ctlOverviewItem.Stream = mStream
            End If
            ' Both meters share the first image of the main form's VU image list.
            ctlPeakLeft.VUImage = parent.imgVUMeter.Images(0)
            Me.ctlPeakRight.VUImage = ctlPeakLeft.VUImage

        End If

        'Get the hardware for the stream.
        If My.Application.ProductFeatures.ProductType = ProductTypeEnum.Pro Then
            ' Pro only: the stream's hardware is reloaded from the database and listed, replacing
            ' any earlier list.
            Dim oSQLDb As Global.GaldeLio.MLCore5.SQLDatabase
            oSQLDb = New Global.GaldeLio.MLCore5.SQLDatabase(My.Application.GetServerConnectionString())
            mStream.BaseStream.Hardware = oSQLDb.LoadHardware(My.Application.GetDatabaseConnectionString(), mStream.BaseStream.ID)
            ListHardware()
        End If

        ' The address is built from the stream ID and must match the endpoint the service
        ' exposes for that stream.
        mServiceAddress = New EndpointAddress(CommsManager.GetTcpAddress("RuntimeUI_" & mStream.BaseStream.ID))
        ' Me is the callback instance, so the service's callbacks land on this control's
        ' IUiCallbackEndpoint members. The factory is rebuilt here, so after a settings change the
        ' next connection uses the current stream ID.
        mChannelFactory = New DuplexChannelFactory(Of IServiceUiEndpoint)(Me, CommsManager.WithoutTransactionFlow(mBinding), mServiceAddress)

        'RESUME 
        Me.ResumeLayout()

        Call ___BRDebug.ExitMethod(DebugMode.Normal)


    End Sub

    ''' <summary>
    ''' Rebuilds lvwHardware from the stream's hardware connections, one item per line, with the
    ''' line's ClientLineSubscription in the item's Tag. HardwareEvents and HardwareStates find
    ''' items through that Tag. Lines are ordered within each connection by the DisplayIndex in
    ''' their own Tag, which must hold a HardwareLineUiInfo or the DirectCast throws.
    ''' </summary>
    Private Sub ListHardware()


        'This procedure updates the hardware list for the UI and references existing 
        'hardware connections for the current stream.

        'Exit if the product is Lite.
        If My.Application.ProductFeatures.ProductType = ProductTypeEnum.Lite Then Exit Sub

        'This has to be invoked.
        If Me.InvokeRequired Then
            ' Invoke runs the whole method again on the UI thread and waits for it; this call then
            ' returns.
            Me.Invoke(New MethodInvoker(AddressOf ListHardware))
            Exit Sub
        End If

        'Declare variables.
        Dim lviThis As ListViewItem

        'Disable redraw.
        Me.lvwHardware.BeginUpdate()

        'Empty the listview.
        Me.lvwHardware.Items.Clear()

        'For each hardware connection for the stream...
        For Each oHwConnection As Global.GaldeLio.HardwareServiceCore5.Connection In mStream.BaseStream.Hardware.Connections

            'Get  the line connections.
            Dim oLines As List(Of ClientLineSubscription) = oHwConnection.LineConnections.ToList()

            'Make sure the lines are in the correct order.
            oLines.Sort(Function(ByVal a As ClientLineSubscription, ByVal b As ClientLineSubscription) _
                            DirectCast(a.Tag, SQLDatabase.HardwareLineUiInfo).DisplayIndex.CompareTo(DirectCast(b.Tag, SQLDatabase.HardwareLineUiInfo).DisplayIndex))


            'For each line...
            For Each oLine As ClientLineSubscription In oLines

                'Create a new line item.
                lviThis = New ListViewItem

                'Set properties.
                With lviThis
                    .Tag = oLine
                    ' Index 0 is the off icon; HardwareEvents and HardwareStates switch it to 1
                    ' when a line is on.
                    .ImageIndex = 0

                    'Use the 'display name' if we have one.
                    If String.IsNullOrWhiteSpace(oLine.LocalName) Then

                        ' The name falls back from LocalName to RemoteName to a fixed placeholder,
                        ' so an item never shows blank text.
                        If String.IsNullOrWhiteSpace(oLine.RemoteName) Then
                            .Text = "[Unnamed Hw Line]"
                        Else
                            .Text = oLine.RemoteName
                        End If

                    Else
                        .Text = oLine.LocalName
                    End If


                End With

                'Add the item.
                Me.lvwHardware.Items.Add(lviThis)

            Next

        Next

        'Enable redraw.
        Me.lvwHardware.EndUpdate()

    End Sub

    ''' <summary>
    ''' Marks the panel active and starts the reconnect timer, whose first tick comes two seconds
    ''' later. GetMetadata here still needs an open channel and falls back to its placeholder
    ''' without one.
    ''' </summary>
    Public Sub Start()

        mbActive = True

        mConnectToServiceTimer.Start()

        GetMetadata()

        ListHardware()

        Dim str As String = ToFixedFormat(Date.Now, DateFormatEnum.dfYYYYMMDDHHMMSS) & " UI Started"
        AddMessageToCollection(str)

    End Sub

#End Region

#Region "Service Control"

    Private Sub cmdInfo_Click(sender As Object, e As EventArgs) Handles cmdInfo.Click

        ' Only one extended-info window exists at a time; a second click restores the open one
        ' instead of creating another.
        If mfrmExtendedInfo IsNot Nothing Then
            mfrmExtendedInfo.WindowState = FormWindowState.Normal
            Exit Sub
        End If

        Me.mfrmExtendedInfo = New frmExtendedInfo
        ' The window gets this control as ParentUIStream and the stream ID as LogId.
        mfrmExtendedInfo.ParentUIStream = Me

        Me.mfrmExtendedInfo.lblBannerText.Text = "Recorder Information :: " & Me.mStream.BaseStream.Name
        Me.mfrmExtendedInfo.LogId = Me.mStream.BaseStream.ID
        Me.mfrmExtendedInfo.Show(Me)

    End Sub

    ''' <summary>
    ''' Opens the stream editor on this stream's ID. On OK, the edited stream replaces the bound one
    ''' through SetStream, hardware states are requested again and the VU flag is cleared. Cancel
    ''' changes nothing.
    ''' </summary>
    Private Sub cmdSettings_Click(sender As Object, e As EventArgs) Handles cmdSettings.Click

        Me.Cursor = Cursors.WaitCursor

        Using frm As Global.GaldeLio.frmStream = New Global.GaldeLio.frmStream()

            'Load into edit mode.
            frm.LoadDetails(mStream.BaseStream.ID)

            If frm.ShowDialog(Me) = DialogResult.OK Then

                'Update the UI control to show the new details.
                SetStream(frm.Stream, CType(Me.ParentForm, frmMain))
                GetHardwareStatesAsync()
                'Make sure the VU meter is updated at next display.
                mbVUOpen = False

            End If

        End Using

        Me.Cursor = Cursors.Default

    End Sub

    ''' <summary>
    ''' Shows the pending state at once, which disables the three buttons and draws STOPPING... on
    ''' the header. It then asks the service to stop on behalf of the current Windows user. Nothing
    ''' here sets Stopped; that look is applied only when SetLogState receives Stopped, as from
    ''' LogStateChanged.
    ''' </summary>
    Friend Sub StopLog()

        Me.Cursor = Cursors.WaitCursor

        ' Loads the Windows identity so that My.User.Name below holds the logged-on account.
        My.User.InitializeWithWindowsUser()

        Try

            mNewState = LogState.StopPending
            SetLogState(LogState.StopPending)

            pnlHeader.Invalidate()

            mServiceConnection.StopLog(My.User.Name)


        Catch ex As Exception
            MsgBox(String.Format("An error occurred attempting to stop '{0}' :{1}{1}{2}", mStream.BaseStream.Name, Environment.NewLine, ex.Message), MsgBoxStyle.Exclamation, My.Application.Info.Title)
        End Try

        Me.Cursor = Cursors.Default
    End Sub

    Private Sub cmdStop_Click(sender As Object, e As EventArgs) Handles cmdStop.Click
        If MsgBox("Do you want to stop recording'" & mStream.BaseStream.Name & "' ?", MsgBoxStyle.Question Or MsgBoxStyle.YesNo, My.Application.Info.Title) = MsgBoxResult.Yes Then
            Call StopLog()
        End If
    End Sub

    ''' <summary>
    ''' Start is confirmed the same way as Stop, and the wait cursor covers the service call inside
    ''' StartLog.
    ''' </summary>
    Private Sub cmdStart_Click(sender As Object, e As EventArgs) Handles cmdStart.Click
        If MsgBox("Do you want to start recording'" & mStream.BaseStream.Name & "' ?", MsgBoxStyle.Question Or MsgBoxStyle.YesNo, My.Application.Info.Title) = MsgBoxResult.Yes Then
            Me.Cursor = Cursors.WaitCursor
            StartLog()
            Me.Cursor = Cursors.Default
        End If
    End Sub

    ''' <summary>
    ''' Same pattern as StopLog: the pending state and STARTING... come first, then the service
    ''' call. The Running look is applied only when SetLogState later receives Running.
    ''' </summary>
    Public Sub StartLog()

        Try

            mNewState = LogState.StartPending
            SetLogState(LogState.StartPending)
            pnlHeader.Invalidate()
            mServiceConnection.StartLog()


        Catch ex As Exception
            MsgBox(String.Format("An error occurred attempting to start '{0}' :{1}{1}{2}", mStream.BaseStream.Name, Environment.NewLine, ex.Message), MsgBoxStyle.Exclamation, My.Application.Info.Title)
        End Try

    End Sub

    ''' <summary>
    ''' Applies the recording look on the UI thread: green banner, white backgrounds, recording
    ''' icon, and Stop and Info enabled. It also tells the UIStream and starts the one-shot message
    ''' timer, so the service's backlog is fetched about 20 ms later. The IsDisposed check covers
    ''' work queued just before the control was disposed.
    ''' </summary>
    Private Sub OnRecordingStarted()
        '-----------------------------------------------------------------------------------------------
        ' Name:        OnRecordingStarted()
        ' Inputs:      none.
        ' Returns:     none.
        '-----------------------------------------------------------------------------------------------

        BeginInvoke(Sub()

                        'Do stuff specific to Live
                        If Not IsDisposed Then

                            Dim lineItem As ListViewItem

                            'Set colours.
                            If mfrmMain IsNot Nothing Then
                                Me.pnlHeader.BackgroundImage = mfrmMain.picBannerGreen.Image
                            Else
                                Me.pnlHeader.BackgroundImage = Nothing
                            End If

                            Me.tvwInMessages.BackColor = Color.FromKnownColor(KnownColor.Window)
                            lvwHardware.BackgroundImage = mfrmMain.imgHardwareList.Images(0)

                            For Each lineItem In Me.lvwHardware.Items
                                lineItem.BackColor = Color.White
                            Next

                            ' Status image 0 is used for recording, 1 for stopped and 2 for
                            ' unknown, matching the three state handlers.
                            Me.pnlStatus.BackgroundImage = Me.imgStatusIcons.Images(0)
                            Me.tipMain.SetToolTip(Me.pnlStatus, "Recording")
                            'Update the stream status.
                            mNewState = LogState.Running


                            mStream.OnRecordingStarted()

                            Me.cmdStart.Enabled = False
                            Me.cmdStop.Enabled = True
                            Me.cmdInfo.Enabled = True
                            mMessagesTimer.Start()

                        End If

                    End Sub)

    End Sub

    ''' <summary>
    ''' Reads VU datagrams until mbActive is cleared. The flag is only checked after Receive returns
    ''' or throws, followed by a 50 ms pause. A datagram of exactly eight bytes holds two Singles,
    ''' the left level at offset 0 and the right at offset 4; any other length is ignored.
    ''' </summary>
    Private Sub InstanceUdpClientThread()

        Dim TimeTried As DateTime = Now()
        Dim Sender As IPEndPoint = Nothing

        Do

            Try

                Dim Bytes() As Byte = _InstanceUdpClient.Receive(Sender)

                If Not Bytes Is Nothing Then
                    If Bytes.Length = 8 Then
                        Me.ctlPeakLeft.Value = BitConverter.ToSingle(Bytes, 0)
                        Me.ctlPeakRight.Value = BitConverter.ToSingle(Bytes, 4)

                    End If
                End If

            Catch ex As Exception

                ' Errors are logged at most once a minute. Within a minute of the last logged
                ' error, or of the loop start, an error is skipped, though the Finally pause still
                ' runs. For example, a fault at second 30 is silent, while one at second 70 is
                ' logged and restarts the minute.
                If Now() - TimeTried < TimeSpan.FromMinutes(1) Then
                    Continue Do
                End If

                Dim strLogMessage As String = ToFixedFormat(Date.Now, DateFormatEnum.dfYYYYMMDDHHMMSS) & " Stream: Error reading VU meter values: " & ex.Message
                AddMessageToCollection(strLogMessage)
                TimeTried = Now()

            Finally

                Threading.Thread.Sleep(50)

            End Try

        Loop While mbActive

    End Sub

    ''' <summary>
    ''' Applies the stopped look on the UI thread: red banner, silver lists, stopped icon, zeroed
    ''' meters, placeholder metadata and line icons set to off. Start becomes the only enabled
    ''' button, and any open extended-info window is closed.
    ''' </summary>
    Private Sub OnRecordingStopped()
        '-----------------------------------------------------------------------------------------------
        ' Name:        OnRecordingStopped()
        ' Inputs:      none.
        ' Returns:     none.
        '-----------------------------------------------------------------------------------------------

        BeginInvoke(Sub()

                        If Not IsDisposed Then

                            Dim lineItem As ListViewItem

                            If mfrmMain IsNot Nothing Then
                                Me.pnlHeader.BackgroundImage = mfrmMain.picBannerRed.Image
                            Else
                                Me.pnlHeader.BackgroundImage = Nothing
                            End If

                            'Set colours.
                            Me.tvwInMessages.BackColor = Color.Silver

                            lvwHardware.BackgroundImage = mfrmMain.imgHardwareList.Images(1)
                            For Each lineItem In Me.lvwHardware.Items
                                lineItem.BackColor = Color.Silver
                            Next

                            mNewState = LogState.Stopped

                            Me.pnlStatus.BackgroundImage = Me.imgStatusIcons.Images(1)
                            Me.tipMain.SetToolTip(Me.pnlStatus, "Stopped")

                            'Set state and buttons.
                            Me.lblMetadata.Text = "(No metadata available)"
                            lblMetadata.Refresh()
                            mStream.OnRecordingStopped()

                            Me.ctlPeakLeft.Value = 0
                            Me.ctlPeakRight.Value = 0

                            'Close extended info.
                            If mfrmExtendedInfo IsNot Nothing Then
                                mfrmExtendedInfo.Close()
                            End If

                            'Set hw icons to disabled.
                            For Each oItem As Object In lvwHardware.Items
                                ' Late-bound through Object; each item is a ListViewItem, so this
                                ' sets the off icon.
                                oItem.ImageIndex = 0
                            Next

                            Me.cmdInfo.Enabled = False
                            Me.cmdStart.Enabled = True
                            Me.cmdStop.Enabled = False


                        End If

                    End Sub)

    End Sub

    ''' <summary>
    ''' Applies the unknown look, as the connection-lost path does: grey banner taken from
    ''' ParentForm, unknown icon with the service-not-running tip, zeroed meters and line icons set
    ''' to off. The log buttons are hidden rather than disabled.
    ''' </summary>
    Private Sub OnRecordingUnknown()
        '-----------------------------------------------------------------------------------------------
        ' Name:        OnRecordingUnknown()
        ' Inputs:      none.
        ' Returns:     none.
        ' 
        ' Description: Disables start/logging buttons
        '-----------------------------------------------------------------------------------------------

        BeginInvoke(Sub()

                        If Not IsDisposed Then

                            'Ensure the meter readings are set to zero.
                            Me.ctlPeakLeft.Value = 0
                            Me.ctlPeakRight.Value = 0

                            Dim frm As frmMain = TryCast(Me.ParentForm, frmMain)
                            If frm IsNot Nothing Then
                                Me.pnlHeader.BackgroundImage = frm.picBannerGrey.Image
                            Else
                                Me.pnlHeader.BackgroundImage = Nothing
                            End If

                            'Update the stream status to unknown
                            mNewState = LogState.Undefined

                            Me.pnlStatus.BackgroundImage = Me.imgStatusIcons.Images(2)
                            Me.tipMain.SetToolTip(Me.pnlStatus, "Unknown (Service not running)")

                            'Set state and buttons.
                            Me.lblMetadata.Text = "(No metadata available)"
                            lblMetadata.Refresh()
                            mStream.OnRecordingUnknown()

                            'Hide status buttons
                            ShowLogButtons(False)

                            'Set hw icons to disabled.
                            For Each oItem As Object In lvwHardware.Items
                                oItem.ImageIndex = 0
                            Next

                        End If

                    End Sub)

    End Sub

    ''' <summary>
    ''' Shows or hides Info, Start and Stop together. A call from another thread is run again on the
    ''' UI thread with Invoke, which waits for it.
    ''' </summary>
    Private Sub ShowLogButtons(bShow As Boolean)

        'Make sure we execute in the UI thread.
        If Me.InvokeRequired Then
            Me.Invoke(Sub() ShowLogButtons(bShow))
            Exit Sub
        End If

        Me.cmdInfo.Visible = bShow
        Me.cmdStart.Visible = bShow
        Me.cmdStop.Visible = bShow

    End Sub

#End Region

#Region "UUIStreamControl Event Handlers"

#Region "Storage Friendly Names"

    Private Sub lblPath_MouseDown(
                                ByVal sender As Object,
                                ByVal e As System.Windows.Forms.MouseEventArgs) _
                                Handles lblPath.MouseDown
        '-----------------------------------------------------------------------------------------------
        ' Name:        lblPath_MouseDown(sender,e)
        ' Inputs:      standard.
        ' Returns:     void
        ' 
        ' Description: right click context menu
        '-----------------------------------------------------------------------------------------------

        'Intercept Left/Right mouse button clicks.
        If (e.Button = Windows.Forms.MouseButtons.Right) Then

            ' The label text is stored in the menu's Tag for the Copy and Open handlers. Open in
            ' Explorer is shown for the path and hidden by lblSource_MouseDown.
            Me.cmsMain.Tag = Me.lblPath.Text
            Me.mnuContextOpenInExplorer.Visible = True
            Me.cmsMain.Show(Me.lblPath.PointToScreen(e.Location))

        End If

    End Sub

    Private Sub lblSource_MouseDown(
                                ByVal sender As Object,
                                ByVal e As System.Windows.Forms.MouseEventArgs) _
                                Handles lblSource.MouseDown
        '-----------------------------------------------------------------------------------------------
        ' Name:        lblSource_MouseDown(sender,e)
        ' Inputs:      standard.
        ' Returns:     void
        ' 
        ' Description: right click context menu
        '-----------------------------------------------------------------------------------------------

        'Intercept Left/Right mouse button clicks.
        If (e.Button = Windows.Forms.MouseButtons.Right) Then

            Me.cmsMain.Tag = Me.lblSource.Text
            ' The source label uses the same menu with Open in Explorer hidden, so only Copy
            ' applies to it.
            Me.mnuContextOpenInExplorer.Visible = False
            Me.cmsMain.Show(Me.lblSource.PointToScreen(e.Location))

        End If

    End Sub

    Private Sub mnuContextCopy_Click(
                                     ByVal sender As Object,
                                     ByVal e As System.EventArgs) _
                                     Handles mnuContextCopy.Click
        '/---------------------------------------------------------------------------------------------
        ' Procedure   : mnuContextCopy_Click()
        ' Inputs      : standard
        '/---------------------------------------------------------------------------------------------

        'Don't do anything until the user chooses a menu option.
        If Me.cmsMain.Tag Is Nothing Then Exit Sub

        ' Copies whichever label text the last right-click stored; nothing happens before any
        ' right-click has set the Tag.
        Dim strPath As String = TryCast(Me.cmsMain.Tag, String)

        If strPath IsNot Nothing Then
            Clipboard.SetText(strPath)
        End If

    End Sub

    Private Sub mnuContextOpenInExplorer_Click(
                                               ByVal sender As System.Object,
                                               ByVal e As System.EventArgs) _
                                               Handles mnuContextOpenInExplorer.Click
        '/---------------------------------------------------------------------------------------------
        ' Procedure   : mnuContextOpenInExplorer_Click()
        ' Inputs      : standard
        '/---------------------------------------------------------------------------------------------

        'Don't do anything until the user chooses a menu option.
        If Me.cmsMain.Tag Is Nothing Then Exit Sub

        Dim strPath As String = TryCast(Me.cmsMain.Tag, String)

        If strPath IsNot Nothing Then

            Try

                'Using...
                Using proc As New Process
                    proc.StartInfo.FileName = "explorer.exe"
                    ' For a path D:\Logs the arguments become /root,"D:\Logs" /select, "D:\Logs".
                    ' UseShellExecute False starts explorer.exe directly as a program, and
                    ' failures are ignored.
                    proc.StartInfo.Arguments = " /root,""" & strPath & """ /select, """ & strPath & """"
                    proc.StartInfo.UseShellExecute = False
                    proc.Start()
                End Using

            Catch ex As Exception

            End Try

        End If

    End Sub

    ''' <summary>
    ''' Estimates the disk space each retention tier will hold and shows it on ctlDriveSpace, the
    ''' total label and a tooltip. Production is counted until standardising, or until deletion when
    ''' no standardise time is set. Standard runs from standardise to archive or delete, and archive
    ''' from archive to delete. Hours are passed multiplied by 60: with standardise 24, archive 168
    ''' and delete 720, the counts are 1440, 8640 and 33120.
    ''' </summary>
    Private Sub tmrDriveSpace_Tick(sender As Object, e As EventArgs) Handles tmrDriveSpace.Tick

        Dim myDrive As System.IO.DriveInfo

        ' A log without a folder has no drive to measure.
        If String.IsNullOrEmpty(Me.mStream.BaseStream.RootDirectory) Then Exit Sub

        ' Stopped while the estimate runs and started again at the end; that final Start is also
        ' what begins the refresh when Load calls this method directly.
        tmrDriveSpace.Stop()

        ' Get disk info
        myDrive = My.Computer.FileSystem.GetDriveInfo(New System.IO.DirectoryInfo(Me.mStream.BaseStream.RootDirectory).Root.FullName)

        Dim lngProduction As Long
        Dim lngStandard As Long
        Dim lngArchive As Long
        Dim lngPreview As Long

        If mStream.BaseStream.StandardiseAfterHours > 0 Then
            lngProduction = mStream.BaseStream.ProductionFormat.GetAudioFormatByteCount(mStream.BaseStream.StandardiseAfterHours * 60)
        ElseIf mStream.BaseStream.DeleteAfterHours > 0 Then
            lngProduction = mStream.BaseStream.ProductionFormat.GetAudioFormatByteCount(mStream.BaseStream.DeleteAfterHours * 60)
        End If

        If mStream.BaseStream.StandardiseAfterHours > 0 Then
            If mStream.BaseStream.ArchiveAfterHours > 0 Then
                lngStandard = mStream.BaseStream.StandardFormat.GetAudioFormatByteCount((mStream.BaseStream.ArchiveAfterHours - mStream.BaseStream.StandardiseAfterHours) * 60)
            ElseIf mStream.BaseStream.DeleteAfterHours > 0 Then
                lngStandard = mStream.BaseStream.StandardFormat.GetAudioFormatByteCount((mStream.BaseStream.DeleteAfterHours - mStream.BaseStream.StandardiseAfterHours) * 60)
            End If
        End If

        ' Archive is counted only when both the archive and delete times are set.
        If mStream.BaseStream.ArchiveAfterHours > 0 AndAlso mStream.BaseStream.DeleteAfterHours > 0 Then
            lngArchive = mStream.BaseStream.ArchiveFormat.GetAudioFormatByteCount((mStream.BaseStream.DeleteAfterHours - mStream.BaseStream.ArchiveAfterHours) * 60)

        End If

        ' Previews span the whole delete period. They are added to the total label but not to the
        ' bar or the tooltip.
        If mStream.BaseStream.CreatePreviews Then
            lngPreview = mStream.BaseStream.PreviewFormat.GetAudioFormatByteCount(mStream.BaseStream.DeleteAfterHours * 60)
        End If

        ' The bar gets the three tier sizes measured against the drive's total size.
        ctlDriveSpace.UpdateValues(lngProduction, lngStandard, lngArchive, myDrive.TotalSize)

        Dim strProduction As String = ByteFormatter.FormatBytes(lngProduction)
        Dim strStandard As String = ByteFormatter.FormatBytes(lngStandard)
        Dim strArchive As String = ByteFormatter.FormatBytes(lngArchive)

        Me.lblTotalDiskSpaceUsed.Text = ByteFormatter.FormatBytes(lngProduction + lngStandard + lngArchive + lngPreview)

        Dim strTip As String = String.Format("Production: {1}{0}Standard: {2}{0}Archive: {3}", Environment.NewLine, strProduction, strStandard, strArchive)
        tipMain.SetToolTip(ctlDriveSpace, strTip)

        tmrDriveSpace.Start()

    End Sub

#End Region

#End Region

#Region "UUIStream Live Properties & Methods"

    ''' <summary>
    ''' Formats raw metadata with SQLDatabase.GetFormattedMetadata for this stream's connection and
    ''' ID. The formatting runs on the UI thread through BeginInvoke, and the result is logged as a
    ''' Stream: message. Blank input returns at once and leaves the label unchanged.
    ''' </summary>
    Private Sub DisplayMetadata(strMetadata As String)

        If String.IsNullOrWhiteSpace(strMetadata) Then
            Exit Sub
        End If

        Me.BeginInvoke(Sub()
                           Dim blnFound As Boolean = False
                           Dim strDisplayText As String = ""

                           strDisplayText = Global.GaldeLio.MLCore5.SQLDatabase.GetFormattedMetadata(mStream.BaseStream.ConnectionStr, mStream.BaseStream.ID, strMetadata, blnFound)
                           If (blnFound) Then
                               Me.lblMetadata.Text = strDisplayText

                           Else
                               Me.lblMetadata.Text = "(No metadata available)"
                           End If

                           ' Because the default file flag is kept, every metadata change is also
                           ' written to the stream folder's file log.
                           Me.AddMessageToCollection(ToFixedFormat(Date.Now, DateFormatEnum.dfYYYYMMDDHHMMSS) & " Stream: """ & strDisplayText & """")

                           Me.lblMetadata.Text = "Stream: " & strDisplayText
                       End Sub)
    End Sub

    ''' <summary>
    ''' Appends one node, trims the oldest nodes down to mMaxMessages, and copies DAB, Now Playing
    ''' and Twitter lines into the metadata label. It runs through Invoke, which waits; when it is
    ''' already on the UI thread, as from the CollectionChanged handler, the delegate runs directly.
    ''' </summary>
    Private Sub AddMessageToTreeview(Text As String, ImageIndex As Integer)

        If Me.IsDisposed OrElse Me.Disposing Then
            Exit Sub
        End If

        Me.Invoke(Sub()
                      Me.tvwInMessages.BeginUpdate()

                      Dim NewNode As TreeNode = Me.tvwInMessages.Nodes.Add(Text)

                      NewNode.ImageIndex = ImageIndex

                      NewNode.SelectedImageIndex = ImageIndex

                      If Me.tvwInMessages.Focused Then
                          'Make sure the node selected is visible
                          Me.tvwInMessages.SelectedNode = NewNode
                      End If

                      ' Removes from the front, so with the cap of 200 a 201st node evicts the
                      ' first one.
                      Do While Me.tvwInMessages.Nodes.Count > mMaxMessages
                          Try
                              Me.tvwInMessages.Nodes.Remove(Me.tvwInMessages.Nodes(0))
                          Catch ex As Exception

                          End Try

                      Loop
                      'outputs on messages to metadata
                      If Text.ToUpper Like "*[0-9][0-9]:[0-9][0-9]:[0-9][0-9] DAB: *" Then
                          ' The pattern needs an hh:mm:ss time right before the tag. Matching on
                          ' upper-cased text ignores the tag's case, and the label shows the text
                          ' from the tag onward. For example, a line ending in 12:30:45 Now
                          ' Playing: Song shows Now Playing: Song.
                          lblMetadata.Text = Text.Substring(Text.IndexOf("DAB: ", StringComparison.OrdinalIgnoreCase))

                      ElseIf Text.ToUpper Like "*[0-9][0-9]:[0-9][0-9]:[0-9][0-9] NOW PLAYING: *" Then
                          lblMetadata.Text = Text.Substring(Text.IndexOf("Now Playing: ", StringComparison.OrdinalIgnoreCase))
                      ElseIf Text.ToUpper Like "*[0-9][0-9]:[0-9][0-9]:[0-9][0-9] TWITTER: *" Then
                          lblMetadata.Text = Text.Substring(Text.IndexOf("Twitter: ", StringComparison.OrdinalIgnoreCase))
                      End If


                      Me.tvwInMessages.EndUpdate()

                      ' Scrolls the new node into view even when the tree is not focused.
                      NewNode.EnsureVisible()


                  End Sub)
    End Sub


    ''' <summary>
    ''' Draws the stream name at (40,4) over the banner image. While mNewState is a pending state it
    ''' also draws STARTING... or STOPPING... at (590,8); other states draw only the name.
    ''' </summary>
    Private Sub pnlHeader_Paint(sender As Object, e As Windows.Forms.PaintEventArgs) Handles pnlHeader.Paint

        e.Graphics.MeasureString(mStream.BaseStream.Name, pnlHeader.Font)

        e.Graphics.DrawString(mStream.BaseStream.Name, pnlHeader.Font, Brushes.White, 40, 4)

        If mNewState = LogState.StartPending Then
            e.Graphics.DrawString("STARTING...", mLogStateFont, Brushes.White, 590, 8)
        ElseIf mNewState = LogState.StopPending Then
            e.Graphics.DrawString("STOPPING...", mLogStateFont, Brushes.White, 590, 8)
        End If

    End Sub

    Private Sub tvwInMessages_HandleCreated(sender As Object, e As EventArgs) Handles tvwInMessages.HandleCreated
        ' Runs on every handle creation, so a recreated handle gets double buffering again.
        EnableDoubleBuffering(tvwInMessages, True)
    End Sub

    Private Sub tvwInMessages_NodeMouseDoubleClick(sender As Object, e As TreeNodeMouseClickEventArgs) Handles tvwInMessages.NodeMouseDoubleClick

        If e.Button = Windows.Forms.MouseButtons.Left Then
            ' A left double-click opens one log window bound to mServiceMessages; if that window
            ' is already open and minimized, it is restored.
            If mfrmMessages Is Nothing Then
                mfrmMessages = New frmErrorLog
                mfrmMessages.lblBannerText.Text = "Message Log :: " & Me.mStream.BaseStream.Name
                mfrmMessages.SetMessages(Me.mServiceMessages)
                mfrmMessages.Show(Me)
            Else
                If mfrmMessages.WindowState = FormWindowState.Minimized Then
                    mfrmMessages.WindowState = FormWindowState.Normal
                End If
            End If
        End If

    End Sub

    Private Sub mfrmMessages_FormClosed(sender As Object, e As FormClosedEventArgs) Handles mfrmMessages.FormClosed
        ' Disposing the window and clearing the field lets the next double-click create a new one.
        mfrmMessages.Dispose()
        mfrmMessages = Nothing
    End Sub

    ''' <summary>
    ''' AddMessageToCollection also runs on callback and pool threads, so this event can arrive off
    ''' the UI thread. Both the clear and the additions are queued to the UI thread with
    ''' BeginInvoke. Removals from the front of the collection leave the tree view alone, since it
    ''' trims itself.
    ''' </summary>
    Private Sub mServiceMessages_CollectionChanged(sender As Object, e As System.Collections.Specialized.NotifyCollectionChangedEventArgs) Handles mServiceMessages.CollectionChanged

        Try

            ' Clear empties the tree view too. NewItems is Nothing for removals and Clear, so only
            ' additions are copied into the tree view.
            If e.Action = System.Collections.Specialized.NotifyCollectionChangedAction.Reset Then
                Me.BeginInvoke(Sub() Me.tvwInMessages.Nodes.Clear())
            End If
            If e.NewItems IsNot Nothing Then

                Me.BeginInvoke(Sub()
                                   For Each strMessage As String In e.NewItems
                                       ' Every message added this way uses image index 1.
                                       AddMessageToTreeview(strMessage, 1)
                                   Next
                               End Sub)

            End If

        Catch ex As Exception

        End Try

    End Sub

    Private Sub lvwHardware_HandleCreated(sender As Object, e As EventArgs) Handles lvwHardware.HandleCreated
        EnableDoubleBuffering(lvwHardware, True)
    End Sub

    Private Sub mfrmExtendedInfo_FormClosed(sender As Object, e As FormClosedEventArgs) Handles mfrmExtendedInfo.FormClosed
        mfrmExtendedInfo = Nothing
    End Sub

    Public Function GetExtendedInfoNames() As List(Of String)


        'Gets the extended into names for the current stream.

        'Try to get the names from the service, returning an empty list on error.

        Try
            Return mServiceConnection.GetExtendedInfoNames

        Catch ex As Exception
            Return New List(Of String)

        End Try
    End Function

    Public Function GetExtendedInfo() As List(Of Tuple(Of String, String))


        'Gets the extended info for the current stream.

        'Try to get the info from the service, returning an empty list on error.

        Try
            Return mServiceConnection.GetExtendedInfo

        Catch ex As Exception
            Return New List(Of Tuple(Of String, String))

        End Try
    End Function

#Region "IUiCallbackEndpoint"

    ''' <summary>
    ''' Receives a hardware event from the service.
    ''' </summary>
    Private Sub HardwareEvents(e As GenericEventArgs(Of System.Tuple(Of DateTime, HardwareEventArgs))) _
        Implements IUiCallbackEndpoint.HardwareEvents

        ' Only Pro shows hardware. The product check runs on the UI thread through Send, which
        ' waits, and sets bInvoke. The list update then runs under Invoke: for each item whose
        ' line belongs to the event batch's client key, any event with the same service device
        ' index and line index sets the item's text to the local name and its icon to on or off.
        Dim bInvoke As Boolean = False

        mSyncContext.Send(
            Sub()

                If My.Application.ProductFeatures.ProductType = ProductTypeEnum.Pro Then

                    'Sync with UI
                    bInvoke = True

                End If

            End Sub,
            Nothing)

        If bInvoke Then

            Call ___BRDebug.EnterMethod(DebugMode.Monitor, "Received " & e.Data.Item2.Events.Count & " events")

            Me.Invoke(
                Sub()

                    Dim strLogMessage As String

                    Call ___BRDebug.EnterMethod(DebugMode.Monitor, "Received event for " & e.Data.Item2.ClientKey)

                    For Each oItem As ListViewItem In Me.lvwHardware.Items

                        Dim oLine As ClientLineSubscription = TryCast(oItem.Tag, ClientLineSubscription)

                        ' Every list item whose connection client key matches is examined.
                        If oLine IsNot Nothing AndAlso oLine.Parent.ClientKey = e.Data.Item2.ClientKey Then

                            For Each oEvent As HardwareEvent In e.Data.Item2.Events

                                Try

                                    If oLine.ServerDeviceIndex = oEvent.ServiceDeviceIndex AndAlso oLine.DeviceLineIndex = oEvent.DeviceLineIndex Then

                                        oItem.Text = oLine.LocalName
                                        oItem.ImageIndex = CInt(IIf(oEvent.IsOn, 1, 0))

                                        ' Only a real change, where WasOn differs from IsOn, is
                                        ' logged, stamped with the event's own time from Item1.
                                        ' After the first logged change, the remaining events in
                                        ' the batch are skipped for this item.
                                        If oEvent.WasOn <> oEvent.IsOn Then

                                            strLogMessage = ToFixedFormat(e.Data.Item1, DateFormatEnum.dfYYYYMMDDHHMMSS) _
                                                  & " Hardware event: " _
                                                  & oLine.LocalName _
                                                  & " state : " _
                                                  & oEvent.NewState.ToString

                                            AddMessageToCollection(strLogMessage)

                                            'Key point - we're done.
                                            Exit For

                                        End If

                                    End If

                                Catch ex As Exception

                                    Call ___BRDebug.Append("Error: " & ex.Message, DebugMode.Normal, DebugIndent.None)

                                End Try

                            Next

                        End If

                    Next

                    Call ___BRDebug.ExitMethod(DebugMode.Monitor)

                End Sub)

            Call ___BRDebug.ExitMethod(DebugMode.Normal)

        End If

    End Sub

    ''' <summary>
    ''' Maps a log state onto the panel. Both pending states disable Start, Stop and Info while the
    ''' header draws the pending text. Running, Stopped and Undefined hand off to the three
    ''' handlers, which queue their work to the UI thread, and other values change nothing.
    ''' </summary>
    Friend Sub SetLogState(state As LogState)

        Select Case state
            Case LogState.StartPending
                cmdStart.Enabled = False
                cmdStop.Enabled = False
                cmdInfo.Enabled = False
            Case LogState.StopPending
                cmdStart.Enabled = False
                cmdStop.Enabled = False
                cmdInfo.Enabled = False
            Case LogState.Running
                Me.OnRecordingStarted()
            Case LogState.Stopped
                OnRecordingStopped()

            Case LogState.Undefined
                OnRecordingUnknown()

        End Select

    End Sub

    Private Sub MetadataChanged(strMetadata As String) Implements IUiCallbackEndpoint.MetadataChanged

        DisplayMetadata(strMetadata)

    End Sub

    Private Sub NewMessage(strMessage As String) Implements IUiCallbackEndpoint.NewMessage
        AddMessageToCollection(strMessage)
    End Sub


    ''' <summary>
    ''' Segment paths go only to the on-screen log, not to the file log.
    ''' </summary>
    Private Sub NewSegment(ByVal Path As String) Implements IUiCallbackEndpoint.NewSegment
        'Don't do with Live.  Show as error message for developers.

        AddMessageToCollection(Path, False)

    End Sub

    Private Sub ServiceStopping() Implements IUiCallbackEndpoint.ServiceStopping

        ' Only logs the notice with a local timestamp; the panel's state is not changed here.
        Dim strLogMessage As String = ToFixedFormat(Date.Now, DateFormatEnum.dfYYYYMMDDHHMMSS) & " The Recorder Service is stopping"
        AddMessageToCollection(strLogMessage)

    End Sub

    ''' <summary>
    ''' Trims the collection from the front until it holds fewer than mMaxMessages, so after the Add
    ''' it holds at most 200; at 200 entries, one is removed first. The line also goes to the stream
    ''' folder's file log unless appendToMessageLogFile is False, as for the service backlog and
    ''' segment paths. Callers include the UI, callback and pool threads.
    ''' </summary>
    Private Sub AddMessageToCollection(ByRef str As String, Optional appendToMessageLogFile As Boolean = True)

        Try
            While mServiceMessages.Count >= mMaxMessages
                mServiceMessages.RemoveAt(0)
            End While
        Catch ex As Exception

        End Try

        If appendToMessageLogFile = True Then
            AppendLogMessageToFileLog(Now, mStream.BaseStream.RootDirectory, str)
        End If

        mServiceMessages.Add(str)
    End Sub


    ''' <summary>
    ''' Sets each listed line's icon from its current state. An item is matched by its line's
    ''' Reference against LineId, stopping at the first match; lines missing from the list keep
    ''' their icons.
    ''' </summary>
    Public Sub HardwareStates(e As System.Collections.Generic.List(Of CurrentHardwareState)) Implements IUiCallbackEndpoint.HardwareStates
        BeginInvoke(
            Sub()

                For Each oEvent As CurrentHardwareState In e
                    For Each oItem As ListViewItem In lvwHardware.Items
                        Dim oLine As ClientLineSubscription = TryCast(oItem.Tag, ClientLineSubscription)
                        If oLine IsNot Nothing AndAlso oLine.Reference = oEvent.LineId Then
                            oItem.ImageIndex = CInt(IIf(oEvent.State, 1, 0))
                            Exit For
                        End If
                    Next
                Next

            End Sub)

    End Sub

    Public Sub LogStateChanged(state As LogState) Implements IUiCallbackEndpoint.LogStateChanged

        ' The callback comes on a WCF thread; the buttons are set on the UI thread.
        BeginInvoke(Sub() SetLogState(state))

    End Sub

#End Region

    ''' <summary>
    ''' Replaces the on-screen log with the service's stored messages, on a pool thread. Clearing
    ''' raises a Reset that empties the tree view, and each message is then added without writing
    ''' the file log again. With no channel the fetch is skipped; if GetMessages throws, the error
    ''' is logged and the reconnect timer restarts.
    ''' </summary>
    Private Async Function GetServerMessagesAsync() As Task

        Call ___BRDebug.EnterMethod()
        Await Task.Run(
            Sub()

                Try

                    If mServiceMessages IsNot Nothing Then

                        ' Clear raises a Reset event, which empties the tree view.
                        mServiceMessages.Clear()

                    End If

                    If mServiceConnection IsNot Nothing Then

                        Dim lstMessages As List(Of String) = mServiceConnection.GetMessages

                        ' The service's messages went to the file log when they arrived.
                        For Each str As String In lstMessages
                            AddMessageToCollection(str, False)
                        Next

                    End If

                Catch ex As Exception

                    Call ___BRDebug.AppendException(DebugMode.Normal, ex)
                    ' A failed fetch restarts the reconnect timer, on the UI thread where it ticks.
                    mSyncContext.Post(Sub(o) mConnectToServiceTimer.Start(), Nothing)

                End Try

                Call ___BRDebug.ExitMethod()

            End Sub)

    End Function

    ''' <summary>
    ''' Waits 1.5 seconds on a pool thread, then asks the service for the hardware states, ignoring
    ''' errors. As an Async Sub, its callers carry on without waiting for it.
    ''' </summary>
    Private Async Sub GetHardwareStatesAsync()

        Await Task.Run(
            Sub()

                Threading.Thread.Sleep(1500)

                Try
                    mServiceConnection.GetHardwareStates()

                Catch ex As Exception


                End Try

            End Sub)

    End Sub

    ''' <summary>
    ''' Handler of the 20 ms message timer. It stops the timer so it fires once per start, waits for
    ''' the backlog reload, then requests hardware states.
    ''' </summary>
    Private Async Sub GetMessagesOnTimer(ByVal sender As Object, ByVal e As EventArgs)

        DirectCast(sender, Windows.Forms.Timer).Stop()
        Await GetServerMessagesAsync()
        GetHardwareStatesAsync()

    End Sub

#End Region

End Class
