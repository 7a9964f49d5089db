Imports System.IO
Imports System.Security.Cryptography
Imports System.Threading
Imports GarbeRen.Logging.EncryptionDecryptionUsingSymmetricKey
Imports Microsoft.Extensions.Configuration
Imports Microsoft.Extensions.Logging
Imports Xunit

Public Class LoggingTests

    ' The shipped appsettings.json, loaded as the add-ins load theirs; extra keys are set in memory as they set the log path.
    Private Shared Function LoadSettings(Optional extra As Dictionary(Of String, String) = Nothing) As IConfigurationRoot
        ' Loads appsettings.json from the test output folder as required and not reloaded on
        ' change, so a missing file fails the test at once.
        Dim config = New ConfigurationBuilder().SetBasePath(AppDomain.CurrentDomain.BaseDirectory).AddJsonFile("appsettings.json", False, False).Build()
        If extra IsNot Nothing Then
            For Each kv In extra
                ' Setting a key through the root's indexer overrides the JSON value for that key,
                ' as a log path set at run time would.
                config(kv.Key) = kv.Value
            Next
        End If
        Return config
    End Function

    Private Shared Function NewTempDir() As String
        ' A fresh GUID-named folder under temp keeps each test's files apart from other runs.
        Dim dir As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString())
        Directory.CreateDirectory(dir)
        Return dir
    End Function

    ' Keeps what the underlying logger receives.
    Private Class CaptureLogger
        Implements ILogger(Of LoggingTests)
        ''' <summary>
        ''' Each logged call appends one "Level: message" line, so tests compare exact text in call
        ''' order.
        ''' </summary>
        Public ReadOnly Lines As New List(Of String)

        Public Sub Log(Of TState)(logLevel As LogLevel, eventId As EventId, state As TState, exception As Exception, formatter As Func(Of TState, Exception, String)) Implements ILogger.Log
            Lines.Add($"{logLevel}: {formatter(state, exception)}")
        End Sub

        Public Function IsEnabled(logLevel As LogLevel) As Boolean Implements ILogger.IsEnabled
            ' Every level counts as enabled here, so any filtering the tests see comes from
            ' ApplicationLogger.
            Return True
        End Function

        Public Function BeginScope(Of TState)(state As TState) As IDisposable Implements ILogger.BeginScope
            ' Scopes are not recorded.
            Return Nothing
        End Function
    End Class

    <Fact>
    Public Sub Initialize_WithPlainSettings_WritesTheFileLog()
        Dim dir As String = NewTempDir()
        Dim config = LoadSettings(New Dictionary(Of String, String) From {
            {"Logging:FileLogging:LogFilePath", Path.Combine(dir, "LSA-1.0.log")}})

        ' Sets up the shared logger from this configuration, so its file sink writes into the temp
        ' folder.
        LogService.Initialize(config, "GarbeRen", "GarbeRen.Acad", "1.0", "AutoCAD Architecture", "25.0")
        ' The dictionary's pairs are expected after the message as "Properties: key=value".
        LogService._logger.LogInformation("Plugin loaded", New Dictionary(Of String, String) From {{"Drawing", "Lot12.dwg"}})

        ' The file sink writes in the background and flushes every two seconds.
        Dim text As String = ""
        ' Polls every 250 ms for up to 15 seconds, rereading each .log file, because the
        ' background sink may not have flushed yet.
        Dim deadline As Date = Date.Now.AddSeconds(15)
        Do While Not text.Contains("Plugin loaded") AndAlso Date.Now < deadline
            Thread.Sleep(250)
            For Each f In Directory.GetFiles(dir, "*.log")
                ' FileShare.ReadWrite lets the file be read while the sink still holds it open for
                ' writing.
                Using reader As New StreamReader(New FileStream(f, FileMode.Open, FileAccess.Read, FileShare.ReadWrite))
                    text = reader.ReadToEnd()
                End Using
            Next
        Loop

        ' One line checks the level tag, the source category, the message and the properties
        ' together.
        Assert.Contains("[INF] [GarbeRen.Logging.LogService] Plugin loaded | Properties: Drawing=Lot12.dwg", text)
    End Sub

    <Fact>
    Public Sub ApplicationLogger_RoutesByTheLocalFileLevelSection()
        Dim capture As New CaptureLogger()
        ' With the shipped settings, the LocalFileLevel section decides which levels reach the
        ' captured logger.
        Dim logger As New ApplicationLogger(Of LoggingTests)(capture, Nothing, New Dictionary(Of String, String), LoadSettings())

        logger.LogInformation("written")
        logger.LogDebug("debug is false in LocalFileLevel")
        logger.LogError("failed", New InvalidOperationException("boom"))

        ' Debug is dropped, and the error line carries the exception message with an empty stack
        ' trace, because the exception was created but never thrown.
        Assert.Equal({"Information: written", "Error: failed. Error Details: boom | StackTrace: "}, capture.Lines)
    End Sub

    <Fact>
    Public Sub ApplicationLogger_WithoutLevelSections_LogsNothingAndDoesNotThrow()
        Dim capture As New CaptureLogger()
        ' An empty configuration has no level sections at all.
        Dim config = New ConfigurationBuilder().Build()
        Dim logger As New ApplicationLogger(Of LoggingTests)(capture, Nothing, New Dictionary(Of String, String), config)

        logger.LogInformation("info")
        logger.LogDebug("debug")
        logger.LogError("failed", New InvalidOperationException("boom"))

        ' Without level sections no level is let through, and none of the calls throws.
        Assert.Empty(capture.Lines)
    End Sub

    <Theory>
    <InlineData("10", True)>
    <InlineData("not a number", False)>
    Public Sub PerformLogCleanup_DeletesLogsOlderThanTheRetention(retention As String, twentyDayLogDeleted As Boolean)
        Dim dir As String = NewTempDir()
        ' Two older logs, the current log and a non-log file; their ages come only from the
        ' last-write times set below.
        Dim oldLog As String = Path.Combine(dir, "LSA-1.0-20240101.log")
        Dim ancientLog As String = Path.Combine(dir, "LSA-1.0-20230101.log")
        Dim newLog As String = Path.Combine(dir, "LSA-1.0.log")
        Dim otherFile As String = Path.Combine(dir, "notes.txt")
        For Each f In {oldLog, ancientLog, newLog, otherFile}
            File.WriteAllText(f, "x")
        Next
        File.SetLastWriteTime(oldLog, Date.Now.AddDays(-20))
        File.SetLastWriteTime(ancientLog, Date.Now.AddDays(-40))
        File.SetLastWriteTime(otherFile, Date.Now.AddDays(-40))
        Dim config = LoadSettings(New Dictionary(Of String, String) From {
            {"Logging:FileLogging:LogFilePath", newLog}, {"Logging:FileLogging:LogRetentionPeriod", retention}})

        ' With a retention of 10, the 20-day log is deleted; with a setting that isn't a number,
        ' the 30-day fallback keeps it, while the 40-day log goes either way.
        Call New LogCleanupService(config).PerformLogCleanup()

        ' A bad setting falls back to 30 days.
        Assert.Equal(Not twentyDayLogDeleted, File.Exists(oldLog))
        Assert.False(File.Exists(ancientLog))
        ' The current log was just written, so it falls inside any retention.
        Assert.True(File.Exists(newLog))
        ' The 40-day-old notes.txt stays, so files that aren't logs are left alone.
        Assert.True(File.Exists(otherFile))
        Directory.Delete(dir, True)
    End Sub

    <Fact>
    Public Sub ConnectionString_RoundTripsThroughAes_AndAShortKeyIsRefused()
        Const key As String = "0123456789abcdef0123456789abcdef"
        Const plain As String = "InstrumentationKey=00000000-0000-0000-0000-000000000000;IngestionEndpoint=http://127.0.0.1/"

        ' The encrypted text must differ from the input and decrypt back to it with the same key.
        Dim cipher As String = ConnectionStringSecurity.EncryptString(key, plain)

        Assert.NotEqual(plain, cipher)
        Assert.Equal(plain, ConnectionStringSecurity.DecryptString(key, cipher))
        ' Decrypting with a key of another length fails with a CryptographicException or a
        ' subclass of it.
        Assert.ThrowsAny(Of CryptographicException)(Function() ConnectionStringSecurity.DecryptString("short key", cipher))
    End Sub
End Class
