Imports System.ServiceProcess

''' <summary>
''' The recorder service (MLRecorderService5): it runs the Runtime from start to stop. Under the service
''' manager it is a service; with /CONSOLE, or when started by a user, it runs as a console program until
''' Ctrl+C.
''' </summary>
Public Class RecorderService
    Inherits ServiceBase

    ''' <summary>
    ''' The custom command the user interface sends once a licence has been entered: the logs are
    ''' loaded again.
    ''' </summary>
    Public Const ReloadLogsCommand As Integer = 128

    Private mRuntime As Runtime

    Public Sub New()
        ServiceName = "GaldeLio Myriad Logging v5 Recorder"
    End Sub

    Public Shared Function Main(args() As String) As Integer
        BRDebug.InitDebug("", args.ToList)
        Dim service As New RecorderService
        If Not Environment.UserInteractive AndAlso Not args.Any(Function(a) a.ToUpper = "/CONSOLE") Then
            ServiceBase.Run(service)
            Return 0
        End If

        Dim stopRequested As New Threading.ManualResetEvent(False)
        AddHandler Console.CancelKeyPress, Sub(sender, e)
                                               e.Cancel = True
                                               stopRequested.Set()
                                           End Sub
        Try
            service.OnStart(args)
        Catch ex As Exception
            Console.WriteLine(ex.Message)
            Return 1
        End Try
        Console.WriteLine(service.ServiceName & " is running; Ctrl+C stops it.")
        stopRequested.WaitOne()
        service.OnStop()
        Return 0
    End Function

    ''' <summary>
    ''' Fails when the registry holds no SQL settings.
    ''' </summary>
    Protected Overrides Sub OnStart(args() As String)
        BRDebug.EnterMethod()
        mRuntime = New Runtime
        If Not mRuntime.Start() Then
            mRuntime.Dispose()
            mRuntime = Nothing
            BRDebug.ExitMethod()
            Throw New InvalidOperationException("The registry holds no SQL settings for the service.")
        End If
        BRDebug.ExitMethod()
    End Sub

    Protected Overrides Sub OnStop()
        BRDebug.EnterMethod()
        If mRuntime IsNot Nothing Then
            mRuntime.Stop(True)
            mRuntime.Terminate()
            mRuntime.Dispose()
            mRuntime = Nothing
        End If
        BRDebug.ExitMethod()
    End Sub

    Protected Overrides Sub OnCustomCommand(command As Integer)
        If command = ReloadLogsCommand Then mRuntime?.LoadOrUpdateLogs()
    End Sub

End Class
