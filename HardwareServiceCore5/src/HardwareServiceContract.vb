Imports System.Runtime.Serialization
Imports System.ServiceModel

''' <summary>
''' The hardware service as its clients call it: WCF duplex over net.tcp (SecurityMode None) at
''' net.tcp://address:port/HardwareServer. A client connects with its key, subscribes the lines it wants and then
''' gets their events through its callback.
''' </summary>
<ServiceContract(SessionMode:=SessionMode.Required, CallbackContract:=GetType(IHardwareServiceCallback))>
Public Interface IHardwareService

    <OperationContract()>
    Function Connect(clientKey As String, connectionReference As String) As HardwareReturnCodeEnum

    ''' <summary>
    ''' Sends the client the events of that line of that device, each with LineData set to updateSourceId.
    ''' </summary>
    <OperationContract()>
    Function SubscribeLine(updateSourceId As Integer, deviceIndex As Integer, lineIndex As Integer) As HardwareReturnCodeEnum

    <OperationContract()>
    Function Ping() As Boolean

    <OperationContract()>
    Function Disconnect() As HardwareReturnCodeEnum

End Interface

''' <summary>
''' What the hardware service sends its clients.
''' </summary>
Public Interface IHardwareServiceCallback

    <OperationContract(IsOneWay:=True)>
    Sub HardwareEvents(e As HardwareEventArgs)

    <OperationContract(IsOneWay:=True)>
    Sub ServiceTerminating()

End Interface

''' <summary>
''' The results of the hardware service's calls. The callers name success OK, OperationSuccessful, e_Ok or 100.
''' </summary>
Public Enum HardwareReturnCodeEnum
    OK = 100
    OperationSuccessful = OK
    e_Ok = OK
    DeviceUnavailable = 101
    LineUnavailable = 102
    CommunicationError = 108
End Enum

Public Enum HardwareCommunicationState
    Disconnected
    Connecting
    Connected
    Faulted
End Enum

''' <summary>
''' The outcome of a test connection to a hardware server.
''' </summary>
Public Enum HardwareLineTestEnum
    Ok
    Timeout
    ConnectionError
    Unavailable
End Enum

''' <summary>
''' The line events of one poll pass, as the server sends them to one client.
''' </summary>
<DataContract()>
Public Class HardwareEventArgs

    <DataMember()>
    Public Property Events As List(Of HardwareEvent)

    <DataMember()>
    Public Property ClientKey As String

End Class

Public Class HardwareServerEventArgs
    Inherits EventArgs

    Public Sub New(server As ServerInfo)
        Me.Server = server
    End Sub

    Public ReadOnly Property Server As ServerInfo

End Class

Public Class HardwareConfigEventArgs
    Inherits EventArgs
End Class
