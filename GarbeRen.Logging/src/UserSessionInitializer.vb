Imports Microsoft.ApplicationInsights.Channel
Imports Microsoft.ApplicationInsights.Extensibility

''' <summary>
''' Initializes the user session for telemetry.
''' </summary>
Public Class UserSessionInitializer
    Implements ITelemetryInitializer

    ''' <summary>
    ''' Shared, so every telemetry item in the process carries the same session id. The id is
    ''' created on the first item and kept for the life of the process.
    ''' </summary>
    Public Shared _sessionId As String

    ''' <summary>
    ''' Initializes the telemetry with the user session information.
    ''' </summary>
    ''' <param name="telemetry">The telemetry item to initialize.</param>
    Public Sub Initialize(telemetry As ITelemetry) Implements ITelemetryInitializer.Initialize
        If _sessionId Is Nothing Then
            System.Threading.Interlocked.CompareExchange(Of String)(_sessionId, Guid.NewGuid().ToString(), Nothing)
        End If
        telemetry.Context.Session.Id = _sessionId
    End Sub
End Class
