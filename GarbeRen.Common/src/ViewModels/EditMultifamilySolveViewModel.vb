' Opens an existing multifamily solve for editing by rebuilding the base wizard's tabs from stored
' data. The constructor validates the data, switches to edit mode, suppresses the new-project
' prompt and sets the shared metric flag. It then builds a general tab, one tab per unit and a
' review tab, filling each from the stored values. Failed option loads, missing files and remotely
' solved data are collected into WarningMessage as newline-joined text, which HasWarning tests.
Option Explicit On
Option Infer On

Imports System.Text
Imports System.Windows
Imports GarbeRen.Common.Models
Imports GarbeRen.Common.Views

Namespace ViewModels

    Public Class EditMultifamilySolveViewModel
        Inherits MultifamilySolveViewModel

        Private ReadOnly _solveData As MultiFamilySolveData

        Public Shared ReadOnly WarningMessageProperty As DependencyProperty =
            DependencyProperty.Register(
                "WarningMessage", GetType(String), GetType(EditMultifamilySolveViewModel),
                New PropertyMetadata(String.Empty))

        Public Property WarningMessage As String
            Get
                Return GetValue(WarningMessageProperty)
            End Get
            Set(ByVal value As String)
                SetValue(WarningMessageProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' This read-only property raises no change notification of its own, so bindings see it
        ''' only when they re-read it. It is True when WarningMessage is neither Nothing nor empty.
        ''' </summary>
        Public ReadOnly Property HasWarning As Boolean
            Get
                Return Not String.IsNullOrEmpty(WarningMessage)
            End Get
        End Property

        ''' <summary>
        ''' Original solve data before user opens the edit.
        ''' </summary>
        Public ReadOnly Property OriginalSolveData As MultiFamilySolveData
            Get
                Return _solveData
            End Get
        End Property

        Public Sub New(
            ByVal checkIsMetric As Func(Of String, Boolean),
            ByVal closeAction As Action(Of Boolean),
            ByVal resizeAction As Action(Of WindowSize),
            ByVal solveData As MultiFamilySolveData,
            Optional ByVal msgBoxService As IMessageBoxService = Nothing)
            MyBase.New(checkIsMetric, closeAction, resizeAction, msgBoxService)
            If solveData Is Nothing Then Throw New ArgumentNullException("solveData")
            ' A solve with a missing or empty Units list is rejected here rather than producing a
            ' wizard with only the general and review tabs.
            If solveData.Units Is Nothing OrElse solveData.Units.Count = 0 Then Throw New ArgumentException("Stored solve data contains no units.", "solveData")

            _solveData = solveData
            IsEditMode = True

            ' Bypass the New Project prompt (set before tabs are built).
            ShowPrompt = False

            ' The shared flag takes the stored solve's unit system before any tab is built, so
            ' anything reading MultifamilySolveSettings.Instance during tab creation already sees
            ' it.
            MultifamilySolveSettings.Instance.IsMetricUnitForMultifamilySolve = solveData.IsMetric

            ' Tabs are built before the warning summary, so option-load failures from
            ' PopulateUnitTab appear first in WarningMessage, followed by the missing-file block
            ' and the remote note.
            BuildTabsFromSolveData()
            BuildWarningMessage()
        End Sub

        Private Sub BuildTabsFromSolveData()
            NumberOfUnits = _solveData.Units.Count.ToString()
            ShowTabs = True

            ' After clearing, the layout below is the whole list: index 0 is the general tab,
            ' indexes 1 to N are the units and N+1 is the review tab.
            Tabs.Clear()

            Dim generalTab As New TabViewModel() With {.Header = textHeaderGeneralTab, .Content = CreateGeneralTabContent()}
            Tabs.Add(generalTab)

            ' All unit contents are created before any population happens. Tabs(i) relies on the
            ' general tab sitting at index 0, so unit i lands at index i. For example, 3 units
            ' give Unit 1 to Unit 3 at indexes 1 to 3 and the review tab at index 4.
            For i As Integer = 1 To _solveData.Units.Count
                Dim unitTab As New TabViewModel() With {.Header = $"Unit {i}", .Content = CreateUnitTabContent(i)}
                Tabs.Add(unitTab)
            Next

            PopulateGeneralTab(generalTab)

            For i As Integer = 1 To _solveData.Units.Count
                PopulateUnitTab(Tabs(i), _solveData.Units(i - 1))
            Next

            Dim reviewSubmitTab As New TabViewModel() With {.Header = textReviewAndSubmitTab, .Content = CreateReviewSubmitTabContent()}
            Tabs.Add(reviewSubmitTab)

            SelectedTab = generalTab
        End Sub

        Private Sub PopulateGeneralTab(ByVal generalTab As TabViewModel)
            ' If the content or its DataContext is not of the expected type, the method returns
            ' quietly and the tab keeps its default values.
            Dim content = TryCast(generalTab.Content, GeneralTabContent)
            If content Is Nothing Then Return

            Dim vm = TryCast(content.DataContext, GeneralTabViewModel)
            If vm Is Nothing Then Return

            MultiFamilyMappingTools.PopulateGeneralTabFromData(vm, _solveData)
        End Sub

        Private Sub PopulateUnitTab(ByVal unitTab As TabViewModel, ByVal unitData As MultiFamilyUnitData)
            Dim content = TryCast(unitTab.Content, UnitTabContent)
            If content Is Nothing Then Return

            Dim vm = TryCast(content.DataContext, UnitTabViewModel)
            If vm Is Nothing Then Return

            MultiFamilyMappingTools.PopulateUnitTabFromData(vm, unitData)

            ' Units that reuse a previously solved project skip option loading entirely, so their
            ' SelectedOptionCodes are never applied.
            If vm.IsUsePreviouslySolvedProject Then Return

            ' Option loading is also skipped when the source file is blank or does not exist. A
            ' missing file is reported separately by BuildWarningMessage.
            If String.IsNullOrWhiteSpace(vm.SourceFile) OrElse Not IO.File.Exists(vm.SourceFile) Then Return

            ' An exception from loading or restoring options becomes a warning for that tab
            ' instead of aborting the edit, and only the tab header and source path are reported.
            Try
                vm.UpdateSelOptsControl()
                MultiFamilyMappingTools.RestoreOptionSelections(vm.SelOptsControl, unitData.SelectedOptionCodes)
            Catch ex As Exception
                AppendWarning($"Could not load options for {unitTab.Header} from '{vm.SourceFile}'.")
            End Try
        End Sub

        Private Sub BuildWarningMessage()
            Dim missing As New List(Of String)()

            ' Blank paths count as unset and are not reported; only non-blank paths that do not
            ' exist are listed.
            If Not String.IsNullOrWhiteSpace(_solveData.AssemblyTemplate) AndAlso Not IO.File.Exists(_solveData.AssemblyTemplate) Then
                missing.Add($"Assembly template: {_solveData.AssemblyTemplate}")
            End If

            For i As Integer = 0 To _solveData.Units.Count - 1
                Dim unitData = _solveData.Units(i)
                ' Labels are 1-based to match the tab headers.
                Dim label = $"Unit {i + 1}"
                If Not String.IsNullOrWhiteSpace(unitData.ProjectFile) AndAlso Not IO.File.Exists(unitData.ProjectFile) Then
                    missing.Add($"{label} project file: {unitData.ProjectFile}")
                End If
                If Not String.IsNullOrWhiteSpace(unitData.SourceFile) AndAlso Not IO.File.Exists(unitData.SourceFile) Then
                    missing.Add($"{label} source file: {unitData.SourceFile}")
                End If
            Next

            ' All missing files go into one warning: a heading line, then one indented entry per
            ' file. TrimEnd drops the final newline so AppendWarning's separator does not leave a
            ' blank line.
            If missing.Count > 0 Then
                Dim sb As New StringBuilder()
                sb.AppendLine("These files could not be found and need re-selecting before solving:")
                For Each entry In missing
                    sb.AppendLine($"  - {entry}")
                Next
                AppendWarning(sb.ToString().TrimEnd())
            End If

            ' The comparison ignores case, so "remote" also triggers the note, and a Nothing
            ' SolveOrigin simply fails it.
            If String.Equals(_solveData.SolveOrigin, "Remote", StringComparison.OrdinalIgnoreCase) Then
                AppendWarning("This strip drawing was solved on GarbeRen Remote; option selections may be incomplete.")
            End If
        End Sub

        ''' <summary>
        ''' Empty messages are ignored, and the others are joined with a newline so the first one
        ''' has no leading separator. For example, appending "A" and then "B" gives "A", a newline,
        ''' then "B", and each append sets the dependency property again.
        ''' </summary>
        Private Sub AppendWarning(ByVal message As String)
            If String.IsNullOrEmpty(message) Then Return
            If String.IsNullOrEmpty(WarningMessage) Then
                WarningMessage = message
            Else
                WarningMessage &= Environment.NewLine & message
            End If
        End Sub

    End Class

End Namespace
