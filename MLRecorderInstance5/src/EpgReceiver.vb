Imports System.Data.SqlClient
Imports System.Net
Imports System.Net.Sockets

''' <summary>
''' Takes in a log's programme guide over TCP on its port: each connection sends one XML document,
''' &lt;EPG&gt;&lt;Programme Start="..." End="..." Title="..." Description="..."/&gt;...&lt;/EPG&gt; with UTC times,
''' whose entries become [EPG] rows. When no entries arrive within UpdateTimeout (when set), the late EPG e-mail is sent.
''' </summary>
Public Class EpgReceiver
    Implements IDisposable

    Public Event Started(sender As Object, e As EventArgs)
    Public Event Stopped(sender As Object, e As EventArgs)

    Public Property Port As UShort
    Public Property ConnectionStr As String = ""
    Public Property LogId As Integer
    Public Property LogName As String = ""
    Public Property UpdateTimeout As TimeSpan

    ''' <summary>
    ''' Each Start replaces this listener, and Stop sets it to Nothing.
    ''' </summary>
    Private mListener As TcpListener
    Private WithEvents mLateTimer As New Timers.Timer With {.AutoReset = False}

    ''' <summary>
    ''' Any error from the listener start is not caught here and goes to the caller.
    ''' </summary>
    Public Sub Start()
        mListener = New TcpListener(IPAddress.Any, Port)
        mListener.Start()
        ' The accept thread is handed its own listener, so a later Start does not change the
        ' listener that thread waits on.
        Dim listener = mListener
        Call New Threading.Thread(Sub() AcceptSenders(listener)) With {.IsBackground = True}.Start()
        RestartLateTimer()
        RaiseEvent Started(Me, EventArgs.Empty)
    End Sub

    Public Sub [Stop]()
        ' A Stop before Start, or a second Stop, does nothing.
        If mListener Is Nothing Then Exit Sub
        mLateTimer.Stop()
        mListener.Stop()
        mListener = Nothing
        RaiseEvent Stopped(Me, EventArgs.Empty)
    End Sub

    Private Sub AcceptSenders(listener As TcpListener)
        Try
            Do
                ' Connections are served one at a time on this thread, so the next sender waits
                ' until the current document is stored.
                Using client = listener.AcceptTcpClient
                    Try
                        StoreProgrammes(XDocument.Load(client.GetStream))
                    Catch ex As Exception
                        ' A malformed document or a database failure is logged, and the loop goes
                        ' on to the next connection.
                        ___BRDebug.AppendException(DebugMode.Normal, ex)
                    End Try
                End Using
            Loop
        Catch ex As SocketException
            ' The listener was stopped.
        End Try
    End Sub

    Private Sub StoreProgrammes(feed As XDocument)
        Using conn As New SqlConnection(ConnectionStr)
            conn.Open()
            ' The descendant axis matches Programme elements at any depth. A document with none
            ' inserts no rows but still restarts the late timer.
            For Each programme In feed...<Programme>
                Using cmd As New SqlCommand("USE MyriadLogging;INSERT INTO [EPG] ([LogId], [StartTime], [EndTime], [Title], [Description]) VALUES (@LogId, @StartTime, @EndTime, @Title, @Description)", conn)
                    cmd.Parameters.AddWithValue("@LogId", LogId)
                    ' A missing Start or End attribute makes Date.Parse throw. A time with an
                    ' offset is converted, so "10:00+01:00" is stored as 09:00; a time without one
                    ' is kept as it is.
                    cmd.Parameters.AddWithValue("@StartTime", Date.Parse(programme.@Start, Nothing, Globalization.DateTimeStyles.AdjustToUniversal))
                    cmd.Parameters.AddWithValue("@EndTime", Date.Parse(programme.@End, Nothing, Globalization.DateTimeStyles.AdjustToUniversal))
                    ' A missing Title or Description is stored as an empty string.
                    cmd.Parameters.AddWithValue("@Title", If(programme.@Title, ""))
                    cmd.Parameters.AddWithValue("@Description", If(programme.@Description, ""))
                    cmd.ExecuteNonQuery()
                End Using
            Next
        End Using
        RestartLateTimer()
    End Sub

    Private Sub RestartLateTimer()
        If UpdateTimeout <= TimeSpan.Zero Then Exit Sub
        mLateTimer.Stop()
        mLateTimer.Interval = UpdateTimeout.TotalMilliseconds
        mLateTimer.Start()
    End Sub

    Private Sub mLateTimer_Elapsed(sender As Object, e As Timers.ElapsedEventArgs) Handles mLateTimer.Elapsed
        Dim email As New MLCore5.Email(ConnectionStr) With {
            .Subject = $"Late EPG Update ({LogName})",
            .EmailBody = $"No programme guide data since {Now - UpdateTimeout}.",
            .EmailType = MLCore5.Email.EmailTypeEnum.LateEpgUpdate, .LogId = LogId, .LogName = LogName}
        email.SendEmail()
        ' Restarting here makes the e-mail repeat once per timeout until a document is stored.
        RestartLateTimer()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        [Stop]()
        mLateTimer.Dispose()
    End Sub

End Class
