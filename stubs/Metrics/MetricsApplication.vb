' Stands in for the telemetry library (GaldeLio.Common5.Metrics): the tracking of a program's start, which
' the user interface uses. The start and the end of the start-up are written to the debug log as events,
' with the program's name.

Namespace GaldeLio.Common5

    Partial Public Class Metrics

        Private mApplicationName As String = ""

        ''' <summary>
        ''' The key and ID name the program to the telemetry service, which is not reached here.
        ''' </summary>
        Public Sub InitializeApplication(appKey As String, appId As String, appName As String)
            mApplicationName = appName
            TrackEvent("applicationStarted", New Dictionary(Of String, String) From {{"application", appName}})
        End Sub

        Public Sub ApplicationStartupFinished()
            TrackEvent("applicationStartupFinished", New Dictionary(Of String, String) From {{"application", mApplicationName}})
        End Sub

    End Class

End Namespace
