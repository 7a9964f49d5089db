Namespace Models

    ''' <summary>
    ''' One failure recorded for a job or a copy. The constructor takes the stack trace first, then
    ''' the message, as FailureMessageMapper calls it.
    ''' </summary>
    Public Class FailureMessage

        Public Property StackTrace As String
        Public Property Message As String

        Public Sub New(stackTrace As String, message As String)
            Me.StackTrace = stackTrace
            Me.Message = message
        End Sub

    End Class

End Namespace
