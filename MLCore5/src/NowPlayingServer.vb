' Listens on a TCP port for "now playing" notices and raises DataReceived with the description,
' title, artist, UTC times and sender address of each one. Start creates the listener and a
' background thread that accepts clients one at a time. Each client is read once and parsed either
' as a nowPlaying XML element or as text ending in an empty line. Stop closes the listener and
' waits on a ManualResetEvent, which the thread sets when its loop ends. The mbActive flag, read
' by both threads, ends that loop and turns a repeated Start or Stop into a no-op.
#Region "Namespaces"
Imports System
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading
Imports System.Text
Imports System.IO
Imports System.Xml

#End Region


Public Class NowPlayingServer
    Implements IDisposable

#Region "Events"
    
    ''' <summary>
    ''' Raised when the server has received some data 
    ''' </summary>
    Public Event DataReceived(ByVal sender As Object, ByVal e As DataReceivedEventArgs)
    ''' <summary>
    ''' Raised when an error occurs
    ''' </summary>
    Public Event OnError(ByVal sender As Object, ByVal e As ErrorEventArgs)
    ''' <summary>
    ''' Raised when the server starts 
    ''' </summary>
    Public Event Started(ByVal sender As Object, ByVal e As EventArgs)
    ''' <summary>
    ''' Raised when the server stops 
    ''' </summary>
    Public Event Stopped(ByVal sender As Object, ByVal e As EventArgs)
