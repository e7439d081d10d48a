''' <summary>
''' The hardware service's engine, one per process. The drivers write their server log through it.
''' </summary>
Public Class HardwareServer

    Private ReadOnly mLogEntries As List(Of HardwareServerLogEntry)

    Private Sub New()
        mLogEntries = New List(Of HardwareServerLogEntry)
    End Sub

    Public Shared ReadOnly Property Instance As New HardwareServer

    ''' <summary>
    ''' The server log, oldest entry first.
    ''' </summary>
    Public ReadOnly Property LogEntries As List(Of HardwareServerLogEntry)
        Get
            SyncLock mLogEntries
                Return mLogEntries.ToList
            End SyncLock
        End Get
    End Property

    ''' <summary>
    ''' Adds an entry to the server log and writes it to the debug log.
    ''' </summary>
    Public Sub AddServerLogEntry(client As Object, text As String, status As HardwareServerLogEntry.StatusEnum)
        Dim entry As New HardwareServerLogEntry(client, text, status)
        SyncLock mLogEntries
            mLogEntries.Add(entry)
        End SyncLock
        ___BRDebug.Append(entry.ToString, DebugMode.Normal, DebugIndent.None)
    End Sub

End Class

Public Class HardwareServerLogEntry

    Public Enum StatusEnum
        OK
        [Error]
    End Enum

    Public Sub New(client As Object, text As String, status As StatusEnum)
        Timestamp = Date.Now
        Me.Client = client
        Me.Text = text
        Me.Status = status
    End Sub

    Public Property Timestamp As Date
    Public Property Client As Object
    Public Property Text As String
    Public Property Status As StatusEnum

    Public Overrides Function ToString() As String
        Return $"{Timestamp:yyyy-MM-dd HH:mm:ss} {Status}{If(Client Is Nothing, "", " " & Client.ToString)}: {Text}"
    End Function

End Class
