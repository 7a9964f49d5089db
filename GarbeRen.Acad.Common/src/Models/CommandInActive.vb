Namespace Models
''' <summary>
''' Command names used as flags; only PolyPreview makes IsCommandAvailable consult the preview.
''' </summary>
Public Enum CommandInActive
    PolyPreview
    None
    GarbeRenSettings
End Enum
End Namespace
