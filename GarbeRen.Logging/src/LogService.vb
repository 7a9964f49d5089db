Imports Microsoft.ApplicationInsights
Imports Microsoft.ApplicationInsights.Extensibility
Imports Microsoft.Extensions.Configuration
Imports Microsoft.Extensions.Logging
Imports GarbeRen.Logging.EncryptionDecryptionUsingSymmetricKey

''' <summary>
''' Service class for logging messages using different providers.
''' </summary>
Public Class LogService

    ''' <summary>
    ''' The logging factory used to create loggers.
    ''' </summary>
    Private Shared _loggerFactory As ILoggerFactory
    ''' <summary>
    ''' The telemetry client used to submit custom telemetry data.
    ''' </summary>
    Public Shared _telemetryClient As TelemetryClient
    ''' <summary>
    ''' The instance of the Application Logger used for logging.
    ''' </summary>
    Public Shared _logger As ApplicationLogger(Of LogService)
    ''' <summary>
    ''' The dictionary containing custom dimensions for telemetry.
    ''' </summary>
    Private Shared _customDimensions As Dictionary(Of String, String)


    ''' <summary>
    ''' Initializes the logging service with the specified configuration and custom dimensions.
    ''' </summary>
    ''' <param name="configuration">The configuration containing log settings.</param>
    ''' <param name="companyName">The name of the company.</param>
    ''' <param name="applicationName">The name of the application.</param>
    ''' <param name="applicationVersion">The version of the application.</param>
    ''' <param name="hostName">The name of the host.</param>
    ''' <param name="hostVersion">The version of the host.</param>
    Public Shared Sub Initialize(configuration As IConfiguration, companyName As String, applicationName As String, applicationVersion As String, hostName As String, hostVersion As String)
        Try
            ' Dimensions and the telemetry client must be assigned before CreateLogger runs,
            ' because each ApplicationLogger takes both at construction. Reassigning them later
            ' does not reach loggers that already exist.
            _customDimensions = New Dictionary(Of String, String) From {
            {"CompanyName", companyName},
            {"ApplicationName", applicationName},
            {"ApplicationVersion", applicationVersion},
            {"HostName", hostName},
            {"HostVersion", hostVersion}
            }
            'Create Default Set of Telemetry Configuration
            Dim appInsightsConfig = TelemetryConfiguration.CreateDefault()
            ' Retrieve the connection string and instrumentation key from the configuration
            Dim connectionString As String = configuration.GetSection("Logging:ApplicationInsights:ConnectionString").Value
            ' This setting is the AES key used to decrypt the stored connection string.
            Dim instrumentationKey As String = configuration.GetSection("Logging:ApplicationInsights:Key").Value

            ' Telemetry is set up only when both settings are present. Otherwise no client is
            ' created here, and loggers skip Application Insights.
            If Not String.IsNullOrEmpty(connectionString) AndAlso Not String.IsNullOrEmpty(instrumentationKey) Then
                'Decrypting Connection String
                connectionString = ConnectionStringSecurity.DecryptString(instrumentationKey, connectionString)

                appInsightsConfig.ConnectionString = connectionString
                appInsightsConfig.TelemetryInitializers.Add(New UserSessionInitializer())

                ' Create the TelemetryClient for Application Insights
                _telemetryClient = New TelemetryClient(appInsightsConfig)
            End If

            ' Create the LoggerFactory for Serilog-based logging
            _loggerFactory = CreateLoggerFactory(configuration)

            ' Get the logger instance with custom dimensions
            _logger = CreateLogger(Of LogService)(configuration)

            ' Perform log cleanup
            Dim cleanupService As New LogCleanupService(configuration)
            ' Runs after _logger is assigned, because cleanup reports delete failures through it.
            cleanupService.PerformLogCleanup()
        Catch ex As Exception
            Console.WriteLine(($"Error Initializing Logger Providers: {ex.Message}"))
            ' The fallback has no underlying logger, so only Application Insights output remains.
            ' That output exists only if the client was created before the failure.
            _logger = New ApplicationLogger(Of LogService)(Nothing, _telemetryClient, _customDimensions, configuration)
        End Try
    End Sub
    ''' <summary>
    ''' Creates a logger factory with Serilog-based logging providers.
    ''' </summary>
    ''' <param name="configuration">The configuration containing log settings.</param>
    ''' <returns>The logger factory instance.</returns>
    Private Shared Function CreateLoggerFactory(configuration As IConfiguration) As ILoggerFactory
        ' LoggerFactory.Create runs this delegate straight away. A missing or non-boolean
        ' Logging:Debug:Enabled makes Boolean.Parse throw into the catch in Initialize, which
        ' leaves only the fallback logger.
        Return LoggerFactory.Create(Sub(builder)

                                        ' Enable debug logging if configured
                                        If Boolean.Parse(configuration.GetSection("Logging:Debug:Enabled").Value) Then
                                            builder.AddDebug()
                                        End If

                                        ' Get the log file path from the configuration
                                        Dim filePath As String = configuration.GetSection("Logging:FileLogging:LogFilePath").Value

                                        ' Enable file logging if configured
                                        If Not String.IsNullOrEmpty(filePath) Then
                                            ' The sink accepts Trace and above, with no level
                                            ' overrides and plain-text output. It allows
                                            ' 1073741824 bytes per file (1024^3, 1 GiB) and keeps
                                            ' at most 31 files. Filtering by level happens in
                                            ' ApplicationLogger, not here.
                                            builder.AddFile(filePath,
                                                    LogLevel.Trace,
                                                    Nothing,
                                                    False,
                                                    1073741824,
                                                    31,
                                                    "{Timestamp:yyyy-MM-dd HH:mm:ss} [{Level:u3}] [{SourceContext:l}] {Message}{NewLine}")
                                        End If


                                    End Sub)
    End Function
    ''' <summary>
    ''' Creates a logger instance for the specified type with custom dimensions.
    ''' </summary>
    ''' <typeparam name="T">The type for which the logger is created.</typeparam>
    ''' <returns>The logger instance.</returns>
    Public Shared Function CreateLogger(Of T)(ByVal configuration As IConfiguration) As ApplicationLogger(Of T)
        ' Requires Initialize to have assigned _loggerFactory. It is Nothing before that, and also
        ' when Initialize failed before that step.
        Dim logger As ILogger(Of T) = _loggerFactory.CreateLogger(Of T)()
        Return New ApplicationLogger(Of T)(logger, _telemetryClient, _customDimensions, configuration)
    End Function

End Class
