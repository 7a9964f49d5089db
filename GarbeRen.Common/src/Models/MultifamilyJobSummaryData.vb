' Describes one multifamily job for display. Plain settable properties hold the job's identity,
' paths and option flags, and an observable unit collection lets bound views see units added or
' removed. The two read-only format properties store nothing: every get rebuilds their text from
' the current flags through MultifamilyFormatText, so they never drift from those flags. The class
' itself raises no property-change events.
Imports System.Collections.ObjectModel

Namespace Models
Public Class MultifamilyJobSummaryData
    Public Property JobName As String
    Public Property CreatedBy As String
    Public Property DateCreated As String
    Public Property IsRevitJob As Boolean
    Public Property NotifyEmailAddress As String
    Public Property IsJobPriorityHigh As Boolean
    Public Property AssemblyTemplate As String
    Public Property IsAutoAssemble As Boolean

    Public Property JobLocation As String
    Public Property OutputLocation As String
    Public Property OutputName As String
    Public Property IsOutPutLocationCustom As Boolean
    Public Property IsOutPutNameCustom As Boolean
    Public Property ResolvedOutputName As String
    Public Property ResolvedOutputLocation As String

    Public Property ExecuteRoutines As Boolean

    Public Property ExportFBX As Boolean
    Public Property ExportIFC As Boolean
    Public Property ExportXray As Boolean
    Public Property CloudModel As Boolean

    Public Property IsDWF As Boolean
    Public Property IsDWFx As Boolean
    Public Property IsPDF As Boolean

    ''' <summary>
    ''' ObservableCollection raises events when items are added or removed; assigning a whole new
    ''' collection through the setter raises none.
    ''' </summary>
    Public Property Units As New ObservableCollection(Of MultifamilySummaryUnit)

    Public ReadOnly Property OutputFormats As String
        Get
            ' Example: IsDWF and IsPDF True with IsDWFx False gives "DWF, PDF".
            Return MultifamilyFormatText.PublishFormats(IsDWF, IsDWFx, IsPDF)
        End Get
    End Property

    Public ReadOnly Property ExportFormats As String
        Get
            ' All four arguments are Boolean, so swapping their order would still compile but show
            ' the wrong labels; ExportXray appears as "Connect".
            Return MultifamilyFormatText.ExportFormats(ExportFBX, ExportIFC, ExportXray, CloudModel)
        End Get
    End Property

End Class
End Namespace
