' Part of the stand-in for the maker's shared library GaldeLio.Common6: app telemetry to a
' monitoring service. A plain stand-in: it sends nothing, and only traces what it is given.

''' <summary>Telemetry of one application: start-up and named events with their figures.</summary>
Public Class Metrics

    Public Class InitMetricsParams
        Public Sub New(connectionString As String, errorReportingKey As String, trackUnhandledExceptions As Boolean)
        End Sub
    End Class

    Private ReadOnly _application As Object
    Private _started As Date?

    Public Sub New(application As Object, isDevelopment As Boolean)
        _application = application
    End Sub

    Public Shared Sub SetRaygunUserId(name As String)
        Append2(DebugMode.Verbose, $"Metrics: user {name}")
    End Sub

    Public Sub InitializeApplication(params As InitMetricsParams)
        _started = Date.UtcNow
        Append2(DebugMode.Verbose, $"Metrics: {_application?.GetType().Name} initialised")
    End Sub

    Public Sub ApplicationStartupFinished()
        Append2(DebugMode.Verbose, $"Metrics: start-up finished after {(Date.UtcNow - _started.GetValueOrDefault(Date.UtcNow)).TotalSeconds:0.0} s")
    End Sub

    Public Sub TrackEvent(name As String, Optional properties As IDictionary(Of String, String) = Nothing, Optional metrics As IDictionary(Of String, Double) = Nothing)
        Dim parts = If(properties, New Dictionary(Of String, String)).Select(Function(p) $"{p.Key}={p.Value}").
            Concat(If(metrics, New Dictionary(Of String, Double)).Select(Function(m) $"{m.Key}={m.Value}"))
        Append2(DebugMode.Verbose, $"Metrics: {name} {String.Join(", ", parts)}")
    End Sub
End Class
