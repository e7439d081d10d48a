''' <summary>
''' The service's telemetry.
''' </summary>
Public NotInheritable Class TrackingClass

    Public Shared ReadOnly AppMetrics As New Common5.Metrics(True)

End Class
