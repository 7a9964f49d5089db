' Holds the settings for one multi-family unit job as plain auto-properties with no logic: file
' paths, unit offsets, solve and export flags, publish and job options, client details and
' selected option and package codes. Every string starts empty and each list starts as a new empty
' list, so a fresh instance has no Nothing values until a caller assigns one.
Namespace Models
Public Class MultiFamilyUnitData
    Public Property UnitTitle As String = String.Empty
    Public Property ProjectFile As String = String.Empty
    Public Property SourceFile As String = String.Empty
    ''' <summary>
    ''' Both offsets are stored as text, so any parsing or number check is left to the callers.
    ''' </summary>
    Public Property VerticalUnitOffset As String = String.Empty
    Public Property FrontBackUnitOffset As String = String.Empty

    Public Property IsUsePreviouslySolvedProject As Boolean = False

    Public Property IsMirrorProject As Boolean = False
    Public Property IsSolveRoutines As Boolean = False
    Public Property IsUploadToCloud As Boolean = False
    Public Property IsFBX As Boolean = False
    Public Property IsIFC As Boolean = False
    Public Property IsConnect As Boolean = False
    ''' <summary>
    ''' This flag and IsUseGeneralSettingsForJobSection are the only Booleans that default to True.
    ''' </summary>
    Public Property IsUseGeneralSettingsForPublishSection As Boolean = True

    Public Property JobLocation As String = String.Empty
    Public Property JobName As String = String.Empty
    Public Property OutputLocation As String = String.Empty
    Public Property OutputName As String = String.Empty

    Public Property IsOutPutLocationCustom As Boolean = False
    Public Property IsOutPutNameCustom As Boolean = False
    Public Property EmailRecipient As String = String.Empty

    Public Property IsDWF As Boolean = False
    Public Property IsDWFx As Boolean = False
    Public Property IsPDF As Boolean = False
    Public Property IsSolveOnLspRemote As Boolean = False
    Public Property IsJobPriorityHigh As Boolean = False
    Public Property IsUseGeneralSettingsForJobSection As Boolean = True

    Public Property ClientName As String = String.Empty
    Public Property ProjectAddress As String = String.Empty
    Public Property Subdivision As String = String.Empty
    Public Property LotNumber As String = String.Empty

    ''' <summary>
    ''' The class does not check or remove duplicate codes.
    ''' </summary>
    Public Property SelectedOptionCodes As New List(Of String)
    Public Property SelectedPackageCodes As New List(Of String)
    Public Property SolvedUnitPath As String = String.Empty

End Class
End Namespace
