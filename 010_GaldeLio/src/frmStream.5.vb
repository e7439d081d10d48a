Imports GaldeLio.MLCore5

' The entries the main window and the log panels call, and, so that the project compiles, the
' members the handlers of frmStream.2-4 call. The window's layout and its handlers' work come with
' the log settings window itself; until then the members below the entries throw.
Partial Public Class frmStream
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' The log the window edits or creates.
    ''' </summary>
    Public ReadOnly Property Stream As UIStream
        Get
            Return mStream
        End Get
    End Property

    ''' <summary>
    ''' Opens the window on an existing log.
    ''' </summary>
    Public Sub LoadDetails(logId As Integer)
        mLogId = logId
        mbIsNew = False
        mStream = New UIStream
        If Not mStream.Load(My.Application.GetDatabaseConnectionString(), logId) Then
            ___BRDebug.ReportError("loading the Log " & logId, mStream.LastError, True)
        End If
    End Sub

    ''' <summary>
    ''' Opens the window on a new log of the type chosen in frmChooseLogType.
    ''' </summary>
    Public Sub NewLog(type As LoggingAudioFormat.StreamType)
        mLogId = 0
        mbIsNew = True
        mStream = New UIStream(New MLCore5.Stream With {.StreamType = type})
    End Sub

    Private Property BeenEdited As Boolean
        Get
            Return mbEdited
        End Get
        Set(value As Boolean)
            mbEdited = value
            If mbEdited Then EnableSaveButton()
        End Set
    End Property

    Private Sub ShowSizeAndTimeSummary()
        Throw New InvalidOperationException("The log settings window has no layout yet.")
    End Sub

    Private Sub EnableDabControls()
        Throw New InvalidOperationException("The log settings window has no layout yet.")
    End Sub

    Private Sub chkArchiveFormat_CheckedChanged(sender As Object, e As EventArgs)
        Throw New InvalidOperationException("The log settings window has no layout yet.")
    End Sub

    Private Function GetStreamFormat(current As LoggingAudioFormat, ByRef result As LoggingAudioFormat, title As String) As Boolean
        Throw New InvalidOperationException("The log settings window has no layout yet.")
    End Function

    Private Function CreateNetReadOnlyEveryoneShare(path As String, shareName As String, remark As String) As Integer
        Throw New InvalidOperationException("The log settings window has no layout yet.")
    End Function

    Private Function TestUrl(url As String, metadataOnly As Boolean) As Integer
        Throw New InvalidOperationException("The log settings window has no layout yet.")
    End Function

End Class
