' Stands in for the telemetry client GaldeLio.Common5.Metrics: each tracked event is written to the debug log
' instead of being sent. Tracking is on unless the environment variable GALDELIO_METRICS is "0".

''' <summary>
''' Tracks named events with their properties and measures.
''' </summary>
Public Class Metrics

    Private ReadOnly mEnabled As Boolean

    Public Sub New(enabled As Boolean)
        mEnabled = enabled
    End Sub

    Public Sub TrackEvent(name As String, Optional properties As Dictionary(Of String, String) = Nothing, Optional metrics As Dictionary(Of String, Double) = Nothing)
        If Not mEnabled OrElse Not Settings.Enabled Then Exit Sub
        Dim values = If(properties, New Dictionary(Of String, String)).Select(Function(p) $"{p.Key}={p.Value}").
            Concat(If(metrics, New Dictionary(Of String, Double)).Select(Function(m) $"{m.Key}={m.Value}"))
        ___BRDebug.Append($"Metric {name} {String.Join(", ", values)}")
    End Sub

    Public NotInheritable Class Settings

        Public Shared Property Enabled As Boolean = True

        Public Shared Sub ReloadSettings()
            Enabled = Environment.GetEnvironmentVariable("GALDELIO_METRICS") <> "0"
        End Sub

    End Class

End Class
