' Shows the option sets stored in the current project's garberen.xml as a grouped tree, and lets
' the user add, copy, edit, delete, batch-change, create by wizard and import them. RefreshAll
' finds the file and stores its path in lspecFile. It loads OptGroups and OptSets and builds the
' OptSetsGrouped tree, using OptSetGroups as the grouping levels. Each action that changes data
' writes through GarbeRenXml or ProjectTools to lspecFile, then calls ReloadOptSets, which
' re-reads only the sets and rebuilds the same tree root. When a set's code changes, project files
' are renamed with a FindReplace pair from the old code to the new one. The XAML binds to the
' command properties, and their CanExecute functions read the selection state of OptSets or the
' tree.
Imports System.ComponentModel
Imports System.Windows.Media
Imports Autodesk.Aec.Application
Imports Autodesk.Aec.Project
Imports Autodesk.AutoCAD.ApplicationServices.Core
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.GraphicsInterface
Imports Autodesk.AutoCAD.Runtime
Imports GarbeRen.Acad.Common.Helpers
Imports GarbeRen.Common
Imports GarbeRen.Common.Models
Imports GarbeRen.Common.Views
Imports GarbeRen.Logging
Imports Microsoft.Extensions.Logging
Imports WindowsApplication = System.Windows.Forms.Application

