Imports System.Data.SqlClient
Imports System.Text

''' <summary>
''' Stands in for a SQL Server query notification: runs its query (with @LogId) every 5 seconds
''' once started, and raises Changed when the rows differ from those of the run before. A failed run is
''' logged and compared again on the next.
''' </summary>
Public Class NotifiedQuery
    Implements IDisposable

    Public Event Changed(sender As Object, e As EventArgs)

    Private ReadOnly mConnStr As String
    Private ReadOnly mSql As String
    Private ReadOnly mLogId As Integer
    Private mLastRows As String
    Private mWatching As Boolean
    Private WithEvents mTimer As New Timers.Timer(5000) With {.AutoReset = False}

    Public Sub New(connStr As String, sql As String, logId As Integer)
        mConnStr = connStr
        mSql = sql
        mLogId = logId
    End Sub

    ''' <summary>
    ''' Takes the rows as they are now, then watches them.
    ''' </summary>
    Public Sub Start()
        Try
            mLastRows = ReadRows()
        Catch ex As Exception
            ___BRDebug.AppendException(DebugMode.Normal, ex)
        End Try
        mWatching = True
        mTimer.Start()
    End Sub

    Public Sub [Stop]()
        mWatching = False
        mTimer.Stop()
    End Sub

    Private Function ReadRows() As String
        Dim rows As New StringBuilder
        Using conn As New SqlConnection(mConnStr), cmd As New SqlCommand(mSql, conn)
            conn.Open()
            cmd.Parameters.AddWithValue("@LogId", mLogId)
            Using reader = cmd.ExecuteReader
                While reader.Read
                    For i = 0 To reader.FieldCount - 1
                        rows.Append(reader(i)).Append(ChrW(0))
                    Next
                    rows.AppendLine()
                End While
            End Using
        End Using
        Return rows.ToString
    End Function

    Private Sub mTimer_Elapsed(sender As Object, e As Timers.ElapsedEventArgs) Handles mTimer.Elapsed
        Try
            Dim rows = ReadRows()
            Dim changed = mLastRows IsNot Nothing AndAlso rows <> mLastRows
            mLastRows = rows
            If changed Then RaiseEvent Changed(Me, EventArgs.Empty)
        Catch ex As Exception
            ___BRDebug.AppendException(DebugMode.Normal, ex)
        End Try
        If mWatching Then mTimer.Start()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        [Stop]()
        mTimer.Dispose()
    End Sub

End Class
