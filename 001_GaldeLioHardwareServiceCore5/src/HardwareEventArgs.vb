Imports System.Runtime.Serialization

''' <summary>
''' The line changes that a hardware server sent to one client; it also travels on from the recorder
''' to the service and the user interface.
''' </summary>
<DataContract()>
Public Class HardwareEventArgs
    Inherits EventArgs

    ''' <summary>
    ''' The client connection the events arrived on.
    ''' </summary>
    <DataMember()>
    Public Property ClientKey As String = ""

    <DataMember()>
    Public Property Events As New List(Of HardwareEvent)

End Class
