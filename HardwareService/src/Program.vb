Imports System.Configuration
Imports System.IO
Imports System.Net
Imports System.ServiceModel
Imports System.ServiceProcess
Imports System.Threading
Imports GaldeLio.HardwareServiceCore5

''' <summary>
''' The hardware service: runs the devices of its settings file (HardwareServer.Instance) and serves them to the
''' recorders and the UI over net.tcp. It runs as a Windows service, or as a console program with /CONSOLE (Mono
''' never counts as interactive) until Ctrl+C.
''' </summary>
Module Program

    Private mHost As ServiceHost

    Function Main(args As String()) As Integer
        If Environment.UserInteractive OrElse args.Any(Function(a) a.Equals("/CONSOLE", StringComparison.OrdinalIgnoreCase)) Then
            Dim stopped As New ManualResetEvent(False)
            AddHandler Console.CancelKeyPress, Sub(sender, e)
                                                    e.Cancel = True
                                                    stopped.Set()
                                                End Sub
            StartServer(args)
            stopped.WaitOne()
            StopServer()
        Else
            ServiceBase.Run(New HardwareWindowsService)
        End If
        Return 0
    End Function

    Friend Sub StartServer(args As String())
        Dim address = Setting(args, "ADDRESS", "Address", "127.0.0.1")
        Dim port = CInt(Setting(args, "PORT", "Port", CStr(ServerInfo.DefaultPort)))
        Dim devicesFile = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, Setting(args, "DEVICES", "DevicesFile", "BrHardCoreDevices.xml"))

        HardwareServer.Instance.Start(devicesFile, New ServerInfo(0, Dns.GetHostName, "", port))
        mHost = New ServiceHost(GetType(HardwareService))
        mHost.AddServiceEndpoint(GetType(IHardwareService), HardwareService.CreateBinding, HardwareService.ServiceUri(address, port))
        mHost.Open()
        Console.WriteLine("Hardware service on {0}, devices from {1}", HardwareService.ServiceUri(address, port), devicesFile)
    End Sub

    Friend Sub StopServer()
        HardwareServer.Instance.Stop()
        Try
            mHost.Close()
        Catch ex As Exception
            mHost.Abort()
        End Try
    End Sub

    ''' <summary>
    ''' A command-line switch /NAME=value, else the appSetting, else the default.
    ''' </summary>
    Private Function Setting(args As String(), switchName As String, key As String, defaultValue As String) As String
        For Each arg In args
            If arg.StartsWith("/" & switchName & "=", StringComparison.OrdinalIgnoreCase) Then Return arg.Substring(switchName.Length + 2).Trim(""""c)
        Next
        Return If(ConfigurationManager.AppSettings(key), defaultValue)
    End Function

End Module

Public Class HardwareWindowsService
    Inherits ServiceBase

    Public Sub New()
        ServiceName = "BrHardCoreService5"
    End Sub

    Protected Overrides Sub OnStart(args As String())
        StartServer(args)
    End Sub

    Protected Overrides Sub OnStop()
        StopServer()
    End Sub

End Class