#End Region

    ''' <summary>
    ''' Xml marks notices parsed from the nowPlaying element and Text marks the blank-line form;
    ''' None is not assigned anywhere in this class.
    ''' </summary>
    Public Enum DataFormatEnum
        None
        Xml
        Text
    End Enum

    ''' <summary>
    ''' Class to hold the event args in the data received event
    ''' </summary>
    Public Class DataReceivedEventArgs
        Inherits EventArgs
        Public Description As String
        Public Title As String
        Public Artist As String
        Public StartTimeUTC As Date
        Public EndTimeUTC As Date
        Public Sender As Net.IPAddress
        Public Format As DataFormatEnum

        ''' <summary>
        ''' The ByRef parameters are only read and copied into the public fields.
        ''' </summary>
        Sub New(ByRef sDescription As String,
                sTitle As String,
                sArtist As String,
                ByRef senderIp As System.Net.IPAddress,
                ByRef dtStart As Date,
                ByRef dtEnd As Date,
                format As DataFormatEnum)
            Me.Description = sDescription
            Me.Title = sTitle
            Me.Artist = sArtist
            Me.Sender = senderIp
            Me.StartTimeUTC = dtStart
            Me.EndTimeUTC = dtEnd
            Me.Format = format
        End Sub
    End Class

    Public Class ErrorEventArgs
        Inherits EventArgs
        Public ErrorMessage As String
    End Class

    ''' <summary>
    ''' Used as the initial Port by New. A changed Port only takes effect at the next Start, because
    ''' the listener is built there.
    ''' </summary>
    Public Const DefaultPort As UShort = 44099
    ''' <summary>
    ''' Upper bound on the bytes taken from one connection, since only one Read is made per client.
    ''' </summary>
    Public Const BufferSize As Integer = 2048
    ''' <summary>
    ''' Matched as a literal prefix, so a root element with attributes, leading whitespace or an XML
    ''' declaration does not take the XML branch.
    ''' </summary>
    Private Const XmlRootNode As String = "<nowPlaying>"

    Private mPort As UShort
    Private mServer As TcpListener
    Private mListenThread As Thread
    Private mStopEvent As ManualResetEvent
    Private mbActive As Boolean

    Public Property Port() As UShort
        Get
            Return mPort
        End Get
        Set(ByVal value As UShort)
            mPort = value
        End Set
    End Property

    ''' <summary>
    ''' Starts the server receiving 
    ''' </summary>
    Public Sub [Start]()
        If mbActive = True Then Exit Sub
        mbActive = True

        EnterMethod()
        Try
            ' Cleared so that Stop blocks until this run's thread signals that it has left its
            ' loop.
            mStopEvent.Reset()
            mServer = New TcpListener(IPAddress.Any, mPort)
            ' A thread from an earlier run can outlive Stop's two-second wait; it is aborted here
            ' before a new thread replaces it.
            If mListenThread IsNot Nothing AndAlso mListenThread.IsAlive Then
                mListenThread.Abort()
            End If
            mListenThread = New Thread(AddressOf ListenThread)
            ' As a background thread it does not keep the process alive on exit.
            mListenThread.IsBackground = True
            mListenThread.Name = "NowPlaying listen thread"
            ' The listener is started before the thread so that AcceptTcpClient never runs on an
            ' unstarted listener.
            mServer.Start()
            mListenThread.Start()

            RaiseEvent Started(Me, EventArgs.Empty) ' Doing this will cause the Onstart code to be called
                                                    ' on the GUI's thread, which is essential!

        Catch exn As Exception
            AppendException(DebugMode.Normal, exn)
            ' The flag is cleared so that a later Start can retry, and the exception is rethrown
            ' to the caller.
            mbActive = False
            Throw
        Finally
            ExitMethod()
        End Try
    End Sub

    ''' <summary>
    ''' Stops the server from receiving
    ''' </summary>
    Public Sub [Stop]()
        If mbActive = False Then Exit Sub
        mbActive = False
        Try
            If mServer IsNot Nothing Then
                ' Closing the listener makes a blocked AcceptTcpClient throw, and the loop catches
                ' that. Because mbActive is already False, the loop then ends.
                mServer.Stop()
            End If
            ' Stop goes on after two seconds even if the thread has not signalled.
            mStopEvent.WaitOne(2000)
            ' With both the flag and the listener cleared, IsConnected reports False.
            mServer = Nothing
            RaiseEvent Stopped(Me, EventArgs.Empty)
        Catch exn As Exception
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' The background thread used
    ''' </summary>
    Private Sub ListenThread()
        Try
            While mbActive = True
                Try
                    Dim clnt As TcpClient = mServer.AcceptTcpClient()
                    ' Clients are handled one at a time on this thread, so a client that
                    ' connects but sends nothing holds up every later client until Read
                    ' times out.
                    OnClientConnection(clnt)
                Catch ioExn As InvalidOperationException
                Catch sockExn As SocketException
                End Try
                If (mbActive = True) Then
                    ' A pause of 50 ms between clients, skipped once a stop is under way.
                    Thread.Sleep(50)
                End If
            End While

        Catch thExn As ThreadAbortException
        End Try
        ' Releases the WaitOne in Stop.
        If mStopEvent IsNot Nothing Then mStopEvent.Set()

    End Sub

    Private Sub OnClientConnection(ByRef client As TcpClient)

        EnterMethod()
        If client Is Nothing Then
            ExitMethod("Client is nothing")
            Exit Sub
        End If

        Dim buf(BufferSize - 1) As Byte
        Dim iRead As Integer
        Dim sXml As String
        Dim senderIp As System.Net.IPAddress = Nothing


        Try
            ' The Using block disposes the client when handling ends, even if an exception is
            ' thrown.
            Using clnt As TcpClient = client
                ' senderIp stays Nothing when the remote end point is not an IPEndPoint.
                Dim addrSender As System.Net.IPEndPoint = TryCast(client.Client.RemoteEndPoint, System.Net.IPEndPoint)
                If addrSender IsNot Nothing Then
                    senderIp = addrSender.Address
                End If
                Using stream As NetworkStream = client.GetStream
                    ' Only one Read is made, so a notice must arrive within the first read of
                    ' at most BufferSize bytes. Later bytes on the connection are never read.
                    ' A Read of 0 bytes yields an empty string, which matches neither branch,
                    ' so no event is raised. A client that sends nothing for a second is dropped.
                    stream.ReadTimeout = 1000
                    iRead = stream.Read(buf, 0, buf.Length)
                    ' Decoded with Encoding.Default, so how non-ASCII bytes come out depends on
                    ' the platform's default encoding.
                    sXml = System.Text.Encoding.Default.GetString(buf, 0, iRead)

                    Append(String.Format("Nowplaying server: received data: {0}", sXml))
                    If sXml.StartsWith(XmlRootNode) Then
                        Dim sStartTime As String = ""
                        Dim sEndTime As String = ""
                        Dim Description As String = ""
                        Dim title As String = ""
                        Dim artist As String = ""
                        Try
                            ' Malformed XML, including a notice cut off at BufferSize bytes, makes
                            ' Parse throw. The inner catch then raises OnError.
                            Dim element = XElement.Parse(sXml)
                            If element Is Nothing Then Exit Try
                            If element.Name <> "nowPlaying" Then Exit Try

                            ' Child names are matched case-sensitively. Unknown names are ignored,
                            ' and if a name repeats, the last value wins.
                            For Each node As XElement In element.Nodes
                                Select Case node.Name
                                    Case "description"
                                        ' Only the description is trimmed and HTML-decoded; title,
                                        ' artist and the times are taken as they stand.
                                        Description = System.Net.WebUtility.HtmlDecode(node.Value.Trim())
                                    Case "startTime"
                                        sStartTime = node.Value
                                    Case "endTime"
                                        sEndTime = node.Value
                                    Case "title"
                                        title = node.Value
                                    Case "artist"
                                        artist = node.Value
                                End Select
                            Next

                            ' A notice is dropped unless at least one of description, title or
                            ' artist has non-blank text.
                            If Description.Trim().Length = 0 AndAlso title.Trim().Length = 0 AndAlso artist.Trim().Length = 0 Then
                                Append("Error in OnClientConnection : item has no Description, Title or Artist")
                                Exit Try
                            End If

                            Dim dtStartUTC As Date
                            Dim dtEndUTC As Date
                            ' The start time is optional and defaults to the current UTC time. A
                            ' value that Date.TryParse accepts but that is not in XML date-time
                            ' form makes XmlConvert throw, which goes to OnError.
                            If Not Date.TryParse(sStartTime, dtStartUTC) Then
                                dtStartUTC = Now.ToUniversalTime()
                            Else
                                ' Local mode turns the value into local time, so a value without
                                ' an offset is read as local time before conversion to UTC.
                                dtStartUTC = XmlConvert.ToDateTime(sStartTime, XmlDateTimeSerializationMode.Local).ToUniversalTime()
                            End If
                            ' Unlike the start time, an unparseable end time drops the notice
                            ' without raising an event.
                            If Not Date.TryParse(sEndTime, dtEndUTC) Then
                                Append(String.Format("Failed to parse end time of {0}", sEndTime))
                                Exit Try
                            End If
                            dtEndUTC = XmlConvert.ToDateTime(sEndTime, XmlDateTimeSerializationMode.Local).ToUniversalTime()

                            Append(String.Format("Now Playing: {0}, Start time UTC {1}, End Time UTC {2}",
                                                 Description, dtStartUTC, dtEndUTC))

                            ' Raised on the listen thread, not the caller's thread, so handlers
                            ' that touch UI must marshal.
                            RaiseEvent DataReceived(Me, New DataReceivedEventArgs(Description, title, artist,
                                                                        senderIp, dtStartUTC, dtEndUTC, DataFormatEnum.Xml))


                        Catch exn As Exception
                            Append(String.Format("Exception in OnClientConnection : {0}", exn.Message))
                            RaiseEvent OnError(Me, New ErrorEventArgs() With {.ErrorMessage = exn.Message})
                        End Try

                    ElseIf sXml.EndsWith(vbCrLf & vbCrLf) OrElse sXml.EndsWith(vbLf & vbLf) Then
                        ' The notice ends with an empty line, in Windows or Unix line ends.
                        Dim s As String = System.Net.WebUtility.HtmlDecode(sXml)
                        ' Removes the terminating empty line: "Song A" followed by CR LF CR LF is
                        ' 10 characters, and cutting 4 leaves the 6 of "Song A".
                        s = s.Substring(0, s.Length - If(s.EndsWith(vbCrLf & vbCrLf), 4, 2))
                        ' Text notices carry no title or artist, and both times are the moment of
                        ' receipt.
                        RaiseEvent DataReceived(Me, New DataReceivedEventArgs(s, Nothing, Nothing, senderIp, Now.ToUniversalTime, Now.ToUniversalTime, DataFormatEnum.Text))

                    End If


                End Using

            End Using

        Catch ex As Exception
            ' Also reached when Read times out or the connection fails, and an OnError event is
            ' raised for those.
            AppendException2(ex)
            RaiseEvent OnError(Me, New ErrorEventArgs() With {.ErrorMessage = ex.Message})
        End Try

        ExitMethod()
    End Sub

    ''' <summary>
    ''' Returns a bool indicating if the server is started
    ''' </summary>
    Public ReadOnly Property IsConnected() As Boolean
        Get
            ' Returns True whenever the flag is set or a listener object is still held.
            If mbActive = False AndAlso mServer Is Nothing Then
                Return False
            End If
            Return True
        End Get
    End Property

    Public Sub New()
        mPort = DefaultPort
        ' Created signalled, and reset by each Start.
        mStopEvent = New ManualResetEvent(initialState:=True)
    End Sub

    Private disposedValue As Boolean

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
                ' Only the stop event is released here; the listener is closed by Stop.
                mStopEvent.Dispose()
            End If
        End If
        Me.disposedValue = True
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
        ' Called after cleanup so that the finalizer does not run again for this object.
        GC.SuppressFinalize(Me)
    End Sub

End Class
