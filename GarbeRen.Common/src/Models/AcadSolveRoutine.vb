Namespace Models

    ''' <summary>
    ''' A routine run around an AutoCAD solve. Trigger and Action are stored in garberen.xml as
    ''' the enums' numbers.
    ''' </summary>
    Public Class AcadSolveRoutine

        Public Enum SolveRoutineTrigger
            PreSolve = 0
            PostSolve = 1
            PreProject = 2
            PostProject = 3
        End Enum

        Public Enum SolveRoutineAction
            AutoCadCommand = 0
            AutoCAD = 1
            RunCmd = 2
        End Enum

        Public Property Trigger As SolveRoutineTrigger
        Public Property Action As SolveRoutineAction
        Public Property ActionString As String
        Public Property ExecutePostMirror As Boolean
        Public Property Rule As String
        Public Property IsEnabled As Boolean
        Public Property GUID As String

    End Class

End Namespace
