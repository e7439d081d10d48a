Imports System.ServiceModel
Imports GaldeLio.HardwareServiceCore5

' The endpoints between the recorder service, its recorders, the log processor and the user interface.
' CommsManager maps each endpoint name to its address.

''' <summary>
''' The service's global endpoint (RuntimeGlobal).
''' </summary>
<ServiceContract()>
Public Interface IServiceEndpoint
    <OperationContract()>
    Sub DeleteLog(logId As Integer)
    <OperationContract()>
    Sub NewLogCreated(logId As Integer)
    ''' <summary>
    ''' Returns once the log has stopped.
    ''' </summary>
    <OperationContract()>
    Sub LogSettingsChanged(logId As Integer)
    <OperationContract()>
    Function CheckLicense(logId As Integer) As LicenseFeatures
    <OperationContract()>
    Sub Ping()
End Interface

''' <summary>
''' One log's endpoint for the user interface (RuntimeUI_id); the service answers through IUiCallbackEndpoint.
''' </summary>
<ServiceContract(SessionMode:=SessionMode.Required, CallbackContract:=GetType(IUiCallbackEndpoint))>
Public Interface IServiceUiEndpoint
    ''' <summary>
    ''' Makes the caller the one that receives the log's callbacks.
    ''' </summary>
    <OperationContract()>
    Function Open() As Integer
    <OperationContract()>
    Sub Connect()
    <OperationContract()>
    Sub Disconnect()
    <OperationContract()>
    Sub Close()
    <OperationContract()>
    Function GetLogState() As Integer
    <OperationContract()>
    Function GetMetadata() As String
    <OperationContract()>
    Function GetMessages() As List(Of String)
    <OperationContract()>
    Function GetExtendedInfoNames() As List(Of String)
    <OperationContract()>
    Function GetExtendedInfo() As List(Of Tuple(Of String, String))
    <OperationContract()>
    Sub StartLog()
    <OperationContract()>
    Sub StopLog(Username As String)
    ''' <summary>
    ''' The states come back through IUiCallbackEndpoint.HardwareStates.
    ''' </summary>
    <OperationContract()>
    Sub GetHardwareStates()
    <OperationContract()>
    Sub DisableLog()
    <OperationContract()>
    Sub LogSettingsChanged()
    <OperationContract()>
    Function Ping() As Boolean
End Interface

''' <summary>
''' What the service tells the user interface of one log.
''' </summary>
Public Interface IUiCallbackEndpoint
    <OperationContract(IsOneWay:=True)>
    Sub HardwareEvents(e As GenericEventArgs(Of Tuple(Of Date, HardwareEventArgs)))
    <OperationContract(IsOneWay:=True)>
    Sub MetadataChanged(strMetadata As String)
    <OperationContract(IsOneWay:=True)>
    Sub NewMessage(strMessage As String)
    <OperationContract(IsOneWay:=True)>
    Sub NewSegment(Path As String)
    <OperationContract(IsOneWay:=True)>
    Sub ServiceStopping()
    <OperationContract(IsOneWay:=True)>
    Sub HardwareStates(e As List(Of CurrentHardwareState))
    <OperationContract(IsOneWay:=True)>
    Sub LogStateChanged(state As LogState)
End Interface

''' <summary>
''' One log's endpoint in the service for its recorder and its log processor (RuntimeRecorder_id).
''' </summary>
<ServiceContract()>
Public Interface IServiceRecorderEndpoint
    <OperationContract()>
    Sub Connect()
    <OperationContract()>
    Sub Disconnect()
    <OperationContract()>
    Sub RecorderEvent(time As Date, message As String)
    <OperationContract()>
    Sub MetadataChanged(metadata As String)
    <OperationContract()>
    Sub NewSegmentRecorded(path As String)
    <OperationContract()>
    Sub HardwareEvents(time As Date, e As HardwareEventArgs)
    <OperationContract()>
    Sub HardwareStates(states As List(Of CurrentHardwareState))
End Interface

''' <summary>
''' The recorder's endpoint for the service (Recorder_id).
''' </summary>
<ServiceContract()>
Public Interface IRecorderEndpoint
    <OperationContract()>
    Sub Shutdown()
    <OperationContract()>
    Sub Restart()
    ''' <summary>
    ''' The recorder answers through IServiceRecorderEndpoint.HardwareStates.
    ''' </summary>
    <OperationContract()>
    Sub GetHardwareStates()
End Interface
