' Holds process-wide multifamily solve settings; Instance always returns one shared object created
' with the type, whose metric flag starts False, though the public constructor lets other
' instances exist.
Option Explicit On
Option Infer On

Public Class MultifamilySolveSettings

    Private Shared _instance As New MultifamilySolveSettings()

    Public Sub New()
        IsMetricUnitForMultifamilySolve = False
    End Sub

    Public Shared ReadOnly Property Instance As MultifamilySolveSettings
        Get
            Return _instance
        End Get
    End Property

    Public Property IsMetricUnitForMultifamilySolve As Boolean
End Class
