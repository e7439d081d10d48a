' Stands in for SQL Server: one client connection speaking TDS 7.4 as System.Data.SqlClient does. PRELOGIN
' (encryption not supported), LOGIN7 (any SQL login is taken), SQL batches, RPC sp_executesql with its
' parameters, transaction requests and attention; answers are result sets, row counts and errors.
Imports System.IO
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading
Imports Mono.Data.Sqlite

''' <summary>
''' Run opens the SQLite connection, then loops: ReadMessage joins the packets of one request into
''' mIn, mPos is reset, and the packet type picks a handler that parses mIn through the shared
''' cursor helpers (U8, U16, Bytes and the like) and writes response tokens into a MemoryStream. A
''' handler that throws has its partial output replaced by one ERROR token and a DONE with the error
''' flag, so the client still gets an answer and the session goes on. Send then splits the answer
''' into type-4 packets of the size agreed at login. Each session owns its own SqliteConnection, so
''' a transaction begun here stays on that connection until it is committed or rolled back.
''' </summary>
Public Class TdsSession

    Private Const DoneMore As Integer = &H1, DoneError As Integer = &H2, DoneCount As Integer = &H10, DoneAttention As Integer = &H20
    Private Const TokenDone As Byte = &HFD, TokenDoneProc As Byte = &HFE, TokenDoneInProc As Byte = &HFF
    ' SQL_Latin1_General_CP1_CI_AS
    Private Shared ReadOnly Collation As Byte() = {&H9, &H4, &HD0, &H0, &H34}
    Private Shared sLastSpid As Integer = 50
    Private Shared sLastTransaction As Long

    Private ReadOnly mClient As TcpClient
    Private ReadOnly mStream As NetworkStream
    Private ReadOnly mDb As SqliteConnection
    Private ReadOnly mSpid As Integer = Interlocked.Increment(sLastSpid)
    Private mPacketSize As Integer = 4096
    Private mTransaction As Long
    ' The request being read, and the read position in it.
    Private mIn As Byte()
    Private mPos As Integer

    Public Sub New(client As TcpClient, connStr As String)
        mClient = client
        mClient.NoDelay = True
        mStream = client.GetStream()
        mDb = New SqliteConnection(connStr)
    End Sub

    Public Sub Run()
        Try
            mDb.Open()
            Do
                Dim type As Byte
                mIn = ReadMessage(type)
                If mIn Is Nothing Then Exit Do
                mPos = 0
                Dim w As New BinaryWriter(New MemoryStream)
                Try
                    Select Case type
                        Case &H12 : Prelogin(w)
                        Case &H10 : Login(w)
                        Case &H1 : Batch(w)
                        Case &H3 : Rpc(w)
                        Case &HE : TransactionRequest(w)
                        ' An attention is only answered with a DONE carrying the attention flag;
                        ' nothing is cancelled, since each request has already run to its end,
                        ' whereas SQL Server stops the request that is running.
                        Case &H6 : Done(w, TokenDone, DoneAttention, 0, 0)
                        Case Else : Throw New InvalidDataException("TDS packet type " & type & " is not supported")
                    End Select
                Catch ex As Exception
                    w = New BinaryWriter(New MemoryStream)
                    ErrorToken(w, ex.Message)
                    Done(w, TokenDone, DoneError, 0, 0)
                End Try
                Send(4, CType(w.BaseStream, MemoryStream).ToArray)
            Loop
        Catch ex As Exception
            ' The client went away or broke the protocol: this connection ends, the server goes on.
            If Not TypeOf ex Is IOException Then Console.Error.WriteLine("Connection {0}: {1}", mSpid, ex.Message)
        Finally
            mDb.Dispose()
            mClient.Close()
        End Try
    End Sub

#Region "Requests"

    Private Sub Prelogin(w As BinaryWriter)
        ' Options VERSION, ENCRYPTION (2 = not supported), INSTOPT, MARS (off), each as token, offset, length.
        Dim options As New List(Of Tuple(Of Byte, Byte()))
        options.Add(Tuple.Create(CByte(0), New Byte() {12, 0, 0, 0, 0, 0}))
        options.Add(Tuple.Create(CByte(1), New Byte() {2}))
        options.Add(Tuple.Create(CByte(2), New Byte() {0}))
        options.Add(Tuple.Create(CByte(4), New Byte() {0}))
        Dim offset As Integer = options.Count * 5 + 1
        For Each o In options
            w.Write(o.Item1)
            w.Write(BigEndian(offset)) : w.Write(BigEndian(o.Item2.Length))
            offset += o.Item2.Length
        Next
        w.Write(CByte(&HFF))
        For Each o In options
            w.Write(o.Item2)
        Next
    End Sub

    Private Sub Login(w As BinaryWriter)
        mPacketSize = Math.Max(512, Math.Min(32767, BitConverter.ToInt32(mIn, 8)))
        ' Any database name is accepted and echoed back in the ENVCHANGE, but every session runs
        ' on the same SQLite file, unlike SQL Server, which refuses a database that does not
        ' exist.
        Dim database As String = Encoding.Unicode.GetString(mIn, BitConverter.ToUInt16(mIn, 68), BitConverter.ToUInt16(mIn, 70) * 2)
        If database = "" Then database = "master"

        EnvChange(w, 1, BVarChar(database), BVarChar("master"))
        EnvChange(w, 7, BVarByte(Collation), BVarByte({}))
        EnvChange(w, 4, BVarChar(CStr(mPacketSize)), BVarChar(CStr(mPacketSize)))
        Dim ack As New BinaryWriter(New MemoryStream)
        ack.Write(CByte(1))                          ' SQL_TSQL
        ack.Write(New Byte() {&H74, 0, 0, 4})        ' TDS 7.4
        ack.Write(BVarChar("SQL Server stand-in"))
        ack.Write(New Byte() {12, 0, 0, 0})
        WithLength(w, &HAD, ack)
        Done(w, TokenDone, 0, 0, 0)
    End Sub

    Private Sub Batch(w As BinaryWriter)
        SkipHeaders()
        Dim text As String = Encoding.Unicode.GetString(mIn, mPos, mIn.Length - mPos)
        RunStatements(w, text, Nothing, TokenDone, False)
    End Sub

    ''' <summary>
    ''' RPC: sp_executesql (procedure 10) with @stmt, @params and the parameter values. Parameterised
    ''' SqlCommands arrive this way.
    ''' </summary>
    Private Sub Rpc(w As BinaryWriter)
        SkipHeaders()
        Dim nameLength As Integer = U16()
        Dim procedure As String = If(nameLength = &HFFFF, "#" & U16(), Encoding.Unicode.GetString(Bytes(nameLength * 2)))
        ' Only sp_executesql is served; SQL Server would run any stored procedure that exists.
        If procedure <> "#10" AndAlso Not procedure.Equals("sp_executesql", StringComparison.OrdinalIgnoreCase) Then
            Throw New InvalidDataException("Could not find stored procedure '" & procedure & "'.")
        End If
        U16() ' option flags
        Dim values As New List(Of KeyValuePair(Of String, Object))
        Do While mPos < mIn.Length AndAlso mIn(mPos) <> &HFF AndAlso mIn(mPos) <> &H80
            Dim name As String = Encoding.Unicode.GetString(Bytes(U8() * 2))
            U8() ' status flags
            values.Add(New KeyValuePair(Of String, Object)(name, ReadValue()))
        Loop
        Dim parameters As New Dictionary(Of String, Object)
        For Each p In values.Skip(2)
            parameters(p.Key) = p.Value
        Next
        RunStatements(w, CStr(values(0).Value), parameters, TokenDoneInProc, True)
        w.Write(CByte(&H79)) : w.Write(0)           ' RETURNSTATUS 0
        Done(w, TokenDoneProc, 0, 0, 0)
    End Sub

    ''' <summary>Transaction manager request: begin (5), commit (7) or roll back (8) on the SQLite connection.</summary>
    Private Sub TransactionRequest(w As BinaryWriter)
        SkipHeaders()
        Dim request As Integer = U16()
        Dim descriptor As Byte() = BitConverter.GetBytes(mTransaction)
        ' The isolation level and transaction name sent with a begin request are not read, so the
        ' SQLite default applies; SQL Server applies the requested level and also supports save
        ' points, which this stub rejects.
        Select Case request
            Case 5
                Tsql.Run(mDb, "BEGIN")
                mTransaction = Interlocked.Increment(sLastTransaction)
                EnvChange(w, 8, BVarByte(BitConverter.GetBytes(mTransaction)), BVarByte({}))
            Case 7, 8
                Tsql.Run(mDb, If(request = 7, "COMMIT", "ROLLBACK"))
                mTransaction = 0
                EnvChange(w, CByte(If(request = 7, 9, 10)), BVarByte({}), BVarByte(descriptor))
            Case Else
                Throw New InvalidDataException("Transaction request " & request & " is not supported")
        End Select
        Done(w, TokenDone, 0, 0, 0)
    End Sub

    ''' <summary>
    ''' Runs the statements of a batch, each answered by its rows (if any) and a DONE token with its
    ''' count; the first error ends the batch. In a batch the last DONE ends the answer; in an RPC the
    ''' DONEPROC that follows does.
    ''' </summary>
    Private Sub RunStatements(w As BinaryWriter, text As String, parameters As IDictionary(Of String, Object), doneToken As Byte, inProcedure As Boolean)
        Dim statements As List(Of String) = Tsql.Split(text)
        If statements.Count = 0 AndAlso Not inProcedure Then Done(w, doneToken, 0, 0, 0)
        For i = 0 To statements.Count - 1
            Dim more As Integer = If(inProcedure OrElse i < statements.Count - 1, DoneMore, 0)
            Try
                Dim result As StatementResult = Tsql.Execute(mDb, statements(i), parameters)
                If result.Names.Count > 0 Then ResultSet(w, result)
                Done(w, doneToken, more Or If(result.Command <> 0, DoneCount, 0), result.Command, result.Count)
            Catch ex As Exception
                ErrorToken(w, ex.Message)
                Done(w, doneToken, If(inProcedure, DoneMore, 0) Or DoneError, 0, 0)
                ' Any error ends the rest of the batch here, while SQL Server goes on with the
                ' next statement after many statement-level errors.
                Exit For
            End Try
        Next
    End Sub

#End Region

#Region "Reading"

    ''' <summary>One message (its packets joined, headers left out), or Nothing when the client has gone.</summary>
    Private Function ReadMessage(ByRef type As Byte) As Byte()
        Dim message As New MemoryStream
        Dim header(7) As Byte
        Do
            If Not ReadFully(header) Then Return Nothing
            type = header(0)
            Dim body((header(2) * 256 + header(3)) - 9) As Byte
            If Not ReadFully(body) Then Return Nothing
            message.Write(body, 0, body.Length)
            If (header(1) And 1) = 1 Then Return message.ToArray
        Loop
    End Function

    Private Function ReadFully(buffer As Byte()) As Boolean
        Dim done As Integer = 0
        Do While done < buffer.Length
            Dim n As Integer = mStream.Read(buffer, done, buffer.Length - done)
            If n = 0 Then Return False
            done += n
        Loop
        Return True
    End Function

    Private Sub SkipHeaders()
        mPos = BitConverter.ToInt32(mIn, 0)
    End Sub

    Private Function U8() As Integer
        mPos += 1
        Return mIn(mPos - 1)
    End Function

    Private Function U16() As Integer
        mPos += 2
        Return BitConverter.ToUInt16(mIn, mPos - 2)
    End Function

    Private Function Bytes(count As Integer) As Byte()
        Dim b(count - 1) As Byte
        Array.Copy(mIn, mPos, b, 0, count)
        mPos += count
        Return b
    End Function

    ''' <summary>A little-endian unsigned number of up to 8 bytes.</summary>
    Private Function Number(count As Integer) As Long
        Dim b As Byte() = Bytes(count)
        Dim n As Long = 0
        For i = count - 1 To 0 Step -1
            n = n * 256 + b(i)
        Next
        Return n
    End Function

    ''' <summary>
    ''' A parameter value with its TYPE_INFO, in the types SqlClient sends for String, Integer, Long,
    ''' Double, Decimal, Boolean, Date, DateTime2, Guid, Byte() and DBNull (as a null NVARCHAR).
    ''' </summary>
    Private Function ReadValue() As Object
        Dim type As Integer = U8()
        Select Case type
            Case &H26, &H68, &H6D, &H6F, &H24                  ' INTN, BITN, FLTN, DATETIMN, GUIDN
                U8()
                Dim length As Integer = U8()
                If length = 0 Then Return DBNull.Value
                Dim b As Byte() = Bytes(length)
                Select Case type
                    Case &H26 : Return If(length = 1, b(0), If(length = 2, BitConverter.ToInt16(b, 0), If(length = 4, CLng(BitConverter.ToInt32(b, 0)), BitConverter.ToInt64(b, 0))))
                    Case &H68 : Return b(0) <> 0
                    Case &H6D : Return If(length = 4, BitConverter.ToSingle(b, 0), BitConverter.ToDouble(b, 0))
                    Case &H24 : Return New Guid(b).ToString
                    Case Else
                        If length = 4 Then Return New Date(1900, 1, 1).AddDays(BitConverter.ToUInt16(b, 0)).AddMinutes(BitConverter.ToUInt16(b, 2))
                        Return New Date(1900, 1, 1).AddDays(BitConverter.ToInt32(b, 0)).AddTicks(CLng(BitConverter.ToUInt32(b, 4) * 10000000.0 / 300))
                End Select
            Case &H6A, &H6C                                    ' DECIMALN, NUMERICN
                U8() : U8()
                Dim scale As Integer = U8()
                Dim length As Integer = U8()
                If length = 0 Then Return DBNull.Value
                Dim positive As Boolean = U8() = 1
                Dim m(15) As Byte
                Array.Copy(Bytes(length - 1), m, Math.Min(length - 1, 16))
                Return New Decimal(BitConverter.ToInt32(m, 0), BitConverter.ToInt32(m, 4), BitConverter.ToInt32(m, 8), Not positive, CByte(scale))
            Case &H28                                          ' DATEN
                If U8() = 0 Then Return DBNull.Value
                Return New Date(1, 1, 1).AddDays(Number(3))
            Case &H2A                                          ' DATETIME2N
                Dim scale As Integer = U8()
                Dim length As Integer = U8()
                If length = 0 Then Return DBNull.Value
                Dim ticks As Long = Number(length - 3) * CLng(10 ^ (7 - scale))
                Return New Date(1, 1, 1).AddDays(Number(3)).AddTicks(ticks)
            Case &HE7, &HEF, &HA7, &HAF, &HA5, &HAD            ' NVARCHAR, NCHAR, VARCHAR, CHAR, VARBINARY, BINARY
                Dim maxLength As Integer = U16()
                If type <> &HA5 AndAlso type <> &HAD Then Bytes(5) ' collation
                Dim b As Byte() = Nothing
                If maxLength = &HFFFF Then
                    b = ReadPlp()
                Else
                    Dim length As Integer = U16()
                    If length <> &HFFFF Then b = Bytes(length)
                End If
                If b Is Nothing Then Return DBNull.Value
                If type = &HE7 OrElse type = &HEF Then Return Encoding.Unicode.GetString(b)
                If type = &HA7 OrElse type = &HAF Then Return Encoding.GetEncoding(28591).GetString(b)
                Return b
        End Select
        Throw New InvalidDataException(String.Format("Parameter type 0x{0:X2} is not supported", type))
    End Function

    ''' <summary>A partially length-prefixed value: total length, then chunks up to a zero length.</summary>
    Private Function ReadPlp() As Byte()
        If BitConverter.ToUInt64(mIn, mPos) = UInt64.MaxValue Then mPos += 8 : Return Nothing
        mPos += 8
        Dim value As New MemoryStream
        Do
            Dim length As Integer = BitConverter.ToInt32(Bytes(4), 0)
            If length = 0 Then Return value.ToArray
            value.Write(Bytes(length), 0, length)
        Loop
    End Function

