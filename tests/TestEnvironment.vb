Imports System.Data.SqlClient
Imports System.IO
Imports System.Net
Imports System.Net.Sockets

''' <summary>
''' What the tests share: the programs' folder, the SQL Server stand-in that .ci/run starts, and free ports.
''' </summary>
Friend Module TestEnvironment

    Friend ReadOnly Folder As String = Path.GetDirectoryName(New Uri(GetType(TestEnvironment).Assembly.CodeBase).LocalPath)
    ''' <summary>
    ''' The XML axis finds every add element at any depth; the one keyed Port gives the port, and
    ''' First throws when none has that key.
    ''' </summary>
    Friend ReadOnly SqlPort As String = XDocument.Load(Path.Combine(Folder, "SqlServerStandIn.exe.config"))...<add>.First(Function(a) a.@key = "Port").@value
    Friend ReadOnly ConnStr As String = $"Data Source=127.0.0.1,{SqlPort};Initial Catalog=MyriadLogging;User ID=GaldeLio;Password=GaldeLio"

    Friend Function Execute(sql As String, ParamArray values() As Object) As Object
        Return ExecuteOn(ConnStr, sql, values)
    End Function

    Friend Function ExecuteOn(connStr As String, sql As String, ParamArray values() As Object) As Object
        Using conn As New SqlConnection(connStr), cmd As New SqlCommand(sql, conn)
            conn.Open()
            For i = 0 To values.Length - 1
                cmd.Parameters.AddWithValue("@p" & i, values(i))
            Next
            Return cmd.ExecuteScalar
        End Using
    End Function

    ''' <summary>
    ''' Port 0 lets the system choose an unused port; it is read and then released, so the caller
    ''' binds it itself.
    ''' </summary>
    Friend Function FreePort() As Integer
        Dim listener As New TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        FreePort = CType(listener.LocalEndpoint, IPEndPoint).Port
        listener.Stop()
    End Function

End Module
