Imports System.Runtime.Serialization

''' <summary>
''' The advanced-mode commands of one line of a VirtualNetworkDevice, and when they are allowed.
''' </summary>
<DataContract()>
Public Class VNDLineCommand

    Public Enum LineTimeEnum
        Always
        Specific
        Never
    End Enum

    <DataMember()>
    Public Property LineNumber As Integer

    <DataMember()>
    Public Property OnCommand As String = ""

    <DataMember()>
    Public Property OffCommand As String = ""

    <DataMember()>
    Public Property TimeType As LineTimeEnum = LineTimeEnum.Always

    ''' <summary>
    ''' The times the commands are allowed when TimeType is Specific.
    ''' </summary>
    <DataMember()>
    Public Property Times As New List(Of VNDLineTime)

End Class

<DataContract()>
Public Class VNDLineTime

    <DataMember()>
    Public Property DayOfWeek As Integer

    <DataMember()>
    Public Property StartTime As TimeSpan

    <DataMember()>
    Public Property EndTime As TimeSpan

End Class

''' <summary>
''' Whether received text matched a line's on or off command. A structure, so equal matches are equal values.
''' </summary>
Public Structure VNDLineMatch

    Public Sub New(lineNumber As Integer, onMatch As Boolean, offMatch As Boolean)
        Me.LineNumber = lineNumber
        Me.OnMatch = onMatch
        Me.OffMatch = offMatch
    End Sub

    Public ReadOnly Property LineNumber As Integer
    Public ReadOnly Property OnMatch As Boolean
    Public ReadOnly Property OffMatch As Boolean

End Structure
