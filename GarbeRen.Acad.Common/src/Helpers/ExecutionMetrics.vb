' Accumulates total elapsed milliseconds and a run count, and derives their average. ToString
' reports all three.
Imports System.ComponentModel
Imports Microsoft.Extensions.Logging

Namespace Helpers
    Public Class ExecutionMetrics
        Public Property TotalExecutionTime As Long = 0 ' Total execution time in milliseconds
        Public Property ExecutionCount As Integer = 0   ' Number of executions

        Public Sub RecordExecution(ByVal elapsedMs As Long)
            TotalExecutionTime += elapsedMs
            ExecutionCount += 1
        End Sub

        Public ReadOnly Property AverageExecutionTime As Double
            Get
                ' Zero runs give 0 instead of dividing by zero. For example, 250 ms over 4 runs
                ' gives 62.5.
                Return If(ExecutionCount = 0, 0, TotalExecutionTime / ExecutionCount)
            End Get
        End Property

        Public Sub Reset()
            TotalExecutionTime = 0
            ExecutionCount = 0
        End Sub

        Public Overrides Function ToString() As String
            ' The average is formatted with two decimals, for example "Avg: 62.50 ms".
            Return $"Total: {TotalExecutionTime} ms | Count: {ExecutionCount} | Avg: {AverageExecutionTime:F2} ms"
        End Function

    End Class
End Namespace
