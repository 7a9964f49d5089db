' Holds one unit's settings for a multifamily solve summary: input and project files, job and
' output fields, publish and export flags, client details and selected option groups. The per-unit
' flags and strings are stored as given. The Resolved members and their inherited flags are never
' set by this class and keep their defaults until a caller assigns them. OutputFormats and
' ExportFormats build display text on each read from the individual flags through
' MultifamilyFormatText.
Option Explicit On
Option Infer On

Namespace Models

    Public Class MultifamilySummaryUnit
        Public Property UnitNumber As Integer
        Public Property UnitTitle As String
        Public Property SourceFile As String
        Public Property ProjectFile As String
        Public Property IsMirrorProject As Boolean
        Public Property IsUsePreviouslySolvedProject As Boolean
        Public Property IsSolveRoutines As Boolean
        Public Property ExportFBX As Boolean
        Public Property ExportIFC As Boolean
        Public Property ExportXray As Boolean
        Public Property IsDWF As Boolean
        Public Property IsDWFx As Boolean
        Public Property IsPDF As Boolean
        Public Property IsUploadToCloud As Boolean
        Public Property JobLocation As String
        Public Property JobName As String
        Public Property OutputLocation As String
        Public Property OutputName As String
        Public Property IsOutPutLocationCustom As Boolean
        Public Property IsOutPutNameCustom As Boolean
        Public Property IsUseGeneralSettingsForPublishSection As Boolean
        Public Property IsUseGeneralSettingsForJobSection As Boolean
        Public Property ClientName As String
        Public Property ProjectAddress As String
        Public Property Subdivision As String
        Public Property LotNumber As String
        ''' <summary>
        ''' Both offsets are kept as text, and nothing in this class parses or checks them.
        ''' </summary>
        Public Property FrontBackUnitOffset As String
        Public Property VerticalUnitOffset As String
        Public Property SelectedOptGroups As List(Of String)
        Public Property SelectedOptPackageGroups As List(Of String)

        ' Resolved per-unit values.
        Public Property ResolvedOutputName As String
        Public Property ResolvedOutputLocation As String
        Public Property IsOutputNameInherited As Boolean
        Public Property IsOutputLocationInherited As Boolean
        Public Property ResolvedOutputFormats As String
        Public Property IsOutputFormatsInherited As Boolean

        ''' <summary>
        ''' Both selection lists start empty so callers can add to them without a null check, while
        ''' the other reference properties start as Nothing.
        ''' </summary>
        Public Sub New()
            SelectedOptGroups = New List(Of String)()
            SelectedOptPackageGroups = New List(Of String)()
        End Sub

        ' Composite properties computed from existing individual fields.
        Public ReadOnly Property OutputFormats As String
            Get
                ' This text is recomputed on every read from the three publish flags, so it never
                ' lags behind them, but the class raises no change notification when they change.
                Return MultifamilyFormatText.PublishFormats(IsDWF, IsDWFx, IsPDF)
            End Get
        End Property

        Public ReadOnly Property ExportFormats As String
            Get
                ' The export text follows the same pattern and also takes IsUploadToCloud
                ' alongside the three export switches.
                Return MultifamilyFormatText.ExportFormats(ExportFBX, ExportIFC, ExportXray, IsUploadToCloud)
            End Get
        End Property
    End Class

End Namespace
