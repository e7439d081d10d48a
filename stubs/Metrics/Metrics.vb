' Stands in for the telemetry library (GaldeLio.Common5.Metrics), which was not shipped and whose service
' can't be reached here. It writes each tracked event, with its properties and metrics, to the program's
' debug log. Tracking is on unless the environment variable GALDELIO_METRICS is "0" (Settings).

Namespace GaldeLio.Common5

    Public Class Metrics

        Private ReadOnly mEnabled As Boolean

        ''' <summary>
        ''' Events are written only when enabled.
        ''' </summary>
        Public Sub New(enabled As Boolean)
            mEnabled = enabled
        End Sub

        Public Sub TrackEvent(name As String, Optional properties As IDictionary(Of String, String) = Nothing, Optional metrics As IDictionary(Of String, Double) = Nothing)
            If Not mEnabled OrElse Not Settings.Enabled Then Exit Sub
            Dim values = If(properties, New Dictionary(Of String, String)).Select(Function(p) $"{p.Key}={p.Value}").
                Concat(If(metrics, New Dictionary(Of String, Double)).Select(Function(m) $"{m.Key}={m.Value.ToString(Globalization.CultureInfo.InvariantCulture)}"))
            ___BRDebug.Append($"Metrics event {name}: {String.Join(", ", values)}")
        End Sub

        ''' <summary>
        ''' Whether events are tracked at all, as the settings said when last reloaded.
        ''' </summary>
        Public NotInheritable Class Settings

            Public Shared Property Enabled As Boolean = True

            Public Shared Sub ReloadSettings()
                Enabled = Environment.GetEnvironmentVariable("GALDELIO_METRICS") <> "0"
            End Sub

        End Class

    End Class

End Namespace
