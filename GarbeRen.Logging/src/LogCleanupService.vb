Imports Microsoft.Extensions.Configuration
Imports System.IO

''' <summary>
''' Service class for performing log file cleanup operations.
''' </summary>
Public Class LogCleanupService

    ''' <summary>
    ''' Used when the retention setting is missing, unparsable, zero or negative.
    ''' </summary>
    Public Const DefaultLogRetentionPeriod As Integer = 30
    Public ReadOnly _logRetentionPeriod As Integer
    Public ReadOnly _logDirectory As String


    ''' <summary>
    ''' Initializes a new instance of the <see cref="LogCleanupService"/> class.
    ''' </summary>
    ''' <param name="configuration">The configuration containing log settings.</param>
    Public Sub New(ByVal configuration As IConfiguration)
        Dim logRetentionPeriodString As String = configuration("Logging:FileLogging:LogRetentionPeriod")
        Dim logFilePath As String = configuration("Logging:FileLogging:LogFilePath")
        Dim logRetentionPeriod As Integer

        If Integer.TryParse(logRetentionPeriodString, logRetentionPeriod) AndAlso logRetentionPeriod > 0 Then
            _logRetentionPeriod = logRetentionPeriod
        Else
            _logRetentionPeriod = DefaultLogRetentionPeriod
        End If

        ' Reads the same LogFilePath key as the file sink, so cleanup scans the sink's folder. A
        ' missing path gives Nothing here, and Directory.Exists returns False for Nothing, so
        ' cleanup then does nothing.
        _logDirectory = Path.GetDirectoryName(logFilePath)

    End Sub
    ''' <summary>
    '''  Performs log file cleanup by deleting log files older than the retention period.
    '''  </summary>
    Public Sub PerformLogCleanup()
        ' If the log directory does not exist, return cause there is nothing to clean up
        If Not Directory.Exists(_logDirectory) Then
            Return
        End If

        ' Example: with a retention of 30, a run at noon on the 31st deletes files last written
        ' before noon on the 1st.
        Dim StartDate As Date = DateTime.Now.AddDays(-_logRetentionPeriod)

        Dim logFiles As String() = Directory.GetFiles(_logDirectory, "*.log")

        For Each logFile As String In logFiles
            ' A failure on one file is logged and the loop moves on to the next file. The warning
            ' goes through LogService._logger, which Initialize sets before it calls cleanup.
            Try
                Dim fileInfo As New FileInfo(logFile)
                If fileInfo.LastWriteTime < StartDate Then
                    fileInfo.Delete()
                End If
            Catch ex As Exception
                LogService._logger.LogWarning(($"Error deleting log file: {logFile} | {ex.Message} | StackTrace: {ex.StackTrace}"))
            End Try
        Next

    End Sub

End Class
