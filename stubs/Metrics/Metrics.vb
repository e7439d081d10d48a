' Stands in for the telemetry library (GaldeLio.Common5.Metrics), which was not shipped and whose service
' can't be reached here. It writes each tracked event, with its properties and metrics, to the program's
' debug log.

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
            If Not mEnabled Then Exit Sub
            Dim values = If(properties, New Dictionary(Of String, String)).Select(Function(p) $"{p.Key}={p.Value}").
                Concat(If(metrics, New Dictionary(Of String, Double)).Select(Function(m) $"{m.Key}={m.Value.ToString(Globalization.CultureInfo.InvariantCulture)}"))
            ___BRDebug.Append($"Metrics event {name}: {String.Join(", ", values)}")
        End Sub

    End Class

End Namespace
