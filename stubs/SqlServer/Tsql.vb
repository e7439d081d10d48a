' Stands in for SQL Server: splits the T-SQL that the GaldeLio programs send into statements, turns each
' into SQLite (only what the programs use: USE, TOP n, N'..', DATEADD, SYSUTCDATETIME/GETDATE/GETUTCDATE,
' ISNULL, CONVERT(datetime2, ..), @@IDENTITY, SCOPE_IDENTITY(), the sys.master_files size query and the
' schema's IDENTITY and (max)) and runs it. Dates are kept as text 'yyyy-MM-dd HH:mm:ss.fffffff' (UTC as
' sent), which sorts and compares in time order.
Imports System.Globalization
Imports System.IO
Imports System.Text
Imports System.Text.RegularExpressions
Imports Mono.Data.Sqlite

''' <summary>How a result column travels in TDS.</summary>
Public Enum ColumnKind
    Int4
    Int8
    Bit
    Float
    DateTime2
    Text
    Binary
End Enum

''' <summary>What one statement gave: its TDS command code, its columns and rows (for a query) and its row count.</summary>
Public Class StatementResult
    Public Command As Integer
    Public Names As New List(Of String)
    Public Kinds As New List(Of ColumnKind)
    Public Rows As New List(Of Object())
    Public Count As Long
End Class

Public Module Tsql

    Public DatabaseFile As String

    Private Const Mark As Char = ChrW(1)
    Private Const DateFormat As String = "yyyy-MM-dd HH:mm:ss.fffffff"
    Private Const Options As RegexOptions = RegexOptions.IgnoreCase
    Private ReadOnly StatementStart As New Regex("\G(?<![\w@#$.])(SELECT|INSERT|UPDATE|DELETE|USE|CREATE)\b", Options)

    ''' <summary>
    ''' The statements of a batch: they end at a semicolon or where the next one begins (T-SQL needs no
    ''' separator), outside brackets, parentheses, strings and comments.
    ''' </summary>
    Public Function Split(batch As String) As List(Of String)
        Dim literals As New List(Of String)
        Dim s As String = Hide(batch, literals)
        Dim pieces As New List(Of String)
        Dim start, depth As Integer
        Dim i As Integer = 0
        Do While i < s.Length
            Select Case s(i)
                Case "("c : depth += 1
                Case ")"c : depth -= 1
                Case "["c : i = Math.Max(i, s.IndexOf("]"c, i))
                Case ";"c
                    If depth = 0 Then pieces.Add(s.Substring(start, i - start)) : start = i + 1
                Case Else
                    If depth = 0 AndAlso s.Substring(start, i - start).Trim.Length > 0 AndAlso StatementStart.IsMatch(s, i) Then
                        pieces.Add(s.Substring(start, i - start))
                        start = i
                    End If
            End Select
            i += 1
        Loop
        pieces.Add(s.Substring(start))
        Return (From p In pieces Where p.Trim.Length > 0 Select Restore(p, literals).Trim).ToList
    End Function

    ''' <summary>
    ''' The SQLite text of one T-SQL statement, or Nothing for one that has nothing to do here (USE and
    ''' CREATE DATABASE: the stand-in holds one database).
    ''' </summary>
    Public Function Translate(statement As String) As String
        Dim literals As New List(Of String)
        Dim s As String = Hide(statement, literals).Trim.TrimEnd(";"c).Trim
        If Regex.IsMatch(s, "^(USE\b|CREATE\s+DATABASE\b)", Options) Then Return Nothing
        If s.IndexOf("sys.master_files", StringComparison.OrdinalIgnoreCase) >= 0 Then s = SizeQuery()

        Dim top As Match = Regex.Match(s, "^SELECT\s+TOP\s*\(?\s*(\d+)\s*\)?\s", Options)
        If top.Success Then s = "SELECT " & s.Substring(top.Length) & " LIMIT " & top.Groups(1).Value
        s = Regex.Replace(s, "\bN(?=" & Mark & ")", "")
        s = Regex.Replace(s, "@@IDENTITY\b|\bSCOPE_IDENTITY\s*\(\s*\)", "last_insert_rowid()", Options)
        s = Regex.Replace(s, "\b(SYSUTCDATETIME|GETUTCDATE)\s*\(\s*\)", DateText("'now'"), Options)
        s = Regex.Replace(s, "\b(SYSDATETIME|GETDATE)\s*\(\s*\)", DateText("'now','localtime'"), Options)
        s = Regex.Replace(s, "\bISNULL\s*\(", "IFNULL(", Options)
        s = ReplaceCall(s, "DATEADD", Function(a) DateText(a(2) & ",(" & a(1) & ")||' " & DateUnit(a(0)) & "'"))
        s = ReplaceCall(s, "CONVERT", Function(a) If(a(0).ToLowerInvariant.Contains("date"), DateText(a(1)), "CAST(" & a(1) & " AS " & a(0) & ")"))
        s = Regex.Replace(s, "\bint\s+IDENTITY\s*\(\s*1\s*,\s*1\s*\)\s+PRIMARY\s+KEY\b", "INTEGER PRIMARY KEY AUTOINCREMENT", Options)
        s = Regex.Replace(s, "\(\s*max\s*\)", "", Options)
        Return Restore(s, literals)
    End Function

    ''' <summary>
    ''' Runs one T-SQL statement with its parameters (name with @, value as SqlClient sent it).
    ''' </summary>
    Public Function Execute(db As SqliteConnection, statement As String, parameters As IDictionary(Of String, Object)) As StatementResult
        Dim result As New StatementResult
        Dim sql As String = Translate(statement)
        If sql Is Nothing Then Return result
        Select Case Regex.Match(sql, "^\w+").Value.ToUpperInvariant
            Case "SELECT" : result.Command = &HC1
            Case "INSERT" : result.Command = &HC3
            Case "DELETE" : result.Command = &HC4
            Case "UPDATE" : result.Command = &HC5
        End Select

        Using cmd As New SqliteCommand(sql, db)
            If parameters IsNot Nothing Then
                For Each p In parameters
                    cmd.Parameters.AddWithValue(p.Key, ToSqlite(p.Value))
                Next
            End If
            Using reader As SqliteDataReader = cmd.ExecuteReader()
                If reader.FieldCount = 0 Then
                    result.Count = Math.Max(reader.RecordsAffected, 0)
                    Return result
                End If
                Dim declared As New List(Of String)
                For i = 0 To reader.FieldCount - 1
                    result.Names.Add(reader.GetName(i))
                    declared.Add(reader.GetDataTypeName(i))
                Next
                While reader.Read
                    Dim values(reader.FieldCount - 1) As Object
                    reader.GetValues(values)
                    result.Rows.Add(values)
                End While
                For i = 0 To declared.Count - 1
                    Dim kind As ColumnKind = KindOf(declared(i), result.Rows, i)
                    result.Kinds.Add(kind)
                    For Each row In result.Rows
                        row(i) = FromSqlite(row(i), kind)
                    Next
                Next
                result.Count = result.Rows.Count
            End Using
        End Using
        Return result
    End Function

    ''' <summary>Runs SQLite text as it is (transaction control, pragmas).</summary>
    Public Sub Run(db As SqliteConnection, sql As String)
        Using cmd As New SqliteCommand(sql, db)
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>
    ''' Puts a numbered mark in place of each string literal (kept in literals) and drops -- comments, so
    ''' that keywords and brackets are looked for only in code.
    ''' </summary>
    Private Function Hide(sql As String, literals As List(Of String)) As String
        Dim sb As New StringBuilder
        Dim i As Integer = 0
        Do While i < sql.Length
            If sql(i) = "'"c Then
                Dim j As Integer = i
                Do
                    j = sql.IndexOf("'"c, j + 1)
                    If j < 0 Then j = sql.Length - 1 : Exit Do
                    If j + 1 < sql.Length AndAlso sql(j + 1) = "'"c Then j += 1 Else Exit Do
                Loop
                literals.Add(sql.Substring(i, j - i + 1))
                sb.Append(Mark).Append(literals.Count - 1).Append(Mark)
                i = j + 1
            ElseIf sql(i) = "-"c AndAlso i + 1 < sql.Length AndAlso sql(i + 1) = "-"c Then
                i = sql.IndexOf(ControlChars.Lf, i)
                If i < 0 Then i = sql.Length
            Else
                sb.Append(sql(i))
                i += 1
            End If
        Loop
        Return sb.ToString
    End Function

    Private Function Restore(s As String, literals As List(Of String)) As String
        Return Regex.Replace(s, Mark & "(\d+)" & Mark, Function(m) literals(CInt(m.Groups(1).Value)))
    End Function

    ''' <summary>Replaces each call name(a, b, ..) with what make gives for its arguments.</summary>
    Private Function ReplaceCall(s As String, name As String, make As Func(Of List(Of String), String)) As String
        Dim call1 As New Regex("\b" & name & "\s*\(", Options)
        Dim m As Match = call1.Match(s)
        Do While m.Success
            Dim args As New List(Of String)
            Dim depth As Integer = 0
            Dim start As Integer = m.Index + m.Length
            Dim i As Integer = start
            Do
                Dim c As Char = s(i)
                If depth = 0 AndAlso (c = ","c OrElse c = ")"c) Then
                    args.Add(s.Substring(start, i - start).Trim)
                    start = i + 1
                    If c = ")"c Then Exit Do
                ElseIf c = "("c Then
                    depth += 1
                ElseIf c = ")"c Then
                    depth -= 1
                End If
                i += 1
            Loop
            s = s.Substring(0, m.Index) & make(args) & s.Substring(i + 1)
            m = call1.Match(s)
        Loop
        Return s
    End Function

    ''' <summary>A date expression in the stored text form, from SQLite date-function arguments.</summary>
    Private Function DateText(arguments As String) As String
        Return "(strftime('%Y-%m-%d %H:%M:%f'," & arguments & ")||'0000')"
    End Function

    Private Function DateUnit(unit As String) As String
        Select Case unit.ToLowerInvariant
            Case "year", "yy", "yyyy" : Return "years"
            Case "month", "mm", "m" : Return "months"
            Case "day", "dd", "d" : Return "days"
            Case "hour", "hh" : Return "hours"
            Case "minute", "mi", "n" : Return "minutes"
            Case "second", "ss", "s" : Return "seconds"
        End Select
        Throw New ArgumentException("DATEADD unit '" & unit & "' is not supported")
    End Function

    ''' <summary>The sizes in MB of the database file (rows) and its write-ahead log (log).</summary>
    Private Function SizeQuery() As String
        Dim rows As Double = New FileInfo(DatabaseFile).Length / 1048576.0
        Dim log As Double = If(File.Exists(DatabaseFile & "-wal"), New FileInfo(DatabaseFile & "-wal").Length / 1048576.0, 0.0)
        Return String.Format(CultureInfo.InvariantCulture, "SELECT ROUND({0},2) AS log_size_mb, ROUND({1},2) AS row_size_mb, ROUND({2},2) AS total_size_mb", log, rows, log + rows)
    End Function

    Private Function ToSqlite(value As Object) As Object
        If TypeOf value Is Date Then Return CDate(value).ToString(DateFormat, CultureInfo.InvariantCulture)
        If TypeOf value Is Boolean Then Return If(CBool(value), 1L, 0L)
        If TypeOf value Is Decimal Then Return CDbl(value)
        Return value
    End Function

    ''' <summary>
    ''' The kind of a column from its declared type; for an expression, from the values it gave.
    ''' </summary>
    Private Function KindOf(declared As String, rows As List(Of Object()), column As Integer) As ColumnKind
        Dim t As String = Regex.Replace(If(declared, "").ToLowerInvariant, "\(.*", "").Trim
        Select Case t
            Case "int", "integer", "smallint", "tinyint" : Return ColumnKind.Int4
            Case "bigint" : Return ColumnKind.Int8
            Case "bit" : Return ColumnKind.Bit
            Case "float", "real", "double", "decimal", "numeric", "money" : Return ColumnKind.Float
            Case "datetime2", "datetime", "date", "smalldatetime" : Return ColumnKind.DateTime2
            Case "varbinary", "binary", "image", "blob" : Return ColumnKind.Binary
            Case "" ' an expression
            Case Else : Return ColumnKind.Text
        End Select
        Dim values = (From r In rows Where Not IsDBNull(r(column)) Select r(column)).ToList
        If values.Count = 0 Then Return ColumnKind.Text
        If TypeOf values(0) Is Double Then Return ColumnKind.Float
        If TypeOf values(0) Is Byte() Then Return ColumnKind.Binary
        If TypeOf values(0) Is Long Then Return If(values.All(Function(v) TypeOf v Is Long AndAlso Math.Abs(CLng(v)) <= Integer.MaxValue), ColumnKind.Int4, ColumnKind.Int8)
        Return ColumnKind.Text
    End Function

    Private Function FromSqlite(value As Object, kind As ColumnKind) As Object
        If IsDBNull(value) Then Return value
        Dim inv As CultureInfo = CultureInfo.InvariantCulture
        Select Case kind
            Case ColumnKind.Int4 : Return Convert.ToInt32(value, inv)
            Case ColumnKind.Int8 : Return Convert.ToInt64(value, inv)
            Case ColumnKind.Bit : Return Convert.ToBoolean(value, inv)
            Case ColumnKind.Float : Return Convert.ToDouble(value, inv)
            Case ColumnKind.DateTime2 : Return If(TypeOf value Is Date, value, Date.Parse(CStr(value), inv))
            Case ColumnKind.Binary : Return If(TypeOf value Is Byte(), value, Encoding.UTF8.GetBytes(Convert.ToString(value, inv)))
            Case Else : Return If(TypeOf value Is Byte(), Encoding.UTF8.GetString(CType(value, Byte())), Convert.ToString(value, inv))
        End Select
    End Function

End Module
