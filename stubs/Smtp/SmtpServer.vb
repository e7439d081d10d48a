' Stands in for the mail (SMTP) server that Email sends its alerts to. It listens on 127.0.0.1 at the port of
' its setting and stores each message it accepts as a .eml file in the folder of its setting. It speaks the
' plain SMTP that SmtpClient needs (EHLO/HELO, MAIL, RCPT, DATA, RSET, NOOP, QUIT): no TLS and no AUTH, so
' Email must have Application.EnableSSLEmail off; SmtpClient skips authentication when AUTH is not offered.
' Settings (App.config appSettings, or the command line, which wins): Port (/PORT=, default 2525) and
' MailFolder (/FOLDER=, default "mail").

Imports System.Configuration
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading

Module SmtpServer

    ' Latin-1 maps every byte to one character, so the message is stored byte for byte.
    Private ReadOnly mEncoding As Encoding = Encoding.GetEncoding(28591)
    Private mFolder As String

    Public Function Main() As Integer
        Dim port As Integer = CInt(If(ConfigurationManager.AppSettings("Port"), "2525"))
        mFolder = If(ConfigurationManager.AppSettings("MailFolder"), "mail")
        For Each item In My.Application.CommandLineArgs
            If item.ToUpper.StartsWith("/PORT=") Then
                port = CInt(item.Substring(item.IndexOf("=") + 1))
            ElseIf item.ToUpper.StartsWith("/FOLDER=") Then
                mFolder = item.Substring(item.IndexOf("=") + 1)
            End If
        Next
        Directory.CreateDirectory(mFolder)

        Dim listener As New TcpListener(IPAddress.Loopback, port)
        listener.Start()
        Console.WriteLine($"SMTP stand-in listening on 127.0.0.1:{port}, storing mail in {Path.GetFullPath(mFolder)}")
        Do
            Dim client = listener.AcceptTcpClient()
            Dim t As New Thread(Sub() Serve(client)) With {.IsBackground = True}
            t.Start()
        Loop
    End Function

    ''' <summary>
    ''' Runs one SMTP session until QUIT or until the client goes.
    ''' </summary>
    Private Sub Serve(client As TcpClient)
        Try
            Using stream = client.GetStream(), reader As New StreamReader(stream, mEncoding), writer As New StreamWriter(stream, mEncoding)
                writer.NewLine = vbCrLf
                writer.AutoFlush = True
                writer.WriteLine("220 localhost SMTP stand-in ready")
                Dim from As String = Nothing
                Dim recipients As New List(Of String)
                Do
                    Dim line = reader.ReadLine()
                    If line Is Nothing Then Exit Do
                    Dim command = line.Split(" "c)(0).ToUpper
                    Dim argument = If(line.IndexOf(":") >= 0, line.Substring(line.IndexOf(":") + 1).Trim, "")
                    Select Case command
                        Case "EHLO", "HELO"
                            from = Nothing
                            recipients.Clear()
                            writer.WriteLine("250 localhost")
                        Case "MAIL"
                            from = argument
                            recipients.Clear()
                            writer.WriteLine("250 OK")
                        Case "RCPT"
                            If from Is Nothing Then
                                writer.WriteLine("503 MAIL first")
                            Else
                                recipients.Add(argument)
                                writer.WriteLine("250 OK")
                            End If
                        Case "DATA"
                            If recipients.Count = 0 Then
                                writer.WriteLine("503 RCPT first")
                            Else
                                writer.WriteLine("354 End data with <CR><LF>.<CR><LF>")
                                Dim message = ReadData(reader)
                                If message Is Nothing Then Exit Do
                                Dim file = Store(from, recipients, message)
                                Console.WriteLine($"Stored {file}")
                                writer.WriteLine("250 OK")
                                from = Nothing
                                recipients.Clear()
                            End If
                        Case "RSET"
                            from = Nothing
                            recipients.Clear()
                            writer.WriteLine("250 OK")
                        Case "NOOP"
                            writer.WriteLine("250 OK")
                        Case "QUIT"
                            writer.WriteLine("221 Bye")
                            Exit Do
                        Case Else
                            writer.WriteLine("502 Command not implemented")
                    End Select
                Loop
            End Using
        Catch ex As IOException
            Console.WriteLine("Session ended: " & ex.Message)
        Finally
            client.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Reads the message up to the line holding a single dot, removing the dot that the client doubled at the
    ''' start of lines. Nothing if the client goes first.
    ''' </summary>
    Private Function ReadData(reader As StreamReader) As String
        Dim message As New StringBuilder
        Do
            Dim line = reader.ReadLine()
            If line Is Nothing Then Return Nothing
            If line = "." Then Return message.ToString
            If line.StartsWith(".") Then line = line.Substring(1)
            message.Append(line).Append(vbCrLf)
        Loop
    End Function

    ''' <summary>
    ''' Writes the message with its envelope (X-Sender, X-Receiver) to a new .eml file and returns its path.
    ''' </summary>
    Private Function Store(from As String, recipients As List(Of String), message As String) As String
        Dim envelope As New StringBuilder
        envelope.Append("X-Sender: ").Append(from).Append(vbCrLf)
        For Each recipient In recipients
            envelope.Append("X-Receiver: ").Append(recipient).Append(vbCrLf)
        Next
        Dim file = Path.Combine(mFolder, $"{Date.UtcNow:yyyyMMdd-HHmmss-fff}-{Guid.NewGuid:N}.eml")
        System.IO.File.WriteAllText(file, envelope.ToString & message, mEncoding)
        Return file
    End Function

End Module
