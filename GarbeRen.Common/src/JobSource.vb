''' <summary>
''' Records a job's origin: GarbeRen as 1, Pipeline as 2.
''' </summary>
Public Enum JobSource
    GarbeRen = 1
    Pipeline = 2
End Enum
