Imports Microsoft.Extensions.Logging
Imports Microsoft.ApplicationInsights
Imports Microsoft.ApplicationInsights.DataContracts
Imports Microsoft.Extensions.Configuration

''' <summary>
''' Represents a logger that combines Microsoft.Extensions.Logging.ILogger and Application Insights telemetry logging.
''' </summary>
''' <typeparam name="T">The type of the logger category.</typeparam>
Public Class ApplicationLogger(Of T)
    Implements ILogger(Of T)
    ''' <summary>
    ''' The underlying logger instance.
    ''' </summary>
    Private ReadOnly _logger As ILogger(Of T)
    ''' <summary>
    ''' The Application Insights telemetry client for logging.
    ''' </summary>
    Private ReadOnly _telemetryClient As TelemetryClient
    ''' <summary>
    ''' The custom dimensions to enrich telemetry.
    ''' </summary>
    Private ReadOnly _customDimensions As Dictionary(Of String, String)
    ''' <summary>
    ''' The local file log level configuration.
    ''' </summary>
    Private ReadOnly _localFileLogLevelConfig As Dictionary(Of String, Boolean)
    ''' <summary>
    ''' The Application Insights log level configuration.
    ''' </summary>
    Private ReadOnly _applicationInsightsLogLevelConfig As Dictionary(Of String, Boolean)
    ''' <summary>
    ''' Enumerates the available log levels.
    ''' </summary>
    Public Enum LogLevelEnum
        ''' <summary>
        ''' Only the member names matter. ToString() gives the configuration keys, so settings must
        ''' say "Err", not "Error". Declaration order is not severity order, and no values are
        ''' compared.
        ''' </summary>
        Debug
        Information
        Warning
        Err
        Critical
        Trace
    End Enum
    ''' <summary>
    ''' Initializes a new instance of the <see cref="ApplicationLogger{T}"/> class.
    ''' </summary>
    ''' <param name="logger">The underlying logger instance.</param>
    ''' <param name="telemetryClient">The telemetry client instance for logging.</param>
    ''' <param name="customDimensions">The custom dimensions to enrich telemetry.</param>
    ''' <param name="configuration">The configuration containing the log level settings.</param>
    Public Sub New(logger As ILogger(Of T), telemetryClient As TelemetryClient, customDimensions As Dictionary(Of String, String), configuration As IConfiguration)
        ' The logger and the telemetry client may be Nothing, as with the fallback built in
        ' LogService. Every method checks them before use.
        Me._logger = logger
        Me._telemetryClient = telemetryClient
        Me._customDimensions = customDimensions

        ' Read the log level configuration from appsettings.json
        Me._localFileLogLevelConfig = If(configuration.GetSection("Logging:LocalFileLevel").Get(Of Dictionary(Of String, Boolean))(), New Dictionary(Of String, Boolean)())
        ' Each section maps a level name to a Boolean, e.g. "Information": true. A key being
        ' present admits the level. Its value decides whether that destination receives it.
        Me._applicationInsightsLogLevelConfig = If(configuration.GetSection("Logging:ApplicationInsightsLevel").Get(Of Dictionary(Of String, Boolean))(), New Dictionary(Of String, Boolean)())

    End Sub

    ''' <summary>
    ''' Logs a message with the specified log level.
    ''' </summary>
    ''' <typeparam name="TState">The type of the state object.</typeparam>
    ''' <param name="logLevel">The severity level of the log message.</param>
    ''' <param name="eventId">The ID of the event associated with the log message.</param>
    ''' <param name="state">The message state object.</param>
    ''' <param name="exception">The exception associated with the log message.</param>
    ''' <param name="formatter">The function to format the log message.</param>
    Public Sub Log(Of TState)(logLevel As LogLevel, eventId As EventId, state As TState, exception As Exception, formatter As Func(Of TState, Exception, String)) Implements ILogger.Log

        ' Log to the underlying logger
        If Me._logger IsNot Nothing Then
            ' The standard ILogger path ignores both level sections and never sends telemetry. All
            ' filtering is left to the underlying logger.
            Me._logger.Log(Of TState)(logLevel, eventId, state, exception, formatter)
        End If

    End Sub


    ''' <summary>
    ''' Checks if the specified log level is enabled for logging.
    ''' </summary>
    ''' <param name="logLevel">The severity level of the log message.</param>
    ''' <returns>True if the log level is enabled; otherwise, false.</returns>
    Public Function IsEnabled(logLevel As LogLevel) As Boolean Implements ILogger.IsEnabled
        ' Check if the underlying logger has the specified log level enabled
        If Me._logger IsNot Nothing Then
            ' Reflects only the underlying logger, not the level sections that the Log* helpers
            ' use.
            Return Me._logger.IsEnabled(logLevel)
        End If

        Return False ' Log level not enabled
    End Function
    ''' <summary>
    ''' Begins a scope for grouping log messages.
    ''' </summary>
    ''' <typeparam name="TState">The type of the state object.</typeparam>
    ''' <param name="state">The state object.</param>
    ''' <returns>An IDisposable object representing the scope.</returns>
    Public Function BeginScope(Of TState)(state As TState) As IDisposable Implements ILogger.BeginScope
        If Me._logger IsNot Nothing Then
            Return Me._logger.BeginScope(state)
        End If

        ' Callers get Nothing when there is no underlying logger.
        Return Nothing
    End Function


    ''' <summary>
    ''' Logs an event with the specified name and properties using the telemetry client.
    ''' </summary>
    ''' <param name="eventName">The name of the event.</param>
    ''' <param name="properties">The custom properties associated with the event.</param>
    Public Sub LogEvent(eventName As String, Optional properties As Dictionary(Of String, String) = Nothing)
        ' Log the event in Application Insights
        If Me._telemetryClient IsNot Nothing Then
            ' Events bypass the level sections entirely. They are dropped when no telemetry client
            ' exists.
            Me._telemetryClient.TrackEvent(eventName, Me.CombineProperties(properties), Nothing)
        End If
    End Sub
    ''' <summary>
    ''' Logs an informational message with the specified properties.
    ''' </summary>
    ''' <param name="message">The log message to log.</param>
    ''' <param name="properties">The custom properties associated with the log message.</param>
    Public Sub LogInformation(message As String, Optional properties As Dictionary(Of String, String) = Nothing)
        ' Check if the log level is enabled before logging
        If Not Me.IsLogLevelEnabled(LogLevelEnum.Information) Then
            ' Past this point both sections are known to hold this level's key, so the indexer
            ' lookups below cannot miss.
            Return
        End If
        ' Log to Application Insights if enabled in appsettings.json
        If Me._telemetryClient IsNot Nothing AndAlso Me._applicationInsightsLogLevelConfig(LogLevelEnum.Information.ToString()) Then
            Me._telemetryClient.TrackTrace(message, SeverityLevel.Information, Me.CombineProperties(properties))
        End If

        ' Log to the underlying logger if enabled in appsettings.json
        If Me._logger IsNot Nothing AndAlso Me._localFileLogLevelConfig(LogLevelEnum.Information.ToString()) Then
            ' The file line gets properties appended as text, e.g. "Saved | Properties: Id=5,
            ' Count=2". Telemetry receives them as separate properties instead.
            If properties IsNot Nothing AndAlso properties.Any() Then
                Dim propertiesString = String.Join(", ", properties.Select(Function(kv) $"{kv.Key}={kv.Value}"))
                Me._logger.LogInformation($"{message} | Properties: {propertiesString}")
            Else
                Me._logger.LogInformation(message)
            End If

        End If
    End Sub
    ''' <summary>
    ''' Logs a warning message with the specified properties.
    ''' </summary>
    ''' <param name="message">The log message to log.</param>
    ''' <param name="properties">The custom properties associated with the log message.</param>
    Public Sub LogWarning(message As String, Optional properties As Dictionary(Of String, String) = Nothing)
        ' Check if the log level is enabled before logging
        If Not Me.IsLogLevelEnabled(LogLevelEnum.Warning) Then
            ' Past this point both sections hold the Warning key, so the lookups below cannot
            ' miss.
            Return
        End If
        ' Log to Application Insights if enabled in appsettings.json
        If Me._telemetryClient IsNot Nothing AndAlso Me._applicationInsightsLogLevelConfig(LogLevelEnum.Warning.ToString()) Then
            Me._telemetryClient.TrackTrace(message, SeverityLevel.Warning, Me.CombineProperties(properties))
        End If

        ' Log to the underlying logger if enabled in appsettings.json
        If Me._logger IsNot Nothing AndAlso Me._localFileLogLevelConfig(LogLevelEnum.Warning.ToString()) Then
            If properties IsNot Nothing AndAlso properties.Any() Then
                Dim propertiesString = String.Join(", ", properties.Select(Function(kv) $"{kv.Key}={kv.Value}"))
                Me._logger.LogWarning($"{message} | Properties: {propertiesString}")
            Else
                Me._logger.LogWarning(message)
            End If

        End If
    End Sub
    ''' <summary>
    ''' Logs an error message with the specified exception.
    ''' </summary>
    ''' <param name="message">The log message to log.</param>
    ''' <param name="ex">The exception associated with the log message.</param>
    Public Sub LogError(message As String, ex As Exception)
        ' Check if the log level is enabled before logging
        If Not Me.IsLogLevelEnabled(LogLevelEnum.Err) Then
            Return
        End If

        ' Log to Application Insights if enabled in appsettings.json
        If Me._telemetryClient IsNot Nothing AndAlso Me._applicationInsightsLogLevelConfig(LogLevelEnum.Err.ToString()) Then
            ' ex must not be Nothing, because both destinations read its Message and StackTrace.
            ' The From initializer uses Add, so these two keys must never appear among the custom
            ' dimensions. The dimensions built in LogService do not use them. Unlike the other
            ' levels, caller properties are not accepted.
            Me._telemetryClient.TrackTrace(message, SeverityLevel.Error, New Dictionary(Of String, String)(Me._customDimensions) From {
                {"ErrorMessage", ex.Message},
                {"StackTrace", ex.StackTrace}
            })
        End If

        ' Log to the underlying logger if enabled in appsettings.json
        If Me._logger IsNot Nothing AndAlso Me._localFileLogLevelConfig(LogLevelEnum.Err.ToString()) Then
            ' ex is also passed as the exception argument, so the provider gets the full exception
            ' alongside the text.
            Me._logger.LogError(ex, $"{message}. Error Details: {ex.Message} | StackTrace: {ex.StackTrace}")
        End If
    End Sub
    ''' <summary>
    ''' Logs a critical error message with the specified exception.
    ''' </summary>
    ''' <param name="message">The log message to log.</param>
    ''' <param name="ex">The exception associated with the log message.</param>
    Public Sub LogCritical(message As String, ex As Exception)
        ' Check if the log level is enabled before logging
        If Not Me.IsLogLevelEnabled(LogLevelEnum.Critical) Then
            Return
        End If

        ' Log to Application Insights if enabled in appsettings.json
        If Me._telemetryClient IsNot Nothing AndAlso Me._applicationInsightsLogLevelConfig(LogLevelEnum.Critical.ToString()) Then
            ' Same shape as LogError, with the same rules for ex and the two added keys, sent as
            ' SeverityLevel.Critical.
            Me._telemetryClient.TrackTrace(message, SeverityLevel.Critical, New Dictionary(Of String, String)(Me._customDimensions) From {
                {"ErrorMessage", ex.Message},
                {"StackTrace", ex.StackTrace}
            })
        End If

        ' Log to the underlying logger if enabled in appsettings.json
        If Me._logger IsNot Nothing AndAlso Me._localFileLogLevelConfig(LogLevelEnum.Critical.ToString()) Then
            Me._logger.LogCritical(ex, $"{message}. Error Details: {ex.Message} | StackTrace: {ex.StackTrace}")
        End If
    End Sub
    ''' <summary>
    ''' Logs a debug message with the specified properties.
    ''' </summary>
    ''' <param name="message">The log message to log.</param>
    ''' <param name="properties">The custom properties associated with the log message.</param>
    Public Sub LogDebug(message As String, Optional properties As Dictionary(Of String, String) = Nothing)
        ' Check if the log level is enabled before logging
        If Not Me.IsLogLevelEnabled(LogLevelEnum.Debug) Then
            Return
        End If

        ' Debug and Trace both reach Application Insights as SeverityLevel.Verbose. The local file
        ' still tells them apart through LogLevel.
        Me.LogWithSeverity(LogLevel.Debug, message, SeverityLevel.Verbose, properties)
    End Sub
    ''' <summary>
    ''' Logs a trace message with the specified properties.
    ''' </summary>
    ''' <param name="message">The log message to log.</param>
    ''' <param name="properties">The custom properties associated with the log message.</param>
    Public Sub LogTrace(message As String, Optional properties As Dictionary(Of String, String) = Nothing)
        ' Check if the log level is enabled before logging
        If Not Me.IsLogLevelEnabled(LogLevelEnum.Trace) Then
            Return
        End If

        Me.LogWithSeverity(LogLevel.Trace, message, SeverityLevel.Verbose, properties)
    End Sub
    ''' <summary>
    ''' Logs a message with the specified log level, message, and severity level.
    ''' </summary>
    ''' <param name="logLevel">The log level of the message.</param>
    ''' <param name="message">The log message to log.</param>
    ''' <param name="severityLevel">The severity level of the log message.</param>
    ''' <param name="properties">The custom properties associated with the log message.</param>
    Private Sub LogWithSeverity(logLevel As LogLevel, message As String, severityLevel As SeverityLevel, Optional properties As Dictionary(Of String, String) = Nothing)
        ' Check if the log level is enabled before logging
        Dim isLocalFileLogLevelEnabled As Boolean
        Dim isApplicationInsightsLogLevelEnabled As Boolean

        ' Only Debug and Trace have entries here. Any other level returns without logging, so
        ' other levels must use their own methods.
        Select Case logLevel
            Case LogLevel.Debug
                isLocalFileLogLevelEnabled = Me._localFileLogLevelConfig(LogLevelEnum.Debug.ToString())
                isApplicationInsightsLogLevelEnabled = Me._applicationInsightsLogLevelConfig(LogLevelEnum.Debug.ToString())
            Case LogLevel.Trace
                isLocalFileLogLevelEnabled = Me._localFileLogLevelConfig(LogLevelEnum.Trace.ToString())
                isApplicationInsightsLogLevelEnabled = Me._applicationInsightsLogLevelConfig(LogLevelEnum.Trace.ToString())
            Case Else
                Return
        End Select

        ' Log to Application Insights if enabled in appsettings.json
        If Me._telemetryClient IsNot Nothing AndAlso isApplicationInsightsLogLevelEnabled Then
            Me._telemetryClient.TrackTrace(message, severityLevel, Me.CombineProperties(properties))
        End If

        ' Log to the underlying logger if enabled in appsettings.json
        If Me._logger IsNot Nothing AndAlso isLocalFileLogLevelEnabled Then
            If properties IsNot Nothing AndAlso properties.Any() Then
                Dim propertiesString = String.Join(", ", properties.Select(Function(kv) $"{kv.Key}={kv.Value}"))
                Me._logger.Log(logLevel, $"{message} | Properties: {propertiesString}")
            Else
                Me._logger.Log(logLevel, message)
            End If
        End If
    End Sub
    ''' <summary>
    ''' Combines custom dimensions with additional properties.
    ''' </summary>
    ''' <param name="properties">The additional properties to combine.</param>
    ''' <returns>Combined dictionary of properties.</returns>
    Private Function CombineProperties(properties As Dictionary(Of String, String)) As Dictionary(Of String, String)
        ' Combine custom dimensions with additional properties
        Dim combinedProperties As New Dictionary(Of String, String)(Me._customDimensions)
        If properties IsNot Nothing Then
            For Each prop As KeyValuePair(Of String, String) In properties
                ' Indexer assignment lets a caller key replace a dimension with the same name,
                ' where Add would throw. Example: dimensions {HostName=A} and properties
                ' {HostName=B, Id=5} give {..., HostName=B, Id=5}.
                combinedProperties(prop.Key) = prop.Value
            Next
        End If
        ' A new dictionary is built on each call, so the shared custom dimensions are never
        ' modified.
        Return combinedProperties
    End Function
    ''' <summary>
    ''' Checks if the specified log level is enabled for logging.
    ''' </summary>
    ''' <param name="level">The log level to check.</param>
    ''' <returns>True if the log level is enabled; otherwise, false.</returns>
    Private Function IsLogLevelEnabled(level As LogLevelEnum) As Boolean
        ' A level is logged only when its name appears in both sections, whatever the values.
        ' Example: LocalFileLevel {Information: true} with ApplicationInsightsLevel {Information:
        ' false} writes to the file only. If Information is dropped from ApplicationInsightsLevel,
        ' nothing is written anywhere.
        Return Me._localFileLogLevelConfig.ContainsKey(level.ToString()) AndAlso Me._applicationInsightsLogLevelConfig.ContainsKey(level.ToString())
    End Function
End Class
