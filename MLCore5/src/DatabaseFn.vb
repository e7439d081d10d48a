Imports System.Data.SqlClient
Imports System.Runtime.CompilerServices
Imports Microsoft.VisualBasic.CompilerServices

''' <summary>
''' Application settings in [SettingsV5] ([Item], [Value]) and helpers for readers and connections.
''' </summary>
Public Module DatabaseFn

    ''' <summary>
    ''' The setting's value as T, or the default when it is missing or does not convert. With
    ''' createIfMissing a missing setting is written with the default.
    ''' </summary>
    Public Function ReadSettingFromDatabase(Of T)(conn As SqlConnection, name As String, [default] As T, Optional createIfMissing As Boolean = False) As T
        Using cmd As New SqlCommand("USE MyriadLogging;SELECT [Value] FROM [SettingsV5] WHERE [Item] = @Item", conn)
            cmd.Parameters.AddWithValue("@Item", name)
            Dim value = cmd.ExecuteScalar
            If value Is Nothing OrElse IsDBNull(value) Then
                If createIfMissing Then WriteSettingToDatabase(conn, name, [default], [default], True)
                Return [default]
            End If
            Try
                Return CType(Conversions.ChangeType(value, GetType(T)), T)
            Catch ex As Exception
                Return [default]
            End Try
        End Using
    End Function

    ''' <summary>
    ''' Stores the value as text (the default when the value is Nothing). With onlyIfMissing an
    ''' existing setting is left as it is.
    ''' </summary>
    Public Sub WriteSettingToDatabase(conn As SqlConnection, name As String, value As Object, [default] As Object, Optional onlyIfMissing As Boolean = False)
        Dim text = CStr(If(value, [default]))
        Dim rows = 0
        If Not onlyIfMissing Then
            Using cmd As New SqlCommand("USE MyriadLogging;UPDATE [SettingsV5] SET [Value] = @Value WHERE [Item] = @Item", conn)
                cmd.Parameters.AddWithValue("@Item", name)
                cmd.Parameters.AddWithValue("@Value", If(text, ""))
                rows = cmd.ExecuteNonQuery
            End Using
        ElseIf ReadSettingFromDatabase(Of String)(conn, name, Nothing) IsNot Nothing Then
            Return
        End If
        If rows = 0 Then
            Using cmd As New SqlCommand("USE MyriadLogging;INSERT INTO [SettingsV5] ([Item], [Value]) VALUES (@Item, @Value)", conn)
                cmd.Parameters.AddWithValue("@Item", name)
                cmd.Parameters.AddWithValue("@Value", If(text, ""))
                cmd.ExecuteNonQuery()
            End Using
        End If
    End Sub

    ''' <summary>
    ''' The column's value as T, or the default when the reader has no such column or it is NULL.
    ''' </summary>
    Public Function SafeItem(Of T)(reader As IDataRecord, column As String, [default] As T) As T
        For i = 0 To reader.FieldCount - 1
            If String.Equals(reader.GetName(i), column, StringComparison.OrdinalIgnoreCase) Then
                If reader.IsDBNull(i) Then Return [default]
                Return CType(Conversions.ChangeType(reader.GetValue(i), GetType(T)), T)
            End If
        Next
        Return [default]
    End Function

    ''' <summary>
    ''' Opens the connection within the time allowed. On failure errorText holds the reason, or is
    ''' empty when the time ran out.
    ''' </summary>
    Public Function QuickOpen(conn As SqlConnection, timeoutMs As Integer, ByRef errorText As String) As Boolean
        errorText = ""
        Dim opening = Task.Run(Sub() conn.Open())
        Try
            If Not opening.Wait(timeoutMs) Then Return False
            Return True
        Catch ex As AggregateException
            errorText = ex.InnerException.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' ExecuteReader, tried again after delayMs up to retries times while the server reports an error.
    ''' </summary>
    <Extension>
    Public Function ExecuteReaderRetry(cmd As SqlCommand, retries As Integer, delayMs As Integer) As SqlDataReader
        For attempt = 1 To retries
            Try
                Return cmd.ExecuteReader
            Catch ex As SqlException When attempt < retries
                Threading.Thread.Sleep(delayMs)
            End Try
        Next
        Return cmd.ExecuteReader
    End Function

End Module
