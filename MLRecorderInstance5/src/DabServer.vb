Imports System.IO
Imports System.Net
Imports System.Net.Sockets

''' <summary>
''' Takes in the DAB text (the label a station's playout sends for one DAB service) over TCP on its port. A
''' sender sends lines: "LOGIN &lt;service name&gt; &lt;password&gt;", answered "OK" or "ERR", then "TEXT &lt;label&gt;",
''' each of which raises TextUpdated. With pass-through on, each label also goes on to a second DAB server
''' in the same lines. When no label arrives within UpdateTimeout (when set), the late DAB e-mail is sent.
''' </summary>
Public Class DabServer
    Implements IDisposable

    ''' <summary>
    ''' Every event carries its details in Text: Started gets the service name, NetworkError gets
    ''' the exception message, and TextUpdated gets the label.
    ''' </summary>
    Public Class DabTextEventArgs
        Inherits EventArgs
        Public Property Text As String
    End Class

    Public Event NetworkError(sender As Object, e As DabTextEventArgs)
    Public Event Started(sender As Object, e As DabTextEventArgs)
    Public Event TextUpdated(sender As Object, e As DabTextEventArgs)

    Public Property LogId As Integer
    Public Property LogName As String = ""
    Public Property ConnectionStr As String = ""
    ''' <summary>
    ''' Zero or a negative value turns the late check off, because RestartLateTimer then returns
    ''' without starting the timer.
    ''' </summary>
    Public Property UpdateTimeout As TimeSpan
    Public Property PassThroughEnabled As Boolean
    Public Property PassThroughIP As String = ""
    Public Property PassThroughPort As Integer
    Public Property PassThroughServiceName As String = ""
    Public Property PassThroughServicePassword As String = ""
    Public Property LastError As String = ""
    ''' <summary>
    ''' StartServer sets this to True once the listener is up, and StopServer sets it to False. The
    ''' accept loop runs while it is True and uses it to tell a deliberate stop from a real network
    ''' error.
    ''' </summary>
    Public ReadOnly Property Connected As Boolean

    Private ReadOnly mListener As TcpListener
    Private ReadOnly mServiceName As String
    Private ReadOnly mPassword As String
    ''' <summary>
    ''' With AutoReset off the timer fires once per start. The Elapsed handler starts it again, so
    ''' the e-mail repeats every UpdateTimeout until a label arrives.
    ''' </summary>
    Private WithEvents mLateTimer As New Timers.Timer With {.AutoReset = False}

    Public Sub New(address As IPAddress, port As Integer, serviceName As String, servicePassword As String)
        mListener = New TcpListener(address, port)
        mServiceName = If(serviceName, "")
        mPassword = If(servicePassword, "")
    End Sub

    ''' <summary>
    ''' If the listener cannot start, this returns False with LastError set, and no thread or timer
    ''' is started. The late timer starts here, so the e-mail can fire even if no sender ever
    ''' connects.
    ''' </summary>
    Public Function StartServer() As Boolean
        LastError = ""
        Try
            mListener.Start()
        Catch ex As Exception
            LastError = ex.Message
            Return False
        End Try
        _Connected = True
        ' Background threads do not keep the process alive on exit.
        Call New Threading.Thread(AddressOf AcceptSenders) With {.IsBackground = True}.Start()
        RestartLateTimer()
        RaiseEvent Started(Me, New DabTextEventArgs With {.Text = mServiceName})
        Return True
    End Function

    Public Sub StopServer()
        ' Connected is cleared before the listener stops. The accept thread's failed
        ' AcceptTcpClient is then swallowed instead of being raised as NetworkError.
        _Connected = False
        mLateTimer.Stop()
        mListener.Stop()
    End Sub

    Private Sub AcceptSenders()
        Try
            While Connected
                Dim client = mListener.AcceptTcpClient
                Call New Threading.Thread(Sub() ServeSender(client)) With {.IsBackground = True}.Start()
            End While
        Catch ex As Exception
            If Connected Then RaiseEvent NetworkError(Me, New DabTextEventArgs With {.Text = ex.Message})
        End Try
    End Sub

    Private Sub ServeSender(client As TcpClient)
        ' The login state belongs to this connection only. A later wrong LOGIN sets it back to
        ' False, so TEXT lines are ignored again until a correct login.
        Dim loggedIn = False
        Try
            Using reader As New StreamReader(client.GetStream), writer As New StreamWriter(client.GetStream) With {.AutoFlush = True}
                Do
                    Dim line = reader.ReadLine
                    If line Is Nothing Then Exit Do
                    If line.StartsWith("LOGIN ") Then
                        ' The whole line must match exactly. With service "Mix" and password "p1"
                        ' only "LOGIN Mix p1" passes; an extra space fails.
                        loggedIn = line = $"LOGIN {mServiceName} {mPassword}"
                        writer.WriteLine(If(loggedIn, "OK", "ERR"))
                    ElseIf line.StartsWith("TEXT ") AndAlso loggedIn Then
                        ' Labels from every sender restart the same timer, so the countdown runs
                        ' from the newest label on any connection.
                        RestartLateTimer()
                        ' Substring(5) drops the "TEXT " prefix, so "TEXT Now playing" gives "Now
                        ' playing". The event is raised on this sender's thread.
                        RaiseEvent TextUpdated(Me, New DabTextEventArgs With {.Text = line.Substring(5)})
                        ' The forward runs on this thread, so the next line from this sender is
                        ' read only after it finishes or fails.
                        If PassThroughEnabled Then PassOn(line.Substring(5))
                    End If
                Loop
            End Using
        Catch ex As Exception
            RaiseEvent NetworkError(Me, New DabTextEventArgs With {.Text = ex.Message})
        Finally
            client.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Each label opens its own connection, logs in, sends one TEXT line, then closes.
    ''' </summary>
    Private Sub PassOn(text As String)
        ' A pass-through server that cannot be reached or refuses the login is reported; the sender stays on.
        Try
            Using client As New TcpClient(PassThroughIP, PassThroughPort), reader As New StreamReader(client.GetStream), writer As New StreamWriter(client.GetStream) With {.AutoFlush = True}
                writer.WriteLine($"LOGIN {PassThroughServiceName} {PassThroughServicePassword}")
                ' A closed stream gives Nothing from ReadLine, which is also not "OK" and is
                ' reported the same way.
                If reader.ReadLine <> "OK" Then Throw New IOException($"The pass-through server refused service {PassThroughServiceName}")
                writer.WriteLine("TEXT " & text)
            End Using
        Catch ex As Exception
            RaiseEvent NetworkError(Me, New DabTextEventArgs With {.Text = ex.Message})
        End Try
    End Sub

    Private Sub RestartLateTimer()
        If UpdateTimeout <= TimeSpan.Zero Then Exit Sub
        mLateTimer.Stop()
        ' Interval is in milliseconds, so 5 minutes gives 300000.
        mLateTimer.Interval = UpdateTimeout.TotalMilliseconds
        mLateTimer.Start()
    End Sub

    Private Sub mLateTimer_Elapsed(sender As Object, e As Timers.ElapsedEventArgs) Handles mLateTimer.Elapsed
        Dim email As New MLCore5.Email(ConnectionStr) With {
            .Subject = $"Late DAB Update ({LogName})",
            .EmailBody = $"No DAB text for service {mServiceName} since {Now - UpdateTimeout}.",
            .EmailType = MLCore5.Email.EmailTypeEnum.LateDABUpdate, .LogId = LogId, .LogName = LogName}
        email.SendEmail()
        ' Restarting here makes the e-mail repeat once per timeout while the feed stays silent.
        RestartLateTimer()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        StopServer()
        mLateTimer.Dispose()
    End Sub

End Class