#End Region

#Region "Writing"

    ''' <summary>Sends a message as packets of the negotiated size; the last one has status end-of-message.</summary>
    Private Sub Send(type As Byte, message As Byte())
        Dim room As Integer = mPacketSize - 8
        Dim offset As Integer = 0
        Dim packet As Integer = 1
        Do
            Dim length As Integer = Math.Min(room, message.Length - offset)
            Dim last As Boolean = offset + length >= message.Length
            Dim header As Byte() = {type, CByte(If(last, 1, 0)), CByte((length + 8) >> 8), CByte((length + 8) And 255),
                                    CByte(mSpid >> 8), CByte(mSpid And 255), CByte(packet And 255), 0}
            mStream.Write(header, 0, 8)
            mStream.Write(message, offset, length)
            offset += length
            packet += 1
            If last Then Exit Do
        Loop
    End Sub

    ''' <summary>COLMETADATA and one ROW per row; strings and bytes travel as MAX types.</summary>
    Private Sub ResultSet(w As BinaryWriter, result As StatementResult)
        w.Write(CByte(&H81))
        w.Write(CUShort(result.Names.Count))
        For i = 0 To result.Names.Count - 1
            w.Write(0)                                     ' user type
            ' Every column is announced as nullable, whereas SQL Server marks NOT NULL columns as
            ' such.
            w.Write(CUShort(1))                            ' nullable
            Select Case result.Kinds(i)
                Case ColumnKind.Int4 : w.Write(New Byte() {&H26, 4})
                Case ColumnKind.Int8 : w.Write(New Byte() {&H26, 8})
                Case ColumnKind.Bit : w.Write(New Byte() {&H68, 1})
                Case ColumnKind.Float : w.Write(New Byte() {&H6D, 8})
                Case ColumnKind.DateTime2 : w.Write(New Byte() {&H2A, 7})
                Case ColumnKind.Binary : w.Write(CByte(&HA5)) : w.Write(CUShort(&HFFFF))
                Case Else : w.Write(CByte(&HE7)) : w.Write(CUShort(&HFFFF)) : w.Write(Collation)
            End Select
            w.Write(BVarChar(result.Names(i)))
        Next
        For Each row In result.Rows
            w.Write(CByte(&HD1))
            For i = 0 To row.Length - 1
                Dim v As Object = row(i)
                Select Case result.Kinds(i)
                    Case ColumnKind.Text, ColumnKind.Binary
                        If IsDBNull(v) Then
                            w.Write(UInt64.MaxValue)
                        Else
                            Dim b As Byte() = If(TypeOf v Is Byte(), CType(v, Byte()), Encoding.Unicode.GetBytes(CStr(v)))
                            w.Write(CULng(b.Length))
                            If b.Length > 0 Then w.Write(b.Length) : w.Write(b)
                            w.Write(0)
                        End If
                    Case Else
                        If IsDBNull(v) Then
                            w.Write(CByte(0))
                        Else
                            Dim b As Byte() = FixedValue(v, result.Kinds(i))
                            w.Write(CByte(b.Length)) : w.Write(b)
                        End If
                End Select
            Next
        Next
    End Sub

    Private Function FixedValue(v As Object, kind As ColumnKind) As Byte()
        Select Case kind
            Case ColumnKind.Int4 : Return BitConverter.GetBytes(CInt(v))
            Case ColumnKind.Int8 : Return BitConverter.GetBytes(CLng(v))
            Case ColumnKind.Bit : Return {CByte(If(CBool(v), 1, 0))}
            Case ColumnKind.Float : Return BitConverter.GetBytes(CDbl(v))
        End Select
        ' datetime2(7): 5 bytes of 100 ns units since midnight, 3 bytes of days since 0001-01-01.
        Dim d As Date = CDate(v)
        Dim b As New List(Of Byte)(BitConverter.GetBytes(d.TimeOfDay.Ticks).Take(5))
        b.AddRange(BitConverter.GetBytes(CInt((d.Date - Date.MinValue).TotalDays)).Take(3))
        Return b.ToArray
    End Function

    Private Sub Done(w As BinaryWriter, token As Byte, status As Integer, command As Integer, count As Long)
        w.Write(token)
        w.Write(CUShort(status))
        w.Write(CUShort(command))
        w.Write(count)
    End Sub

    ''' <summary>An ERROR token (class 16, which SqlClient raises as SqlException).</summary>
    Private Sub ErrorToken(w As BinaryWriter, message As String)
        Dim e As New BinaryWriter(New MemoryStream)
        e.Write(50000)
        e.Write(CByte(1))
        e.Write(CByte(16))
        e.Write(CUShort(message.Length)) : e.Write(Encoding.Unicode.GetBytes(message))
        e.Write(BVarChar("127.0.0.1"))
        e.Write(BVarChar(""))
        e.Write(1)
        WithLength(w, &HAA, e)
    End Sub

    Private Sub EnvChange(w As BinaryWriter, type As Byte, newValue As Byte(), oldValue As Byte())
        Dim e As New BinaryWriter(New MemoryStream)
        e.Write(type) : e.Write(newValue) : e.Write(oldValue)
        WithLength(w, &HE3, e)
    End Sub

    Private Sub WithLength(w As BinaryWriter, token As Byte, body As BinaryWriter)
        Dim b As Byte() = CType(body.BaseStream, MemoryStream).ToArray
        w.Write(token) : w.Write(CUShort(b.Length)) : w.Write(b)
    End Sub

    Private Shared Function BVarChar(s As String) As Byte()
        Return {CByte(s.Length)}.Concat(Encoding.Unicode.GetBytes(s)).ToArray
    End Function

    Private Shared Function BVarByte(b As Byte()) As Byte()
        Return {CByte(b.Length)}.Concat(b).ToArray
    End Function

    Private Shared Function BigEndian(n As Integer) As Byte()
        Return {CByte(n >> 8), CByte(n And 255)}
    End Function

#End Region

End Class
