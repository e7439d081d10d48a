Imports System.Runtime.Serialization

''' <summary>
''' Event data of one value; it also crosses the service's endpoints.
''' </summary>
<DataContract>
Public Class GenericEventArgs(Of T)
    Inherits EventArgs

    <DataMember>
    Public Property Data As T

    Public Sub New(data As T)
        Me.Data = data
    End Sub
End Class

''' <summary>
''' Where one log lives: its database connection and its ID there.
''' </summary>
Public Class LogConnectionInfo
    Public Property SQLConnection As String = ""
    Public Property DatabaseID As Integer
    Public Property LogName As String = ""
End Class

''' <summary>
''' The log whose state a status tile shows.
''' </summary>
Public Class LogStateInfo
    Public Property Log As New LogConnectionInfo
End Class

''' <summary>
''' One recorded file, or part of one, that goes into a compilation.
''' </summary>
Public Class EngineItem
    Public Property Filename As String = ""
    Public Property PreviewFilename As String = ""
    Public Property StartTimeUTC As Date
    Public Property EndTimeUTC As Date
    ''' <summary>
    ''' Where in the file the wanted audio starts.
    ''' </summary>
    Public Property FileOffset As TimeSpan
    ''' <summary>
    ''' When IsTruncated is set, only AudioLength of the file is used.
    ''' </summary>
    Public Property IsTruncated As Boolean
    Public Property AudioLength As TimeSpan
End Class

''' <summary>
''' One requested period of a compilation; its items share this object, which the report groups by.
''' </summary>
Public Class CompilationTimeRange
    Public Property StartTimeUtc As Date
    Public Property EndTimeUtc As Date
    Public Property Source As String = ""
    Public Property PositionInFile As TimeSpan
End Class

''' <summary>
''' A log's settings, or the application's, by name.
''' </summary>
Public Class LogStreamSettings
    Inherits Dictionary(Of String, String)
End Class

''' <summary>
''' Compares the IDs that are loaded with the IDs that should be.
''' </summary>
Public Class SyncList

    Public Enum SyncFlag
        NoChange
        Added
        Removed
    End Enum

    Public Class SyncItem
        Public Property Item As Integer
        Public Property Flag As SyncFlag
    End Class

    ''' <summary>
    ''' Each live ID that is also wanted is NoChange, each live ID that is not is Removed, and each
    ''' wanted ID that is not live is Added.
    ''' </summary>
    Public Shared Function Sync(live As List(Of Integer), wanted As List(Of Integer)) As List(Of SyncItem)
        Dim result = live.Distinct.Select(Function(id) New SyncItem With {.Item = id, .Flag = If(wanted.Contains(id), SyncFlag.NoChange, SyncFlag.Removed)}).ToList
        result.AddRange(wanted.Distinct.Where(Function(id) Not live.Contains(id)).Select(Function(id) New SyncItem With {.Item = id, .Flag = SyncFlag.Added}))
        Return result
    End Function

End Class
