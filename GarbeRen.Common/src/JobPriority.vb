''' <summary>
''' Job priority levels: High is 1, Low is 2 and Normal is 3, so numeric order does not follow
''' urgency.
''' </summary>
Public Enum JobPriority
    High = 1
    Low = 2
    Normal = 3
End Enum
