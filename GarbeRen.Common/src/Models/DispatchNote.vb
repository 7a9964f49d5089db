Imports System.Collections.ObjectModel
Imports System.IO

Namespace Models

    ''' <summary>
    ''' One queued job as read from a garberen.dispatch.note.*.xml file by DispatchTools. The
    ''' properties are those DispatchNoteMapper copies to and from 005's DispatchNoteDto.
    ''' </summary>
    Public Class DispatchNote

        Public Property JobId As String
        Public Property JobName As String
        Public Property JobNumber As String
        Public Property JobType As JobType
        Public Property JobPriority As JobPriority
        Public Property Source As JobSource
        Public Property IsRevitJob As Boolean

        Public Property DispatchNoteFile As FileInfo
        Public Property JobDirectory As DirectoryInfo
        Public Property JobFile As FileInfo
        Public Property JobOptionsFile As FileInfo
        Public Property JobDetailsFile As FileInfo
        Public Property GarbeRenFile As FileInfo

        Public Property ExportFBX As Boolean
        Public Property ExportIFC As Boolean
        Public Property ExportXray As Boolean
        Public Property ExportPDF As Boolean
        Public Property CloudModel As Boolean
        Public Property MirrorPlan As Boolean
        Public Property CollectDetails As Boolean
        Public Property ExecuteRoutines As Boolean

        Public Property NotifyEmailAddress As String
        Public Property PullLocation As String
        Public Property CreatedBy As String
        Public Property DateCreated As String
        Public Property NumFailed As Integer

        ' Both collections start empty: the mapper calls Any on them.
        Public Property FailureMessages As New ObservableCollection(Of FailureMessage)
        Public Property SolveItems As New ObservableCollection(Of SolveItem)

    End Class

End Namespace