Namespace Views
''' <summary>
''' Panel that lists the option sets from garberen.xml in the current project's folder. It is its own
''' DataContext, so the XAML binds directly to the properties and commands below.
''' </summary>
Public Class ucOptionSets

    ''' <summary>
    ''' Path of the spec file, set only by RefreshAll and left Nothing when no project is open.
    ''' ReloadOptSets and the single-set and batch actions load this path without checking it, so
    ''' they rely on a project having been open at the last refresh. OptSetWizard and the import
    ''' command check it first.
    ''' </summary>
    Public lspecFile As String

    ''' <summary>
    ''' Option groups read from the spec file. AddOptSetGroupCommand takes grouping-level names from
    ''' this list in order, and its count caps how many levels can be added. Each of the four
    ''' collections is a dependency property, so when RefreshAll or ReloadOptSets replaces a whole
    ''' collection, the bound controls update.
    ''' </summary>
    Public Shared ReadOnly OptGroupsProperty As DependencyProperty = DependencyProperty.Register("OptGroups", GetType(ObservableCollection(Of OptGroup)), GetType(ucOptionSets))
    Public Property OptGroups As ObservableCollection(Of OptGroup)
        Get
            Return GetValue(OptGroupsProperty)
        End Get
        Set(value As ObservableCollection(Of OptGroup))
            SetValue(OptGroupsProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Flat list of every option set in the file. The batch commands filter it on IsSelected.
    ''' ReloadOptSets replaces it with new instances, so references taken from an older list keep
    ''' their old values.
    ''' </summary>
    Public Shared ReadOnly OptSetsProperty As DependencyProperty = DependencyProperty.Register("OptSets", GetType(ObservableCollection(Of OptSet)), GetType(ucOptionSets))
    Public Property OptSets As ObservableCollection(Of OptSet)
        Get
            Return GetValue(OptSetsProperty)
        End Get
        Set(value As ObservableCollection(Of OptSet))
            SetValue(OptSetsProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Root node of the displayed tree. RefreshAll creates a new one. ReloadOptSets rebuilds the
    ''' children of the existing root through BuildOptSetTree rather than replacing the root. The
    ''' check-all, expand and multi-delete commands all go through this root.
    ''' </summary>
    Public Shared ReadOnly OptSetsGroupedProperty As DependencyProperty = DependencyProperty.Register("OptSetsGrouped", GetType(OptSetGroup), GetType(ucOptionSets))
    Public Property OptSetsGrouped As OptSetGroup
        Get
            Return GetValue(OptSetsGroupedProperty)
        End Get
        Set(value As OptSetGroup)
            SetValue(OptSetsGroupedProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Grouping levels the user has chosen, in the order they were added. The tree is nested by
    ''' these levels. RefreshAll empties it, while ReloadOptSets keeps it, so grouping survives
    ''' every edit but not a full refresh.
    ''' </summary>
    Public Shared ReadOnly OptSetGroupsProperty As DependencyProperty = DependencyProperty.Register("OptSetGroups", GetType(ObservableCollection(Of OptGroup)), GetType(ucOptionSets))
    Public Property OptSetGroups As ObservableCollection(Of OptGroup)
        Get
            Return GetValue(OptSetGroupsProperty)
        End Get
        Set(value As ObservableCollection(Of OptGroup))
            SetValue(OptSetGroupsProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' All four collections are replaced with empty ones first, so with no current project or no
    ''' spec file the panel shows an empty tree. lspecFile is cleared too and set again only when
    ''' a project is open.
    ''' </summary>
    Public Sub RefreshAll()
        _logger.LogInformation($"{NameOf(ucOptionSets)}.{NameOf(RefreshAll)} START")
        ' Clearing OptSetGroups here discards the user's grouping levels. The tree built below
        ' therefore has no grouping levels right after a refresh.
        OptSetGroups = New ObservableCollection(Of OptGroup)
        OptSetsGrouped = New OptSetGroup
        OptGroups = New ObservableCollection(Of OptGroup)
        OptSets = New ObservableCollection(Of OptSet)
        lspecFile = Nothing

        If ProjectBaseServices.Service.ProjectManager.HasCurrentProject Then
            ' The spec file lives in the project file's folder: "...\Proj\Proj.apj" gives
            ' "...\Proj\garberen.xml".
            Dim apj As New IO.FileInfo(ProjectBaseServices.Service.ProjectManager.CurrentProjectFileName.Path)
            lspecFile = apj.DirectoryName & "\garberen.xml"
            If IO.File.Exists(lspecFile) Then
                ' The document is parsed once and passed to both readers, so the groups and sets
                ' come from the same snapshot of the file.
                Dim lspecXml As XDocument = XDocument.Load(lspecFile)
                OptGroups = GarbeRenXml.GetOptGroups(lspecFile, Nothing, lspecXml)
                OptSets = GarbeRenXml.GetOptSets(lspecXml)

                ' The root receives the spec path before BuildOptSetTree runs, so building the
                ' tree can already see the file it came from.
                OptSetsGrouped.lspecFile = lspecFile
                OptSetsGrouped.BuildOptSetTree(OptSets.ToList, OptSetGroups.ToList, False)
            End If
        End If
        _logger.LogInformation($"{NameOf(ucOptionSets)}.{NameOf(RefreshAll)} END")
    End Sub

    ''' <summary>
    ''' Re-reads only the option sets. OptGroups and the user's OptSetGroups stay as they are, and
    ''' the existing root is rebuilt in place. Every add, copy, edit and delete path calls this
    ''' after writing, so the tree shows the file's new state. It expects lspecFile to name an
    ''' existing file.
    ''' </summary>
    Private Sub ReloadOptSets()
        _logger.LogInformation($"{NameOf(ucOptionSets)}.{NameOf(ReloadOptSets)} START")
        Dim lspecXml As XDocument = XDocument.Load(lspecFile)
        OptSets = GarbeRenXml.GetOptSets(lspecXml)
        OptSetsGrouped.BuildOptSetTree(OptSets.ToList, OptSetGroups.ToList, False)
        _logger.LogInformation($"{NameOf(ucOptionSets)}.{NameOf(ReloadOptSets)} END")
    End Sub

    Private Sub tvOptSets_MouseDoubleClick(sender As Object, e As MouseButtonEventArgs)
        _logger.LogInformation($"{NameOf(ucOptionSets)}.{NameOf(tvOptSets_MouseDoubleClick)} START")
        Try
            ' The selected tree item may be a group node or an option set. Only an OptSet opens
            ' the editor; other items are ignored.
            Dim obj As Object = CType(sender, TreeView).SelectedItem
            If TypeOf obj Is OptSet Then
                EditOptSet(obj)
            End If
        Catch Ex As Autodesk.AutoCAD.Runtime.Exception
            ' Only AutoCAD runtime exceptions are caught here. Any other exception from EditOptSet
            ' reaches the caller.
            _logger.LogWarning($"Error Details: {Ex.Message} | StackTrace: {Ex.StackTrace}")
        End Try
        _logger.LogInformation($"{NameOf(ucOptionSets)}.{NameOf(tvOptSets_MouseDoubleClick)} END")
    End Sub

    ''' <summary>
    ''' Opens the edit dialog with a blank original and a blank working copy. The dialog fills in
    ''' the working copy. Group data is read with no existing selections. After a True dialog
    ''' result, the working copy is appended to the file and the tree is rebuilt. Unlike the copy
    ''' and edit paths, this method catches every System.Exception and shows its message.
    ''' </summary>
    Private Sub AddOptSet()
        _logger.LogInformation($"{NameOf(ucOptionSets)}.{NameOf(AddOptSet)} START")
        Try
            Dim lspecXml As XDocument = XDocument.Load(lspecFile)
            Dim wnd As New EditOptSet
            wnd.lspecFile = lspecFile
            wnd.OriginalOptSet = New OptSet
            wnd.tmpOptSet = New OptSet
            wnd.OptGroups = GarbeRenXml.GetOptGroups(lspecFile, Nothing, lspecXml, True)
            ' Records the dialog's starting state. For a new set, both objects hold whatever the
            ' parameterless OptSet constructor sets.
            _logger.LogDebug($"{NameOf(AddOptSet)}", New Dictionary(Of String, String) From {
                {NameOf(lspecFile), lspecFile},
                {NameOf(wnd.OriginalOptSet) & ".Code", wnd.OriginalOptSet.Code},
                {NameOf(wnd.OriginalOptSet) & ".Name", wnd.OriginalOptSet.Name},
                {NameOf(wnd.OriginalOptSet) & ".Description", wnd.OriginalOptSet.Description},
                {NameOf(wnd.tmpOptSet) & ".Code", wnd.tmpOptSet.Code},
                {NameOf(wnd.tmpOptSet) & ".Name", wnd.tmpOptSet.Name},
                {NameOf(wnd.tmpOptSet) & ".Description", wnd.tmpOptSet.Description}
            })
            ' ShowModalWindow returns a nullable Boolean. VB treats Nothing as False here, so only
            ' an explicit True writes the file.
            If Application.ShowModalWindow(wnd) Then
                GarbeRenXml.AddOptSet(lspecFile, wnd.tmpOptSet)
                ReloadOptSets()
                Try
                Catch Ex As Autodesk.AutoCAD.Runtime.Exception
                    _logger.LogWarning($"Error Details: {Ex.Message} | StackTrace: {Ex.StackTrace}")
                End Try
            End If
        Catch ex As System.Exception
            MsgBox(ex.Message)
            _logger.LogError($"Error in {NameOf(AddOptSet)}", ex)
        End Try
        _logger.LogInformation($"{NameOf(ucOptionSets)}.{NameOf(AddOptSet)} END")
    End Sub

    ''' <summary>
    ''' The dialog starts from the source set's code, name, description and selections. Its original
    ''' is still a blank OptSet, so saving goes through GarbeRenXml.AddOptSet and creates a new
    ''' entry; the source entry is left untouched. No project files are renamed on this path.
    ''' </summary>
    Private Sub CopyOptSet(ost As OptSet)
        _logger.LogInformation($"{NameOf(ucOptionSets)}.{NameOf(CopyOptSet)} START")
        Try
            Dim lspecXml As XDocument = XDocument.Load(lspecFile)
            Dim wnd As New EditOptSet
            wnd.lspecFile = lspecFile
            wnd.OriginalOptSet = New OptSet
            wnd.tmpOptSet = New OptSet
            ' A separate OptSet instance is built, so typing in the dialog never changes the
            ' source set shown in the tree.
            Dim tmpOptSet As New OptSet(ost.Code, ost.Name)
            tmpOptSet.Description = ost.Description
            wnd.tmpOptSet = tmpOptSet
            ' Passing the source set's OptSels lets GetOptGroups prepare the group list for the
            ' copy from the options the source already uses.
            wnd.OptGroups = GarbeRenXml.GetOptGroups(lspecFile, ost.OptSels.ToList, lspecXml, True)
            _logger.LogDebug($"{NameOf(CopyOptSet)}", New Dictionary(Of String, String) From {
                {NameOf(lspecFile), lspecFile},
                {NameOf(wnd.OriginalOptSet) & ".Code", wnd.OriginalOptSet.Code},
                {NameOf(wnd.OriginalOptSet) & ".Name", wnd.OriginalOptSet.Name},
                {NameOf(wnd.OriginalOptSet) & ".Description", wnd.OriginalOptSet.Description},
                {NameOf(wnd.tmpOptSet) & ".Code", wnd.tmpOptSet.Code},
                {NameOf(wnd.tmpOptSet) & ".Name", wnd.tmpOptSet.Name},
                {NameOf(wnd.tmpOptSet) & ".Description", wnd.tmpOptSet.Description}
            })
            If Application.ShowModalWindow(wnd) Then
                GarbeRenXml.AddOptSet(lspecFile, wnd.tmpOptSet)
                ReloadOptSets()
            End If
        Catch ex As Autodesk.AutoCAD.Runtime.Exception
            MsgBox(ex.Message)
            _logger.LogError($"Error in {NameOf(CopyOptSet)}", ex)
        End Try
        _logger.LogInformation($"{NameOf(ucOptionSets)}.{NameOf(CopyOptSet)} END")
    End Sub

    ''' <summary>
    ''' The dialog's original is the live set, and its working copy is a detached instance with the
    ''' same code, name and description. On OK, the working copy replaces the original in the file.
    ''' If the code changed, the project files are then renamed to match.
    ''' </summary>
    Private Sub EditOptSet(ost As OptSet)
        _logger.LogInformation($"{NameOf(ucOptionSets)}.{NameOf(EditOptSet)} START")
        Try
            Dim lspecXml As XDocument = XDocument.Load(lspecFile)
            Dim wnd As New EditOptSet
            wnd.lspecFile = lspecFile
            ' The live instance is passed so the dialog and GarbeRenXml.EditOptSet can tell which
            ' entry in the file is being edited.
            wnd.OriginalOptSet = ost
            Dim tmpOptSet As New OptSet(ost.Code, ost.Name)
            tmpOptSet.Description = ost.Description
            wnd.tmpOptSet = tmpOptSet
            wnd.OptGroups = GarbeRenXml.GetOptGroups(lspecFile, ost.OptSels.ToList, lspecXml, True)
            _logger.LogDebug($"{NameOf(EditOptSet)}", New Dictionary(Of String, String) From {
                {NameOf(lspecFile), lspecFile},
                {NameOf(wnd.OriginalOptSet) & ".Code", wnd.OriginalOptSet.Code},
                {NameOf(wnd.OriginalOptSet) & ".Name", wnd.OriginalOptSet.Name},
                {NameOf(wnd.OriginalOptSet) & ".Description", wnd.OriginalOptSet.Description},
                {NameOf(wnd.tmpOptSet) & ".Code", wnd.tmpOptSet.Code},
                {NameOf(wnd.tmpOptSet) & ".Name", wnd.tmpOptSet.Name},
                {NameOf(wnd.tmpOptSet) & ".Description", wnd.tmpOptSet.Description}
            })
            If Application.ShowModalWindow(wnd) Then
                ' The save, reload and rename share one handler. An AutoCAD exception from any of
                ' them shows this message and is logged as a warning, and the outer catch is not
                ' reached.
                Try
                    GarbeRenXml.EditOptSet(lspecFile, ost, tmpOptSet)
                    ReloadOptSets()
                    ' ost is the instance taken before ReloadOptSets, which builds new OptSet
                    ' objects, so ost.Code still holds the old code here. For example, changing
                    ' "A01" to "A02" passes this test, and project files are renamed from "A01" to
                    ' "A02".
                    If ost.Code <> tmpOptSet.Code Then
                        Dim codeList As New List(Of FindReplace)
                        codeList.Add(New FindReplace(ost.Code, tmpOptSet.Code))
                        ProjectTools.RenameProjectFiles(codeList)
                    End If
                Catch Ex As Autodesk.AutoCAD.Runtime.Exception
                    MsgBox("The option set was saved, but the project files were not renamed: " & Ex.Message)
                    _logger.LogWarning($"Error Details: {Ex.Message} | StackTrace: {Ex.StackTrace}")
                End Try
            End If
        Catch ex As Autodesk.AutoCAD.Runtime.Exception
            MsgBox(ex.Message)
            _logger.LogError($"Error in {NameOf(EditOptSet)}", ex)
        End Try
        _logger.LogInformation($"{NameOf(ucOptionSets)}.{NameOf(EditOptSet)} END")
    End Sub

    Private Sub DelOptSet(ost As OptSet)
        _logger.LogInformation($"{NameOf(ucOptionSets)}.{NameOf(DelOptSet)} START")
        ' The first prompt confirms deleting. The second prompt chooses between purging the
        ' project files and editing only the XML.
        If MessageBox.Show("Delete Option Set?", "", MessageBoxButton.YesNo, MessageBoxImage.Question) = MessageBoxResult.Yes Then
            Try
                _logger.LogDebug($"{NameOf(DelOptSet)}", New Dictionary(Of String, String) From {
                    {NameOf(lspecFile), lspecFile},
                    {NameOf(ost) & ".Code", ost.Code},
                    {NameOf(ost) & ".Name", ost.Name}
                })
                If MessageBox.Show("Purge Project Files?", "", MessageBoxButton.YesNo, MessageBoxImage.Question) = MessageBoxResult.Yes Then
                    ' Purging needs the open project's file path. If no project is open, answering
                    ' Yes deletes nothing, though the tree is still reloaded.
                    If ProjectBaseServices.Service.ProjectManager.HasCurrentProject Then
                        Dim apj As New IO.FileInfo(ProjectBaseServices.Service.ProjectManager.CurrentProjectFileName.Path)
                        Dim delList As New List(Of OptSet)
                        delList.Add(ost)
                        ' PurgeOptionSets receives the spec path, the project file path and a
                        ' one-item list. The XML-only DelOptSet call is not made on this branch.
                        ProjectTools.PurgeOptionSets(lspecFile, apj.FullName, delList)
                    End If
                Else
                    GarbeRenXml.DelOptSet(lspecFile, ost)
                End If
                ReloadOptSets()
            Catch Ex As Autodesk.AutoCAD.Runtime.Exception
                MsgBox(Ex.Message)
                _logger.LogError($"Error in {NameOf(DelOptSet)}", Ex)
            End Try
        End If
        _logger.LogInformation($"{NameOf(ucOptionSets)}.{NameOf(DelOptSet)} END")
    End Sub

    ''' <summary>
    ''' Trims OptSels to the options that at least one set in ostList uses, matched by Code. For
    ''' example, with sets using {A,B} and {B,C}, a list of {A,B,C,D} becomes {A,B,C}. The remove
    ''' and find dialogs use this so they only offer options present in the current selection.
    ''' </summary>
    Private Sub LimitOptSelList(ByRef OptSels As ObservableCollection(Of OptSel), ostList As List(Of OptSet))
        _logger.LogInformation($"{NameOf(ucOptionSets)}.{NameOf(LimitOptSelList)} START")
        ' Items are gathered first and removed afterwards, because removing from a collection
        ' while a For Each is enumerating it throws.
        Dim removeList As New List(Of OptSel)
        For Each osel As OptSel In OptSels
            Dim inAny As Boolean = False
            For Each ost As OptSet In ostList
                For Each os As OptSel In ost.OptSels
                    If os.Code = osel.Code Then
                        inAny = True
                        ' Exit For leaves only the innermost loop. The other sets are still
                        ' scanned, but inAny stays True.
                        Exit For
                    End If
                Next
            Next
            If inAny = False Then
                removeList.Add(osel)
            End If
        Next
        For Each os As OptSel In removeList
            OptSels.Remove(os)
        Next
        _logger.LogInformation($"{NameOf(ucOptionSets)}.{NameOf(LimitOptSelList)} END")
    End Sub

    ''' <summary>
    ''' Applies a batch add or remove of one option to the selected sets, with optional xref
    ''' repathing. The dialog produces the changed sets. This method renames the files for any set
    ''' whose code changed, repaths xrefs when RePath is on, shows progress with Esc-to-cancel, and
    ''' refreshes the project. It needs an open project.
    ''' </summary>
    Private Sub BatchEditAddRemoveOption(ostList As List(Of OptSet), RemoveOpt As Boolean)
        _logger.LogInformation($"{NameOf(ucOptionSets)}.{NameOf(BatchEditAddRemoveOption)} START")
        Dim apj As IO.FileInfo, rpq As IO.FileInfo
        Dim pm As ProjectBaseManager = ProjectBaseServices.Service.ProjectManager
        Dim prj As Project
        If pm.HasCurrentProject Then
            prj = pm.OpenProject(OpenMode.ForRead, pm.CurrentProjectFileName.Path)
            apj = New IO.FileInfo(ProjectBaseServices.Service.ProjectManager.CurrentProjectFileName.Path)
            ' The repath-queue file sits next to the project file, with ".apj" swapped for ".rpq".
            ' For example, "C:\P\P.apj" becomes "C:\P\P.rpq". It is read after the loop to warn
            ' about queued repaths.
            rpq = New IO.FileInfo(apj.FullName.Replace(".apj", ".rpq"))
        Else
            MsgBox("No active Project found.") : Exit Sub
        End If
        Dim BatchOvrdWnd As New BatchAddEditOptSet(lspecFile, ostList, BatchOptionType.BatchEditAddRemoveOption, False, RemoveOpt)
        If RemoveOpt Then
            ' In remove mode, the dialog is offered only options that some selected set actually
            ' uses.
            LimitOptSelList(BatchOvrdWnd.OptSels, ostList)
        End If

        If Application.ShowModalWindow(BatchOvrdWnd) Then
            ' The message filter is registered before the loop and removed in the Finally block.
            ' The loop reads its bCanceled flag, which is how a press of Esc is seen.
            Dim appFilter As New MyMessageFilter()
            WindowsApplication.AddMessageFilter(appFilter)
            Dim ostCnt As Integer = ostList.Count
            Dim pm_ATC As New ProgressMeter

            ' The AutoCAD progress meter is started, advanced and stopped only when RePath is on.
            ' The modeless SolveProjectProgress window is shown in every case.
            If BatchOvrdWnd.RePath Then
                pm_ATC.Start("Processing " & ostCnt.ToString & " Option Sets (Esc to cancel)")
                pm_ATC.SetLimit(ostCnt)
            End If

            Dim ProjectProgress As New SolveProjectProgress
            ProjectProgress.IsCountable = True
            ProjectProgress.MaxValue = ostCnt
            Application.ShowModelessWindow(ProjectProgress)

            Try
            For Each ost As OptSet In ostList
                If BatchOvrdWnd.RePath Then
                    ' Cancellation is checked only when RePath is on. Answering Yes exits the
                    ' method, but the Finally block still stops the meter, removes the filter and
                    ' closes the progress window. The reload, the final progress dialog and the
                    ' project refresh are skipped. Answering No clears the flag and processing
                    ' continues.
                    If appFilter.bCanceled Then
                        If MessageBox.Show("Stop Processing?", "Cancel Process", MessageBoxButton.YesNo, MessageBoxImage.Question) = MessageBoxResult.Yes Then
                            Exit Sub
                        Else
                            appFilter.bCanceled = False
                        End If
                    End If
                    pm_ATC.MeterProgress()
                End If

                ' Sets the dialog did not list in ProceededSelOptSets are skipped without
                ' advancing ProjectProgress. The final value therefore counts only the sets that
                ' were handled.
                Dim wsets = BatchOvrdWnd.ProceededSelOptSets.Where(Function(x) x.Code = ost.Code).ToList
                If wsets.Any = False Then Continue For

                ' GetNewOptSet gives the set's new form. When it returns Nothing, or the code is
                ' unchanged, only the progress advances for this set.
                Dim newOst As OptSet = BatchOvrdWnd.GetNewOptSet(ost)
                If newOst IsNot Nothing Then

                    If ost.Code <> newOst.Code Then
                        Dim codeList As New List(Of FindReplace)
                        codeList.Add(New FindReplace(ost.Code, newOst.Code))

                        ' Files are renamed one set at a time, each with a single old-to-new
                        ' FindReplace pair.
                        ProjectTools.RenameProjectFiles(codeList, False)

                        Using New WaitCursor()
                            ' When RePath is on, xrefs are repathed with the same pair inside the
                            ' project's location, under a wait cursor.
                            If BatchOvrdWnd.RePath Then DwgTools.RepathXrefs(codeList, pm.CurrentProjectFileName.Location)
                        End Using
                    End If
                End If
                ProjectProgress.CurrentValue += 1
                ProjectProgress.WakeUp()
            Next

            ' These run only when the loop finishes. The completion message is passed True, while
            ' the batch copy path passes False.
            ReloadOptSets()
            BatchOvrdWnd.ShowCompletionMessage(True)
            ProjectTools.ShowWarningAboutRepathQueueItems(rpq)
            Finally
            If BatchOvrdWnd.RePath Then pm_ATC.Stop()
            WindowsApplication.RemoveMessageFilter(appFilter)
            ProjectProgress.Close()
            End Try

            ' The counts are copied out before ProjectProgress is replaced. They are then shown in
            ' a new modal window with IsSolving False, so the user sees the final tally after the
            ' modeless window has closed.
            Dim newProgressValue As Integer = ProjectProgress.CurrentValue
            Dim newProgressMax As Integer = ProjectProgress.MaxValue
            ProjectProgress = New SolveProjectProgress
            ProjectProgress.IsCountable = True
            ProjectProgress.IsSolving = False
            ProjectProgress.CurrentValue = newProgressValue
            ProjectProgress.MaxValue = newProgressMax
            Application.ShowModalWindow(ProjectProgress)

            Try
                ' A failure to refresh the project after the batch is only logged as a warning.
                ProjectTools.RefreshActiveProject()
            Catch Ex As Autodesk.AutoCAD.Runtime.Exception
                _logger.LogWarning($"Error Details: {Ex.Message} | StackTrace: {Ex.StackTrace}")
            End Try
        End If
        _logger.LogInformation($"{NameOf(ucOptionSets)}.{NameOf(BatchEditAddRemoveOption)} END")
    End Sub

    ''' <summary>
    ''' Replaces one chosen option with another in each selected set, and updates code and name
    ''' either automatically or by text replacement. Each set that gets a new valid code and name is
    ''' written over the old entry, and its project files are renamed when the code changed. The
    ''' count of edited sets is then reported, and the user is warned when the repath queue has
    ''' entries.
    ''' </summary>
    Private Sub BatchEditFindReplaceOption(ostList As List(Of OptSet))
        _logger.LogInformation($"{NameOf(ucOptionSets)}.{NameOf(BatchEditFindReplaceOption)} START")
        Dim apj As IO.FileInfo, rpq As IO.FileInfo

        Dim pm As ProjectBaseManager = ProjectBaseServices.Service.ProjectManager
        Dim prj As Project
        If pm.HasCurrentProject Then
            prj = pm.OpenProject(OpenMode.ForRead, pm.CurrentProjectFileName.Path)
            apj = New IO.FileInfo(ProjectBaseServices.Service.ProjectManager.CurrentProjectFileName.Path)
            rpq = New IO.FileInfo(apj.FullName.Replace(".apj", ".rpq"))
        Else
            MsgBox("No active Project found.") : Exit Sub
        End If

        Dim FindReplaceWnd As New BatchFindReplaceOptSet
        ' Both lists are separate reads, so trimming the find list below leaves the replace list
        ' offering every option.
        FindReplaceWnd.FindOptSels = GarbeRenXml.GetOptSels(lspecFile, True)
        FindReplaceWnd.ReplaceOptSels = GarbeRenXml.GetOptSels(lspecFile, True)
        LimitOptSelList(FindReplaceWnd.FindOptSels, ostList)

        If Application.ShowModalWindow(FindReplaceWnd) Then
            Dim ostCnt As Integer = ostList.Count
            Dim ostCntEdited As Integer = 0
            For Each ost As OptSet In ostList
                Dim newOst As New OptSet(ost.Code, ost.Name)
                newOst.IsSelected = True
                Dim newOptSels As New ObservableCollection(Of OptSel)
                For Each srcSel As OptSel In ost.OptSels
                    ' Each selection is rebuilt from its Code alone, so the swap below works on
                    ' fresh objects and never changes the set shown in the tree.
                    newOptSels.Add(New OptSel(srcSel.Code, "", False))
                Next
                If FindReplaceWnd.SelFindOpt IsNot Nothing AndAlso FindReplaceWnd.SelReplaceOpt IsNot Nothing Then
                    ' For example, with find X1 and replace X2, selections {X1,Y} become {Y,X2}.
                    ' Selections {X1,X2} become {X2}, because the replacement is added only when
                    ' it is not already present. A set without X1 keeps its selections.
                    Dim findOptSel = newOptSels.Where(Function(os) os.Code = FindReplaceWnd.SelFindOpt.Code).ToList

                    If findOptSel.Count > 0 Then
                        For Each foundOs As OptSel In findOptSel
                            newOptSels.Remove(foundOs)
                        Next
                        Dim existOs = newOptSels.Where(Function(os) os.Code = FindReplaceWnd.SelReplaceOpt.Code).ToList
                        ' The same SelReplaceOpt instance is added to every set that needed it.
                        If existOs.Count < 1 Then newOptSels.Add(FindReplaceWnd.SelReplaceOpt)
                    End If
                End If
                ' The groups are built from the new selections, so GetAutoCode and GetAutoName
                ' work from the set after the swap.
                Dim tmpOptGroups As ObservableCollection(Of OptGroup) = GarbeRenXml.GetOptGroups(lspecFile, newOptSels.ToList, , True)
                newOst.OptSels = newOptSels

                If FindReplaceWnd.AutoCode Then
                    ' The second argument of GetAutoCode is left at its default.
                    newOst.Code = newOst.GetAutoCode(tmpOptGroups.ToList, )
                Else
                    ' Both find and replace texts must be non-empty, or the original code is kept.
                    ' String.Replace changes every occurrence, so "01-01" with find "01" and
                    ' replace "02" becomes "02-02".
                    If Not String.IsNullOrEmpty(FindReplaceWnd.FindCodeTxt) AndAlso
                        Not String.IsNullOrEmpty(FindReplaceWnd.ReplaceCodeTxt) Then
                        newOst.Code = ost.Code.Replace(FindReplaceWnd.FindCodeTxt, FindReplaceWnd.ReplaceCodeTxt)
                    End If
                End If

                If FindReplaceWnd.AutoName Then
                    newOst.Name = newOst.GetAutoName(tmpOptGroups.ToList)
                Else
                    If Not String.IsNullOrEmpty(FindReplaceWnd.FindNameTxt) AndAlso
                        Not String.IsNullOrEmpty(FindReplaceWnd.ReplaceNameTxt) Then
                        newOst.Name = ost.Name.Replace(FindReplaceWnd.FindNameTxt, FindReplaceWnd.ReplaceNameTxt)
                    End If
                End If
                ' A set whose code or name came out empty is skipped and not counted as edited.
                If String.IsNullOrEmpty(newOst.Code) OrElse String.IsNullOrEmpty(newOst.Name) Then
                    Continue For
                End If
                ' Only a changed code needs the collision check. If GetOptSet finds an entry for
                ' the new set, the set is skipped, so two sets never end up under one code.
                If ost.Code <> newOst.Code Then
                    If GarbeRenXml.GetOptSet(lspecFile, newOst, True) IsNot Nothing Then
                        Continue For
                    End If
                End If

                ' The file is written before the rename, and the rename uses the old-to-new code
                ' pair.
                GarbeRenXml.EditOptSet(lspecFile, ost, newOst)
                If ost.Code <> newOst.Code Then
                    Dim codeList As New List(Of FindReplace)
                    codeList.Add(New FindReplace(ost.Code, newOst.Code))
                    ProjectTools.RenameProjectFiles(codeList, False)
                End If
                ostCntEdited += 1
            Next
            ReloadOptSets()
            ' For example, 3 written out of 5 selected shows "(3) of (5) Option Sets edited."
            MsgBox("(" & ostCntEdited & ") of (" & ostCnt & ") Option Sets edited.")
            If rpq.Exists Then
                Try
                    Dim xDoc As XDocument = XDocument.Load(rpq.FullName)
                    ' Each child of RepathQueueItems counts as one queued repath. Any child at all
                    ' triggers the reminder.
                    Dim xElements = xDoc.Root.Element("RepathQueueItems").Elements.Select(Function(xelem) xelem)
                    If xElements.Count > 0 Then
                        MessageBox.Show("Please check the 'Repath Que' in Project Navigator.", "Project Files Have Been Renamed", MessageBoxButton.OK, MessageBoxImage.Asterisk)
                    End If
                Catch Ex As Autodesk.AutoCAD.Runtime.Exception
                    _logger.LogWarning($"Error Details: {Ex.Message} | StackTrace: {Ex.StackTrace}")
                End Try
            End If
            ' Unlike the add and remove path, a failure here is not caught in this method.
            ProjectTools.RefreshActiveProject()
        End If
        _logger.LogInformation($"{NameOf(ucOptionSets)}.{NameOf(BatchEditFindReplaceOption)} END")
    End Sub

    ''' <summary>
    ''' Shows the batch dialog in copy mode. In remove mode, the options are trimmed to those the
    ''' selected sets use. This method writes nothing itself: after a True result it only reloads
    ''' and shows the dialog's completion message with False. No project files are renamed or
    ''' repathed.
    ''' </summary>
    Private Sub BatchCopyAddRemoveOption(ostList As List(Of OptSet), RemoveOpt As Boolean)
        _logger.LogInformation($"{NameOf(ucOptionSets)}.{NameOf(BatchCopyAddRemoveOption)} START")
        Dim BatchCopyWnd As New BatchAddEditOptSet(lspecFile, ostList, BatchOptionType.BatchCopyAddRemoveOption, False, RemoveOpt)
        If RemoveOpt Then
            LimitOptSelList(BatchCopyWnd.OptSels, ostList)
        End If
        If Application.ShowModalWindow(BatchCopyWnd) Then
            ReloadOptSets()
            BatchCopyWnd.ShowCompletionMessage(False)
        End If
        _logger.LogInformation($"{NameOf(ucOptionSets)}.{NameOf(BatchCopyAddRemoveOption)} END")
    End Sub

    ''' <summary>
    ''' Uses the same option swap and code and name rules as BatchEditFindReplaceOption, but adds
    ''' each result as a new set instead of overwriting the source. Project files are never renamed
    ''' here.
    ''' </summary>
    Private Sub BatchCopyFindReplaceOption(ostList As List(Of OptSet))
        _logger.LogInformation($"{NameOf(ucOptionSets)}.{NameOf(BatchCopyFindReplaceOption)} START")

        Dim FindReplaceWnd As New BatchFindReplaceOptSet
        FindReplaceWnd.FindOptSels = GarbeRenXml.GetOptSels(lspecFile, True)
        FindReplaceWnd.ReplaceOptSels = GarbeRenXml.GetOptSels(lspecFile, True)
        LimitOptSelList(FindReplaceWnd.FindOptSels, ostList)
        If Application.ShowModalWindow(FindReplaceWnd) Then
            Dim ostCnt As Integer = ostList.Count
            Dim ostCntCopied As Integer = 0
            For Each ost As OptSet In ostList
                Dim newOst As New OptSet(ost.Code, ost.Name)
                newOst.IsSelected = True
                Dim newOptSels As New ObservableCollection(Of OptSel)
                For Each srcSel As OptSel In ost.OptSels
                    newOptSels.Add(New OptSel(srcSel.Code, "", False))
                Next
                If FindReplaceWnd.SelFindOpt IsNot Nothing AndAlso FindReplaceWnd.SelReplaceOpt IsNot Nothing Then
                    Dim findOptSel = newOptSels.Where(Function(os) os.Code = FindReplaceWnd.SelFindOpt.Code).ToList

                    If findOptSel.Count > 0 Then
                        For Each foundOs As OptSel In findOptSel
                            newOptSels.Remove(foundOs)
                        Next
                        Dim existOs = newOptSels.Where(Function(os) os.Code = FindReplaceWnd.SelReplaceOpt.Code).ToList
                        If existOs.Count < 1 Then newOptSels.Add(FindReplaceWnd.SelReplaceOpt)
                    End If
                End If
                Dim tmpOptGroups As ObservableCollection(Of OptGroup) = GarbeRenXml.GetOptGroups(lspecFile, newOptSels.ToList, , True)
                newOst.OptSels = newOptSels

                If FindReplaceWnd.AutoCode Then
                    newOst.Code = newOst.GetAutoCode(tmpOptGroups.ToList)
                Else
                    If Not String.IsNullOrEmpty(FindReplaceWnd.FindCodeTxt) AndAlso
                        Not String.IsNullOrEmpty(FindReplaceWnd.ReplaceCodeTxt) Then
                        newOst.Code = ost.Code.Replace(FindReplaceWnd.FindCodeTxt, FindReplaceWnd.ReplaceCodeTxt)
                    End If
                End If

                If FindReplaceWnd.AutoName Then
                    newOst.Name = newOst.GetAutoName(tmpOptGroups.ToList)
                Else
                    If Not String.IsNullOrEmpty(FindReplaceWnd.FindNameTxt) AndAlso
                        Not String.IsNullOrEmpty(FindReplaceWnd.ReplaceNameTxt) Then
                        newOst.Name = ost.Name.Replace(FindReplaceWnd.FindNameTxt, FindReplaceWnd.ReplaceNameTxt)
                    End If
                End If
                If String.IsNullOrEmpty(newOst.Code) OrElse String.IsNullOrEmpty(newOst.Name) Then
                    Continue For
                End If

                If GarbeRenXml.GetOptSet(lspecFile, newOst, True) IsNot Nothing Then
                    Continue For
                Else
                    GarbeRenXml.AddOptSet(lspecFile, newOst)
                    ostCntCopied += 1
                End If

            Next
            ReloadOptSets()
            MsgBox("(" & ostCntCopied & ") of (" & ostCnt & ") Option Sets created.")
        End If
        _logger.LogInformation($"{NameOf(ucOptionSets)}.{NameOf(BatchCopyFindReplaceOption)} END")
    End Sub

    ''' <summary>
    ''' Runs the add wizard against the current spec file. The tree is reloaded after the wizard
    ''' closes, whatever its result, so anything it wrote shows up.
    ''' </summary>
    Private Sub OptSetWizard()
        _logger.LogInformation($"{NameOf(ucOptionSets)}.{NameOf(OptSetWizard)} START")
        If String.IsNullOrEmpty(lspecFile) OrElse Not IO.File.Exists(lspecFile) Then
            MsgBox("No option set file found.") : Exit Sub
        End If
        Dim lspecXml As XDocument = XDocument.Load(lspecFile)
        Dim wnd As New AddOptSetWizard(False)
        wnd.lspecFile = lspecFile
        wnd.tmpOptGroups = GarbeRenXml.GetOptGroups(lspecFile, Nothing, lspecXml, True)
        ' ShowDialog blocks until the wizard closes; the other dialogs here use
        ' Application.ShowModalWindow instead.
        wnd.ShowDialog()
        ReloadOptSets()
        ' The wizard's DataContext is cleared after it closes, which drops its bindings to the
        ' data it held.
        wnd.DataContext = Nothing
        _logger.LogInformation($"{NameOf(ucOptionSets)}.{NameOf(OptSetWizard)} END")
    End Sub

#Region "Commands"

    ''' <summary>
    ''' Each read of a command property builds a new RelayCommand. The CanExecute functions below
    ''' read the panel's current state, so each call reflects the latest selection.
    ''' </summary>
    Public ReadOnly Property AddOptSetCommand As System.Windows.Input.ICommand
    Get
            Return New RelayCommand(AddressOf AddOptSetCommand_Execute, AddressOf AddOptSetCommand_CanExecute)
    End Get
    End Property
    Private Function AddOptSetCommand_CanExecute(obj As Object) As Boolean
        Return True
    End Function
    Private Sub AddOptSetCommand_Execute(obj As Object)
        _logger.LogInformation($"{NameOf(ucOptionSets)}.{NameOf(AddOptSetCommand_Execute)} START")
        AddOptSet()
        _logger.LogInformation($"{NameOf(ucOptionSets)}.{NameOf(AddOptSetCommand_Execute)} END")
    End Sub

    Public ReadOnly Property EditOptSetCommand As System.Windows.Input.ICommand
    Get
            Return New RelayCommand(AddressOf EditOptSetCommand_Execute, AddressOf EditOptSetCommand_CanExecute)
    End Get
    End Property
    Private Function EditOptSetCommand_CanExecute(obj As Object) As Boolean
        ' The Execute handler takes an OptSet, so only an OptSet parameter enables the command.
        If TypeOf obj Is OptSet Then Return True
        Return False
    End Function
    Private Sub EditOptSetCommand_Execute(ost As OptSet)
        _logger.LogInformation($"{NameOf(ucOptionSets)}.{NameOf(EditOptSetCommand_Execute)} START")
        EditOptSet(ost)
        _logger.LogInformation($"{NameOf(ucOptionSets)}.{NameOf(EditOptSetCommand_Execute)} END")
    End Sub

    Public ReadOnly Property CopyOptSetCommand As System.Windows.Input.ICommand
    Get
            Return New RelayCommand(AddressOf CopyOptSetCommand_Execute, AddressOf CopyOptSetCommand_CanExecute)
    End Get
    End Property
    Private Function CopyOptSetCommand_CanExecute(obj As Object) As Boolean
        If TypeOf obj Is OptSet Then Return True
        Return False
    End Function
    Private Sub CopyOptSetCommand_Execute(ost As OptSet)
        _logger.LogInformation($"{NameOf(ucOptionSets)}.{NameOf(CopyOptSetCommand_Execute)} START")
        CopyOptSet(ost)
        _logger.LogInformation($"{NameOf(ucOptionSets)}.{NameOf(CopyOptSetCommand_Execute)} END")
    End Sub

    Public ReadOnly Property DeleteOptSetCommand As System.Windows.Input.ICommand
    Get
            Return New RelayCommand(AddressOf DeleteOptSetCommand_Execute, AddressOf DeleteOptSetCommand_CanExecute)
    End Get
    End Property
    Private Function DeleteOptSetCommand_CanExecute(obj As Object) As Boolean
        If TypeOf obj Is OptSet Then Return True
        Return False
    End Function
    Private Sub DeleteOptSetCommand_Execute(ost As OptSet)
        _logger.LogInformation($"{NameOf(ucOptionSets)}.{NameOf(DeleteOptSetCommand_Execute)} START")
        DelOptSet(ost)
        _logger.LogInformation($"{NameOf(ucOptionSets)}.{NameOf(DeleteOptSetCommand_Execute)} END")
    End Sub

    Public ReadOnly Property DeleteOptSetsCommand As System.Windows.Input.ICommand
    Get
            Return New RelayCommand(AddressOf DeleteOptSetsCommand_Execute, AddressOf DeleteOptSetsCommand_CanExecute)
    End Get
    End Property
    Private Function DeleteOptSetsCommand_CanExecute(obj As Object) As Boolean
        ' This command reads the tree's checked sets. The batch commands read IsSelected on the
        ' flat OptSets list instead.
        If OptSetsGrouped.GetSelectedOptSets.Count < 1 Then Return False
        Return True
    End Function
    ''' <summary>
    ''' Uses the same two prompts as DelOptSet, but for every checked set. If purging is chosen
    ''' while no project is open, nothing is deleted.
    ''' </summary>
    Private Sub DeleteOptSetsCommand_Execute(obj As Object)
        _logger.LogInformation($"{NameOf(ucOptionSets)}.{NameOf(DeleteOptSetsCommand_Execute)} START")
        If MessageBox.Show("Delete Option Set(s)?", "", MessageBoxButton.YesNo, MessageBoxImage.Question) = MessageBoxResult.Yes Then
            Dim selOptSets As List(Of OptSet) = OptSetsGrouped.GetSelectedOptSets
            If MessageBox.Show("Purge Project Files?", "", MessageBoxButton.YesNo, MessageBoxImage.Question) = MessageBoxResult.Yes Then
                If ProjectBaseServices.Service.ProjectManager.HasCurrentProject Then
                    Dim apj As New IO.FileInfo(ProjectBaseServices.Service.ProjectManager.CurrentProjectFileName.Path)
                    ProjectTools.PurgeOptionSets(lspecFile, apj.FullName, selOptSets)
                End If
            Else
                GarbeRenXml.DelOptSets(lspecFile, selOptSets)
            End If
            ReloadOptSets()
        End If
        _logger.LogInformation($"{NameOf(ucOptionSets)}.{NameOf(DeleteOptSetsCommand_Execute)} END")
    End Sub

    Public ReadOnly Property AddOptSetGroupCommand As System.Windows.Input.ICommand
    Get
            Return New RelayCommand(AddressOf AddOptSetGroupCommand_Execute, AddressOf AddOptSetGroupCommand_CanExecute)
    End Get
    End Property
    Private Function AddOptSetGroupCommand_CanExecute(obj As Object) As Boolean
        If OptGroups.Count < 1 Then Return False
        ' No more grouping levels can exist than option groups. For example, with 3 groups, adding
        ' is allowed at 0, 1 or 2 levels and blocked at 3.
        If OptSetGroups.Count >= OptGroups.Count Then Return False

        Return True
    End Function
    ''' <summary>
    ''' Each new level is named after the next option group in file order. This method does not call
    ''' ReloadOptSets.
    ''' </summary>
    Private Sub AddOptSetGroupCommand_Execute(obj As Object)
        _logger.LogInformation($"{NameOf(ucOptionSets)}.{NameOf(AddOptSetGroupCommand_Execute)} START")
        Dim gr As New OptGroup(False)
        Try
            ' With 2 levels, this takes OptGroups(2).Name, the third group. CanExecute keeps
            ' OptSetGroups.Count below OptGroups.Count, so the index is in range when the command
            ' runs.
            gr.Name = OptGroups(OptSetGroups.Count).Name
        Catch ex As Autodesk.AutoCAD.Runtime.Exception
            _logger.LogWarning($"Error Details: {ex.Message} | StackTrace: {ex.StackTrace}")
        End Try
        OptSetGroups.Add(gr)
        _logger.LogInformation($"{NameOf(ucOptionSets)}.{NameOf(AddOptSetGroupCommand_Execute)} END")
    End Sub

    Public ReadOnly Property RemoveOptSetGroupCommand As System.Windows.Input.ICommand
    Get
            Return New RelayCommand(AddressOf RemoveOptSetGroupCommand_Execute, AddressOf RemoveOptSetGroupCommand_CanExecute)
    End Get
    End Property
    Private Function RemoveOptSetGroupCommand_CanExecute(obj As Object) As Boolean
        If OptSetGroups.Count > 0 Then Return True
        Return False
    End Function
    Private Sub RemoveOptSetGroupCommand_Execute(obj As Object)
        _logger.LogInformation($"{NameOf(ucOptionSets)}.{NameOf(RemoveOptSetGroupCommand_Execute)} START")
        If OptSetGroups.Count > 0 Then
            ' Levels are removed last-in first-out, and the tree is rebuilt right away.
            OptSetGroups.RemoveAt(OptSetGroups.Count - 1)
            ReloadOptSets()
        End If
        _logger.LogInformation($"{NameOf(ucOptionSets)}.{NameOf(RemoveOptSetGroupCommand_Execute)} END")
    End Sub

    Public ReadOnly Property OptSetGroupClickCommand As System.Windows.Input.ICommand
    Get
            Return New RelayCommand(AddressOf OptSetGroupClickCommand_Execute, AddressOf OptSetGroupClickCommand_CanExecute)
    End Get
    End Property
    Private Function OptSetGroupClickCommand_CanExecute(obj As Object) As Boolean
        Return True
    End Function
    Private Sub OptSetGroupClickCommand_Execute(osg As OptSetGroup)
        _logger.LogInformation($"{NameOf(ucOptionSets)}.{NameOf(OptSetGroupClickCommand_Execute)} START")
        ' The group's IsSelected already holds the new check state when the command runs, so that
        ' state is copied to every set under the group.
        If osg.IsSelected Then
            osg.SelAllSets(True)
        Else
            osg.SelAllSets(False)
        End If
        _logger.LogInformation($"{NameOf(ucOptionSets)}.{NameOf(OptSetGroupClickCommand_Execute)} END")
    End Sub

    Public ReadOnly Property CheckAllCommand As System.Windows.Input.ICommand
    Get
            Return New RelayCommand(AddressOf CheckAllCommand_Execute, AddressOf CheckAllCommand_CanExecute)
    End Get
    End Property
    ''' <summary>
    ''' The parameterless CanExecute and Execute pair relies on a RelayCommand overload that accepts
    ''' methods without parameters.
    ''' </summary>
    Private Function CheckAllCommand_CanExecute() As Boolean
        Return True
    End Function
    Private Sub CheckAllCommand_Execute()
        _logger.LogInformation($"{NameOf(ucOptionSets)}.{NameOf(CheckAllCommand_Execute)} START")
        ' Checking or unchecking all goes through the tree root, so every set under it is
        ' affected.
        OptSetsGrouped.SelAllSets(True)
        _logger.LogInformation($"{NameOf(ucOptionSets)}.{NameOf(CheckAllCommand_Execute)} END")
    End Sub

    Public ReadOnly Property UncheckAllCommand As System.Windows.Input.ICommand
    Get
            Return New RelayCommand(AddressOf UncheckAllCommand_Execute, AddressOf UncheckAllCommand_CanExecute)
    End Get
    End Property
    Private Function UncheckAllCommand_CanExecute() As Boolean
        Return True
    End Function
    Private Sub UncheckAllCommand_Execute()
        _logger.LogInformation($"{NameOf(ucOptionSets)}.{NameOf(UncheckAllCommand_Execute)} START")
        OptSetsGrouped.SelAllSets(False)
        _logger.LogInformation($"{NameOf(ucOptionSets)}.{NameOf(UncheckAllCommand_Execute)} END")
    End Sub

    Public ReadOnly Property ExpandAllCommand As System.Windows.Input.ICommand
    Get
            Return New RelayCommand(AddressOf ExpandAllCommand_Execute, AddressOf ExpandAllCommand_CanExecute)
    End Get
    End Property
    Private Function ExpandAllCommand_CanExecute() As Boolean
        Return True
    End Function
    Private Sub ExpandAllCommand_Execute()
        _logger.LogInformation($"{NameOf(ucOptionSets)}.{NameOf(ExpandAllCommand_Execute)} START")
        ' Expanding and collapsing all also go through the root, with True to expand and False to
        ' collapse.
        OptSetsGrouped.ExpandAllSets(True)
        _logger.LogInformation($"{NameOf(ucOptionSets)}.{NameOf(ExpandAllCommand_Execute)} END")
    End Sub

    Public ReadOnly Property CollapseAllCommand As System.Windows.Input.ICommand
    Get
            Return New RelayCommand(AddressOf CollapseAllCommand_Execute, AddressOf CollapseAllCommand_CanExecute)
    End Get
    End Property
    Private Function CollapseAllCommand_CanExecute() As Boolean
        Return True
    End Function
    Private Sub CollapseAllCommand_Execute()
        _logger.LogInformation($"{NameOf(ucOptionSets)}.{NameOf(CollapseAllCommand_Execute)} START")
        OptSetsGrouped.ExpandAllSets(False)
        _logger.LogInformation($"{NameOf(ucOptionSets)}.{NameOf(CollapseAllCommand_Execute)} END")
    End Sub

    Public ReadOnly Property BatchEditAddOptionCommand As System.Windows.Input.ICommand
    Get
            Return New RelayCommand(AddressOf BatchEditAddOptionCommand_Execute, AddressOf BatchEditAddOptionCommand_CanExecute)
    End Get
    End Property
    Private Function BatchEditAddOptionCommand_CanExecute(obj As Object) As Boolean
        ' Every batch command is enabled when at least one set in the flat list has IsSelected
        ' set.
        Dim selOptSets = OptSets.Where(Function(ost) ost.IsSelected)
        If selOptSets.Count > 0 Then Return True
        Return False
    End Function
    Private Sub BatchEditAddOptionCommand_Execute(obj As Object)
        _logger.LogInformation($"{NameOf(ucOptionSets)}.{NameOf(BatchEditAddOptionCommand_Execute)} START")
        Try
            ' The selection is copied to a list first, because the batch methods call
            ' ReloadOptSets, which replaces OptSets while the work is still going on.
            Dim selOptSets = OptSets.Where(Function(ost) ost.IsSelected).ToList
            BatchEditAddRemoveOption(selOptSets, False)
        Catch Ex As Autodesk.AutoCAD.Runtime.Exception
            _logger.LogWarning($"Error Details: {Ex.Message} | StackTrace: {Ex.StackTrace}")
        End Try
        _logger.LogInformation($"{NameOf(ucOptionSets)}.{NameOf(BatchEditAddOptionCommand_Execute)} END")
    End Sub

    Public ReadOnly Property BatchEditRemoveOptionCommand As System.Windows.Input.ICommand
    Get
            Return New RelayCommand(AddressOf BatchEditRemoveOptionCommand_Execute, AddressOf BatchEditRemoveOptionCommand_CanExecute)
    End Get
    End Property
    Private Function BatchEditRemoveOptionCommand_CanExecute(obj As Object) As Boolean
        Dim selOptSets = OptSets.Where(Function(ost) ost.IsSelected)
        If selOptSets.Count > 0 Then Return True
        Return False
    End Function
    Private Sub BatchEditRemoveOptionCommand_Execute(obj As Object)
        _logger.LogInformation($"{NameOf(ucOptionSets)}.{NameOf(BatchEditRemoveOptionCommand_Execute)} START")
        Try
            Dim selOptSets = OptSets.Where(Function(ost) ost.IsSelected).ToList
            BatchEditAddRemoveOption(selOptSets, True)
        Catch Ex As Autodesk.AutoCAD.Runtime.Exception
            _logger.LogWarning($"Error Details: {Ex.Message} | StackTrace: {Ex.StackTrace}")
        End Try
        _logger.LogInformation($"{NameOf(ucOptionSets)}.{NameOf(BatchEditRemoveOptionCommand_Execute)} END")
    End Sub

    Public ReadOnly Property BatchEditFindReplaceOptionCommand As System.Windows.Input.ICommand
    Get
            Return New RelayCommand(AddressOf BatchEditFindReplaceOptionCommand_Execute, AddressOf BatchEditFindReplaceOptionCommand_CanExecute)
    End Get
    End Property
    Private Function BatchEditFindReplaceOptionCommand_CanExecute(obj As Object) As Boolean
        Dim selOptSets = OptSets.Where(Function(ost) ost.IsSelected)
        If selOptSets.Count > 0 Then Return True
        Return False
    End Function
    Private Sub BatchEditFindReplaceOptionCommand_Execute(obj As Object)
        _logger.LogInformation($"{NameOf(ucOptionSets)}.{NameOf(BatchEditFindReplaceOptionCommand_Execute)} START")
        Try
            Dim selOptSets = OptSets.Where(Function(ost) ost.IsSelected).ToList
            BatchEditFindReplaceOption(selOptSets)
        Catch Ex As Autodesk.AutoCAD.Runtime.Exception
            _logger.LogWarning($"Error Details: {Ex.Message} | StackTrace: {Ex.StackTrace}")
        End Try
        _logger.LogInformation($"{NameOf(ucOptionSets)}.{NameOf(BatchEditFindReplaceOptionCommand_Execute)} END")
    End Sub

    Public ReadOnly Property BatchCopyAddOptionCommand As System.Windows.Input.ICommand
    Get
            Return New RelayCommand(AddressOf BatchCopyAddOptionCommand_Execute, AddressOf BatchCopyAddOptionCommand_CanExecute)
    End Get
    End Property
    Private Function BatchCopyAddOptionCommand_CanExecute(obj As Object) As Boolean
        Dim selOptSets = OptSets.Where(Function(ost) ost.IsSelected)
        If selOptSets.Count > 0 Then Return True
        Return False
    End Function
    Private Sub BatchCopyAddOptionCommand_Execute(obj As Object)
        _logger.LogInformation($"{NameOf(ucOptionSets)}.{NameOf(BatchCopyAddOptionCommand_Execute)} START")
        Try
            Dim selOptSets = OptSets.Where(Function(ost) ost.IsSelected).ToList
            BatchCopyAddRemoveOption(selOptSets, False)
        Catch Ex As Autodesk.AutoCAD.Runtime.Exception
            _logger.LogWarning($"Error Details: {Ex.Message} | StackTrace: {Ex.StackTrace}")
        End Try
        _logger.LogInformation($"{NameOf(ucOptionSets)}.{NameOf(BatchCopyAddOptionCommand_Execute)} END")
    End Sub

    Public ReadOnly Property BatchCopyRemoveOptionCommand As System.Windows.Input.ICommand
    Get
            Return New RelayCommand(AddressOf BatchCopyRemoveOptionCommand_Execute, AddressOf BatchCopyRemoveOptionCommand_CanExecute)
    End Get
    End Property
    Private Function BatchCopyRemoveOptionCommand_CanExecute(obj As Object) As Boolean
        Dim selOptSets = OptSets.Where(Function(ost) ost.IsSelected)
        If selOptSets.Count > 0 Then Return True
        Return False
    End Function
    Private Sub BatchCopyRemoveOptionCommand_Execute(obj As Object)
        _logger.LogInformation($"{NameOf(ucOptionSets)}.{NameOf(BatchCopyRemoveOptionCommand_Execute)} START")
        Try
            Dim selOptSets = OptSets.Where(Function(ost) ost.IsSelected).ToList
            BatchCopyAddRemoveOption(selOptSets, True)
        Catch Ex As Autodesk.AutoCAD.Runtime.Exception
            _logger.LogWarning($"Error Details: {Ex.Message} | StackTrace: {Ex.StackTrace}")
        End Try
        _logger.LogInformation($"{NameOf(ucOptionSets)}.{NameOf(BatchCopyRemoveOptionCommand_Execute)} END")
    End Sub

    Public ReadOnly Property BatchCopyFindReplaceOptionCommand As System.Windows.Input.ICommand
    Get
            Return New RelayCommand(AddressOf BatchCopyFindReplaceOptionCommand_Execute, AddressOf BatchCopyFindReplaceOptionCommand_CanExecute)
    End Get
    End Property
    Private Function BatchCopyFindReplaceOptionCommand_CanExecute(obj As Object) As Boolean
        Dim selOptSets = OptSets.Where(Function(ost) ost.IsSelected)
        If selOptSets.Count > 0 Then Return True
        Return False
    End Function
    Private Sub BatchCopyFindReplaceOptionCommand_Execute(obj As Object)
        _logger.LogInformation($"{NameOf(ucOptionSets)}.{NameOf(BatchCopyFindReplaceOptionCommand_Execute)} START")
        Try
            Dim selOptSets = OptSets.Where(Function(ost) ost.IsSelected).ToList
            BatchCopyFindReplaceOption(selOptSets)
        Catch Ex As Autodesk.AutoCAD.Runtime.Exception
            _logger.LogWarning($"Error Details: {Ex.Message} | StackTrace: {Ex.StackTrace}")
        End Try
        _logger.LogInformation($"{NameOf(ucOptionSets)}.{NameOf(BatchCopyFindReplaceOptionCommand_Execute)} END")
    End Sub

    Public ReadOnly Property AddOptSetWizardCommand As System.Windows.Input.ICommand
    Get
            Return New RelayCommand(AddressOf AddOptSetWizardCommand_Execute, AddressOf AddOptSetWizardCommand_CanExecute)
    End Get
    End Property
    Private Function AddOptSetWizardCommand_CanExecute(obj As Object) As Boolean
        Return True
    End Function
    Private Sub AddOptSetWizardCommand_Execute(obj As Object)
        _logger.LogInformation($"{NameOf(ucOptionSets)}.{NameOf(AddOptSetWizardCommand_Execute)} START")
        OptSetWizard()
        _logger.LogInformation($"{NameOf(ucOptionSets)}.{NameOf(AddOptSetWizardCommand_Execute)} END")
    End Sub

    Public ReadOnly Property ImportOptSetCommand As System.Windows.Input.ICommand
    Get
            Return New RelayCommand(AddressOf ImportOptSetCommand_Execute, AddressOf ImportOptSetCommand_CanExecute)
    End Get
    End Property
    Private Function ImportOptSetCommand_CanExecute(obj As Object) As Boolean
        Return True
    End Function
    Private Sub ImportOptSetCommand_Execute(obj As Object)
        _logger.LogInformation($"{NameOf(ucOptionSets)}.{NameOf(ImportOptSetCommand_Execute)} START")
        ' The import needs an existing spec file, since EditOptionTools.ImportOptSet is given its
        ' path.
        If String.IsNullOrEmpty(lspecFile) OrElse Not IO.File.Exists(lspecFile) Then
            MsgBox("No option set file found.") : Exit Sub
        End If
        EditOptionTools.ImportOptSet(lspecFile)
        ' A full RefreshAll follows the import. It re-reads the option groups as well as the sets
        ' and clears the grouping levels.
        RefreshAll()
        _logger.LogInformation($"{NameOf(ucOptionSets)}.{NameOf(ImportOptSetCommand_Execute)} END")
    End Sub

    Public ReadOnly Property ReloadCommand As System.Windows.Input.ICommand
    Get
            Return New RelayCommand(AddressOf ReloadCommand_Execute, AddressOf ReloadCommand_CanExecute)
    End Get
    End Property
    Private Function ReloadCommand_CanExecute(obj As Object) As Boolean
        Return True
    End Function
    ''' <summary>
    ''' The two other panels on psGarbeRen are refreshed as well. An AutoCAD exception from them is
    ''' only logged.
    ''' </summary>
    Private Sub ReloadCommand_Execute(obj As Object)
        _logger.LogInformation($"{NameOf(ucOptionSets)}.{NameOf(ReloadCommand_Execute)} START")
        RefreshAll()
        Try
            psGarbeRen.ucEditOpts.RefreshAll()
            psGarbeRen.ucOptPackages.RefreshAll()
        Catch Ex As Autodesk.AutoCAD.Runtime.Exception
            _logger.LogWarning($"Error Details: {Ex.Message} | StackTrace: {Ex.StackTrace}")
        End Try
        _logger.LogInformation($"{NameOf(ucOptionSets)}.{NameOf(ReloadCommand_Execute)} END")
    End Sub

#End Region

    ''' <summary>
    ''' Loads the spec file once during construction, and only then makes the control its own
    ''' DataContext, so the first binding pass already sees the loaded collections.
    ''' </summary>
    Public Sub New()
        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        Dim ver As Version = CType(Application.Version, Version)
        ' The background is changed only for a host version of 23.1 or later: 23.0 keeps the
        ' default, while 23.1 and 25.0 both get the brush.
        If ver.Major >= 24 OrElse (ver.Major >= 23 AndAlso Not ver.Minor < 1) Then
            Dim converter = New BrushConverter
            Me.Background = CType(converter.ConvertFrom("#3B4453"), System.Windows.Media.Brush)
        End If

        ' The spec file is loaded at construction time, so the panel is filled without waiting for
        ' the Reload command.
        RefreshAll()
        Me.DataContext = Me

    End Sub

    ' Handles the Loaded event of the UserControl control.
    Private Sub UserControl_Loaded(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)

    End Sub

End Class
End Namespace
