Namespace Models
''' <summary>
''' Command names used as flags; PolyPreview is the only member.
''' </summary>
Public Enum CommandInActive
    PolyPreview
End Enum
End Namespace
