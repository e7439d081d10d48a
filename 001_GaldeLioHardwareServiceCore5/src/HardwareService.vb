Imports System.ServiceModel

''' <summary>
''' The hardware service's endpoint: the address and binding that the host and its clients share.
''' </summary>
Public Class HardwareService

    Public Const ServicePath As String = "HardwareServer"

    Public Shared Function ServiceUri(address As String, port As Integer) As Uri
        Return New Uri($"net.tcp://{address}:{port}/{ServicePath}")
    End Function

    ''' <summary>
    ''' net.tcp without security. A session stays open while idle; calls give up after 10 seconds.
    ''' </summary>
    Public Shared Function CreateBinding() As NetTcpBinding
        Return New NetTcpBinding(SecurityMode.None) With {
            .OpenTimeout = TimeSpan.FromSeconds(10),
            .SendTimeout = TimeSpan.FromSeconds(10),
            .ReceiveTimeout = TimeSpan.FromDays(20)}
    End Function

End Class
