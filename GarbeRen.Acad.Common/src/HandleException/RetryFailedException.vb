' Exception for repeated failure that stores the attempt count and the last error and builds its
' message from both, for example "Solve failed after 3 attempts. Last error: timeout".
Namespace HandleException
    Public Class RetryFailedException
        Inherits Exception

        Public ReadOnly Property AttemptCount As Integer

        Public ReadOnly Property LastErrorMessage As String

        Public Sub New(attemptCount As Integer, lastErrorMessage As String)
            MyBase.New($"Solve failed after {attemptCount} attempts. Last error: {lastErrorMessage}")

            Me.AttemptCount = attemptCount
            Me.LastErrorMessage = lastErrorMessage
        End Sub
    End Class
End Namespace
