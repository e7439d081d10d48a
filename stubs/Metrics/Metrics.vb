' Stands in for the telemetry library (GaldeLio.Common5.Metrics), which was not shipped and whose service
' can't be reached here. It writes each tracked event, with its properties and metrics, to the program's
' debug log. Its one setting: the environment variable GALDELIO_METRICS=0 turns the writing off.

Namespace GaldeLio.Common5

    Public Class Metrics

        Private ReadOnly mEnabled As Boolean
        Private mApplicationName As String = ""

        ''' <summary>
        ''' The tracking settings of the program.
        ''' </summary>
        Public Shared ReadOnly Property Settings As New MetricsSettings

        ''' <summary>
        ''' Events are written only when enabled.
        ''' </summary>
        Public Sub New(enabled As Boolean)
            mEnabled = enabled
        End Sub

        ''' <summary>
        ''' Names the program in the events it tracks; the keys are the telemetry service's.
        ''' </summary>
        Public Sub InitializeApplication(appKey As String, appId As String, appName As String)
            mApplicationName = appName
            TrackEvent("ApplicationStarted")
        End Sub

        Public Sub ApplicationStartupFinished()
            TrackEvent("ApplicationStartupFinished")
        End Sub

        Public Sub TrackEvent(name As String, Optional properties As IDictionary(Of String, String) = Nothing, Optional metrics As IDictionary(Of String, Double) = Nothing)
            If Not mEnabled OrElse Not Settings.Enabled Then Exit Sub
            Dim values = If(properties, New Dictionary(Of String, String)).Select(Function(p) $"{p.Key}={p.Value}").
                Concat(If(metrics, New Dictionary(Of String, Double)).Select(Function(m) $"{m.Key}={m.Value.ToString(Globalization.CultureInfo.InvariantCulture)}"))
            ___BRDebug.Append($"Metrics event {mApplicationName}{If(mApplicationName = "", "", ".")}{name}: {String.Join(", ", values)}")
        End Sub

    End Class

    Public Class MetricsSettings

        Public Sub New()
            ReloadSettings()
        End Sub

        Public Property Enabled As Boolean

        Public Sub ReloadSettings()
            Enabled = Environment.GetEnvironmentVariable("GALDELIO_METRICS") <> "0"
        End Sub

    End Class

End Namespace
