Imports GarbeRen.Common.Models
Imports System.ComponentModel
Imports System.Collections.ObjectModel

Namespace ViewModels
''' <summary>
''' Turns a dispatch note into display-ready strings for a job summary. Each value is set once in
''' the constructor, with blank text shown as "None" and false flags as "No".
''' </summary>
Public Class MultifamilyJobSummaryViewModel

    Private Const NoneText As String = "None"
    Private Const NoText As String = "No"

    Public Sub New(dn As DispatchNote)
        ' The null-conditional passes Nothing when dn is Nothing, so a missing note takes the same
        ' path as an unreadable file.
        Dim data As MultifamilyJobSummaryData = DispatchTools.GetMultifamilyJobSummaryData(dn?.DispatchNoteFile)

        ' On failure the view still gets a usable state: an empty unit list, a count of "0" and
        ' placeholder text, with HasError set so ErrorMessage can be shown.
        If data Is Nothing Then
            _HasError = True
            _Units = New ObservableCollection(Of MultifamilySummaryUnit)()
            ' Falls back to the note's own flag when a note was given.
            _IsRevitJob = dn IsNot Nothing AndAlso dn.IsRevitJob
            _CreatedBy = NoneText
            _DateCreated = NoneText
            _JobName = NoneText
            _UnitCount = "0"
            _AssemblyTemplate = NoneText
            _AutoAssemble = NoText
            _OutputFolder = NoneText
            _OutputName = NoneText
            _OutputFormats = NoneText
            _ExportFormats = NoneText
            _EmailRecipient = NoneText
            _JobPriorityHigh = NoText
            Return
        End If

        _Units = data.Units
        _IsRevitJob = data.IsRevitJob
        _CreatedBy = OrNone(data.CreatedBy)
        _DateCreated = OrNone(data.DateCreated)
        _Platform = If(data.IsRevitJob, "Revit", "AutoCAD")
        _JobName = OrNone(data.JobName)
        ' The count comes from the same collection exposed as Units, so three units show as "3".
        _UnitCount = data.Units.Count.ToString()
        _AssemblyTemplate = OrNone(data.AssemblyTemplate)
        _AutoAssemble = YesNo(data.IsAutoAssemble)
        _OutputFolder = OrNone(data.ResolvedOutputLocation)
        _OutputName = OrNone(data.ResolvedOutputName)
        ' Format strings are passed through as given, unlike the other text fields.
        _OutputFormats = data.OutputFormats
        _ExportFormats = data.ExportFormats
        _EmailRecipient = OrNone(data.NotifyEmailAddress)
        _JobPriorityHigh = YesNo(data.IsJobPriorityHigh)
    End Sub

    Public ReadOnly Property CreatedBy As String
    Public ReadOnly Property DateCreated As String
    Public ReadOnly Property Platform As String
    Public ReadOnly Property JobName As String
    Public ReadOnly Property UnitCount As String
    Public ReadOnly Property AssemblyTemplate As String
    Public ReadOnly Property AutoAssemble As String
    Public ReadOnly Property OutputFolder As String
    Public ReadOnly Property OutputName As String
    Public ReadOnly Property OutputFormats As String
    Public ReadOnly Property ExportFormats As String
    Public ReadOnly Property EmailRecipient As String
    Public ReadOnly Property JobPriorityHigh As String
    Public ReadOnly Property IsRevitJob As Boolean
    Public ReadOnly Property Units As ObservableCollection(Of MultifamilySummaryUnit)


    ''' <summary>
    ''' True only when the summary data could not be obtained, and never changed after construction.
    ''' </summary>
    Public ReadOnly Property HasError As Boolean

    Public ReadOnly Property ErrorMessage As String
        Get
            Return "This job's dispatch note could not be read. It may have been moved, deleted, or modified while the monitor was open."
        End Get
    End Property

    ''' <summary>
    ''' Treats Nothing, empty and whitespace-only text alike, so "  " becomes "None".
    ''' </summary>
    Private Shared Function OrNone(value As String) As String
        If String.IsNullOrWhiteSpace(value) Then Return NoneText
        Return value
    End Function

    Private Shared Function YesNo(value As Boolean) As String
        ' Returns NoText for False so the wording matches the error-path defaults.
        If value Then Return "Yes" Else Return NoText
    End Function

End Class

End Namespace
