Imports System.Runtime.Serialization

''' <summary>
''' A hardware server as the clients know it. The port is not stored with the server, so it starts at the default.
''' </summary>
<DataContract()>
Public Class ServerInfo

    Public Const DefaultPort As Integer = 12542

    Public Sub New()
        Me.New(0, "", "", DefaultPort)
    End Sub

    Public Sub New(reference As Integer, address As String, description As String, port As Integer)
        Me.Reference = reference
        Me.Address = address
        Me.Description = description
        Me.Port = port
    End Sub

    ''' <summary>
    ''' The server's ID in HardwareServers; 0 for a new server.
    ''' </summary>
    <DataMember()>
    Public Property Reference As Integer

    <DataMember()>
    Public Property Address As String

    <DataMember()>
    Public Property Description As String

    <DataMember()>
    Public Property Port As Integer

End Class
