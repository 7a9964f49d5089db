Namespace Models

    Partial Public Class AcadSolveRoutine

        Public Sub New()
        End Sub

        ''' <summary>
        ''' A routine with all its fields, as the AutoCAD side's editors copy one.
        ''' </summary>
        Public Sub New(trigger As SolveRoutineTrigger, action As SolveRoutineAction, actionString As String,
                       executePostMirror As Boolean, rule As String, isEnabled As Boolean, guid As String)
            Me.Trigger = trigger
            Me.Action = action
            Me.ActionString = actionString
            Me.ExecutePostMirror = executePostMirror
            Me.Rule = rule
            Me.IsEnabled = isEnabled
            Me.GUID = guid
        End Sub

    End Class

End Namespace
