' Backs a WPF settings window shown inside AutoCAD. It edits project configuration held in three
' places: the XML file at lspecFile, the layer extension dictionaries of a drawing, and AutoCAD's
' stored settings. Dependency properties hold the lists and selections, and the constructor makes
' the window its own DataContext. Most edits open a child modal window; when it returns True the
' change is written and, for the XML-backed lists, a Refresh method reloads the whole list. Lot
' sheets and exclude folders change only in memory, while the two folder settings are saved as
' soon as they are picked.
Imports System.Collections.ObjectModel
Imports System.Data
Imports System.IO
Imports System.Management
Imports System.Windows.Controls
Imports System.Windows.Input
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.Windows
Imports Autodesk.Aec.ApplicationFramework
Imports Autodesk.Aec.DatabaseServices
Imports Autodesk.Aec.Project
Imports System.Windows
Imports GarbeRen.Acad.Common.Helpers
Imports GarbeRen.Acad.Common.Models
Imports GarbeRen.Acad.Common.UnitUtils
Imports GarbeRen.Acad.Common.ViewModels
Imports GarbeRen.Common
Imports GarbeRen.Common.Models
Imports GarbeRen.Common.Views
Imports GarbeRen.Logging
Imports Enums = GarbeRen.Acad.Common.Enums
Imports System.ComponentModel

Namespace Views
    Public Class Settings
        ''' <summary>
        ''' Path of the project XML file used by every XML read and write in this window. It must be
        ''' set before the window loads, because Window_Loaded reads three lists from it and the
        ''' constructor never assigns it.
        ''' </summary>
        Public lspecFile As String

        ''' <summary>
        ''' Status text for display. OkCommand_CanExecute resets it to an empty string each time the
        ''' command's availability is checked. It is registered without metadata, so it starts as
        ''' Nothing.
        ''' </summary>
        Public Shared ReadOnly ErrorMessageProperty As DependencyProperty = DependencyProperty.Register(
                "ErrorMessage",
                GetType(String),
                GetType(Settings))
        ''' <summary>
        ''' Like every wrapper here, Get returns the Object from GetValue converted implicitly to
        ''' the declared type. SetValue's check against the registered type keeps that conversion
        ''' from failing for a stored value.
        ''' </summary>
        Public Property ErrorMessage As String
            Get
                Return GetValue(ErrorMessageProperty)
            End Get
            Set(ByVal value As String)
                SetValue(ErrorMessageProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Registered and exposed, but nothing in this window assigns it, so it stays Nothing
        ''' unless a caller sets it.
        ''' </summary>
        Public Shared ReadOnly OriginalProjectSettingsProperty As DependencyProperty = DependencyProperty.Register(
                "OriginalProjectSettings",
                GetType(ProjectSettings),
                GetType(Settings))
        Public Property OriginalProjectSettings As ProjectSettings
            Get
                Return GetValue(OriginalProjectSettingsProperty)
            End Get
            Set(ByVal value As ProjectSettings)
                SetValue(OriginalProjectSettingsProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Registered without metadata, so it reads False until set; no code in this window sets
        ''' it.
        ''' </summary>
        Public Shared ReadOnly IsRotatedPlanProperty As DependencyProperty = DependencyProperty.Register(
                "IsRotatedPlan",
                GetType(Boolean),
                GetType(Settings))
        Public Property IsRotatedPlan As Boolean
            Get
                Return GetValue(IsRotatedPlanProperty)
            End Get
            Set(ByVal value As Boolean)
                SetValue(IsRotatedPlanProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Like GroupLabelsMaxObjectDistance below, it is left Nothing by the constructor and only
        ''' holds a value once a caller assigns one.
        ''' </summary>
        Public Shared ReadOnly CenterLabelMaxObjectExtentsProperty As DependencyProperty = DependencyProperty.Register(
                "CenterLabelMaxObjectExtents",
                GetType(UnitViewModel),
                GetType(Settings))
        Public Property CenterLabelMaxObjectExtents As UnitViewModel
            Get
                Return GetValue(CenterLabelMaxObjectExtentsProperty)
            End Get
            Set(ByVal value As UnitViewModel)
                SetValue(CenterLabelMaxObjectExtentsProperty, value)
            End Set
        End Property

        Public Shared ReadOnly GroupLabelsMaxObjectDistanceProperty As DependencyProperty = DependencyProperty.Register(
                "GroupLabelsMaxObjectDistance",
                GetType(UnitViewModel),
                GetType(Settings))
        Public Property GroupLabelsMaxObjectDistance As UnitViewModel
            Get
                Return GetValue(GroupLabelsMaxObjectDistanceProperty)
            End Get
            Set(ByVal value As UnitViewModel)
                SetValue(GroupLabelsMaxObjectDistanceProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' The option links read from lspecFile. RefreshOptionLinks assigns a new collection rather
        ''' than editing this one, so code holding an older instance sees no later changes.
        ''' </summary>
        Public Shared ReadOnly OptionLinksProperty As DependencyProperty = DependencyProperty.Register(
                "OptionLinks",
                GetType(ObservableCollection(Of OptionLink)),
                GetType(Settings))
        Public Property OptionLinks As ObservableCollection(Of OptionLink)
            Get
                Return GetValue(OptionLinksProperty)
            End Get
            Set(ByVal value As ObservableCollection(Of OptionLink))
                SetValue(OptionLinksProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Top-level file options. A selected tree node may also be a FileOptCond, and the handlers
        ''' map such a condition to its parent FileOpt before editing or deleting.
        ''' </summary>
        Public Shared ReadOnly FileOptionsProperty As DependencyProperty = DependencyProperty.Register(
                "FileOptions",
                GetType(ObservableCollection(Of FileOpt)),
                GetType(Settings))
        Public Property FileOptions As ObservableCollection(Of FileOpt)
            Get
                Return GetValue(FileOptionsProperty)
            End Get
            Set(ByVal value As ObservableCollection(Of FileOpt))
                SetValue(FileOptionsProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' The constructor leaves this Nothing; it is first filled in Window_Loaded and rebuilt
        ''' from the XML after each add, edit or delete.
        ''' </summary>
        Public Shared ReadOnly SolveRoutinesProperty As DependencyProperty = DependencyProperty.Register(
                "SolveRoutines",
                GetType(ObservableCollection(Of AcadSolveRoutine)),
                GetType(Settings))
        Public Property SolveRoutines As ObservableCollection(Of AcadSolveRoutine)
            Get
                Return GetValue(SolveRoutinesProperty)
            End Get
            Set(ByVal value As ObservableCollection(Of AcadSolveRoutine))
                SetValue(SolveRoutinesProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Auto-dimension settings that OkCommand_Execute checks for duplicate group and level
        ''' pairs before closing. The constructor starts it empty, and nothing else in this window
        ''' adds to it.
        ''' </summary>
        Public Shared ReadOnly AutoDimsProperty As DependencyProperty = DependencyProperty.Register(
                "AutoDims",
                GetType(ObservableCollection(Of AutoDimSettings)),
                GetType(Settings))
        Public Property AutoDims As ObservableCollection(Of AutoDimSettings)
            Get
                Return GetValue(AutoDimsProperty)
            End Get
            Set(ByVal value As ObservableCollection(Of AutoDimSettings))
                SetValue(AutoDimsProperty, value)
            End Set
        End Property

        Public Shared ReadOnly SelAutoDimProperty As DependencyProperty = DependencyProperty.Register(
                "SelAutoDim",
                GetType(AutoDimSettings),
                GetType(Settings))
        Public Property SelAutoDim As AutoDimSettings
            Get
                Return GetValue(SelAutoDimProperty)
            End Get
            Set(ByVal value As AutoDimSettings)
                SetValue(SelAutoDimProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Starts as an empty collection in the constructor; neither it nor SelSolveBlockSetting is
        ''' read by the code in this window.
        ''' </summary>
        Public Shared ReadOnly SolveBlockSettingsProperty As DependencyProperty = DependencyProperty.Register(
                "SolveBlockSettings",
                GetType(ObservableCollection(Of SolveBlockSettings)),
                GetType(Settings))
        Public Property SolveBlockSettings As ObservableCollection(Of SolveBlockSettings)
            Get
                Return GetValue(SolveBlockSettingsProperty)
            End Get
            Set(ByVal value As ObservableCollection(Of SolveBlockSettings))
                SetValue(SolveBlockSettingsProperty, value)
            End Set
        End Property

        Public Shared ReadOnly SelSolveBlockSettingProperty As DependencyProperty = DependencyProperty.Register(
                "SelSolveBlockSetting",
                GetType(SolveBlockSettings),
                GetType(Settings))
        Public Property SelSolveBlockSetting As SolveBlockSettings
            Get
                Return GetValue(SelSolveBlockSettingProperty)
            End Get
            Set(ByVal value As SolveBlockSettings)
                SetValue(SelSolveBlockSettingProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Layer option rows. The selected row supplies both the layer record and the document that
        ''' EditLayerOption and RemoveLayerOption work on.
        ''' </summary>
        Public Shared ReadOnly LayerOptionSettingsProperty As DependencyProperty = DependencyProperty.Register(
                "LayerOptionSettings",
                GetType(ObservableCollection(Of LayerOptionSettings)),
                GetType(Settings))
        Public Property LayerOptionSettings As ObservableCollection(Of LayerOptionSettings)
            Get
                Return GetValue(LayerOptionSettingsProperty)
            End Get
            Set(ByVal value As ObservableCollection(Of LayerOptionSettings))
                SetValue(LayerOptionSettingsProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Both layer commands report False while this is Nothing or has no SelLayer. Reaching the
        ''' layer methods through those checks therefore keeps them from dereferencing a missing
        ''' selection.
        ''' </summary>
        Public Shared ReadOnly SelLayerOptionSettingProperty As DependencyProperty = DependencyProperty.Register(
                "SelLayerOptionSetting",
                GetType(LayerOptionSettings),
                GetType(Settings))
        Public Property SelLayerOptionSetting As LayerOptionSettings
            Get
                Return GetValue(SelLayerOptionSettingProperty)
            End Get
            Set(ByVal value As LayerOptionSettings)
                SetValue(SelLayerOptionSettingProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Folders added by AddLotExcludeFolderCommand. Only subfolders of the folder holding
        ''' lspecFile get in, and the list changes in memory only.
        ''' </summary>
        Public Shared ReadOnly LotExcludeFoldersProperty As DependencyProperty = DependencyProperty.Register(
                "LotExcludeFolders",
                GetType(ObservableCollection(Of DirectoryInfo)),
                GetType(Settings))
        Public Property LotExcludeFolders As ObservableCollection(Of DirectoryInfo)
            Get
                Return GetValue(LotExcludeFoldersProperty)
            End Get
            Set(ByVal value As ObservableCollection(Of DirectoryInfo))
                SetValue(LotExcludeFoldersProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Each lot sheet pairs a drawing path, relative to lspecFile, with one layout name.
        ''' AddLotSheetCommand replaces this collection with a sorted copy after each accepted pick.
        ''' </summary>
        Public Shared ReadOnly LotSheetsProperty As DependencyProperty = DependencyProperty.Register(
                "LotSheets",
                GetType(ObservableCollection(Of LotSheet)),
                GetType(Settings))

        Public Property LotSheets As ObservableCollection(Of LotSheet)
            Get
                Return GetValue(LotSheetsProperty)
            End Get
            Set(ByVal value As ObservableCollection(Of LotSheet))
                SetValue(LotSheetsProperty, value)
            End Set
        End Property


        ''' <summary>
        ''' Loaded from the server section of the AutoCAD settings in the constructor.
        ''' DispatchQueue_Click writes it back the moment a folder is chosen, whatever the window's
        ''' final OK or Cancel.
        ''' </summary>
        Public Shared ReadOnly DispatchQueueProperty As DependencyProperty = DependencyProperty.Register(
                "DispatchQueue",
                GetType(String),
                GetType(Settings))

        Public Property DispatchQueue As String
            Get
                Return GetValue(DispatchQueueProperty)
            End Get
            Set(ByVal value As String)
                SetValue(DispatchQueueProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Follows the same load-and-save pattern as DispatchQueue, handled by
        ''' DefaultJobLocation_Click.
        ''' </summary>
        Public Shared ReadOnly DefaultJobLocationProperty As DependencyProperty = DependencyProperty.Register(
                "DefaultJobLocation",
                GetType(String),
                GetType(Settings))

        Public Property DefaultJobLocation As String
            Get
                Return GetValue(DefaultJobLocationProperty)
            End Get
            Set(ByVal value As String)
                SetValue(DefaultJobLocationProperty, value)
            End Set
        End Property
        ''' <summary>
        ''' Read from the same settings section in the constructor; nothing in this window writes it
        ''' back.
        ''' </summary>
        Public Shared DefaultNotifyEmailAddressProperty As DependencyProperty = DependencyProperty.Register(
            "DefaultNotifyEmailAddress",
            GetType(String),
            GetType(Settings))
        Public Property DefaultNotifyEmailAddress As String
            Get
                Return GetValue(DefaultNotifyEmailAddressProperty)
            End Get
            Set(ByVal value As String)
                SetValue(DefaultNotifyEmailAddressProperty, value)
            End Set
        End Property
        ''' <summary>
        ''' The choices offered for SelSourceDrawingCleanup. The constructor fills it with each enum
        ''' value in the order Enum.GetValues returns them.
        ''' </summary>
        Public Shared SourceDrawingCleanupProperty As DependencyProperty =
                DependencyProperty.Register(
                    "SourceDrawingCleanup",
                    GetType(ObservableCollection(Of Enums.SourceDrawingCleanup)),
                    GetType(Settings))
        Public Property SourceDrawingCleanup As ObservableCollection(Of Enums.SourceDrawingCleanup)
            Get
                Return GetValue(SourceDrawingCleanupProperty)
            End Get
            Set(ByVal value As ObservableCollection(Of Enums.SourceDrawingCleanup))
                SetValue(SourceDrawingCleanupProperty, value)
            End Set
        End Property
        ''' <summary>
        ''' Starts from the stored integer setting. If reading or converting either stored value
        ''' throws, the constructor resets this to Ignore.
        ''' </summary>
        Public Shared SelSourceDrawingCleanupProperty As DependencyProperty = DependencyProperty.Register(
            "SelSourceDrawingCleanup",
            GetType(Enums.SourceDrawingCleanup),
            GetType(Settings))
        Public Property SelSourceDrawingCleanup As Enums.SourceDrawingCleanup
            Get
                Return GetValue(SelSourceDrawingCleanupProperty)
            End Get
            Set(ByVal value As Enums.SourceDrawingCleanup)
                SetValue(SelSourceDrawingCleanupProperty, value)
            End Set
        End Property
        ''' <summary>
        ''' Display text for each priority value, assigned from DispatchTools.DictGlobalPriority in
        ''' the constructor.
        ''' </summary>
        Public Shared GlobalPriorityProperty As DependencyProperty =
                DependencyProperty.Register(
                    "GlobalPriority",
                    GetType(Dictionary(Of GarbeRen.Common.GlobalPriority, String)),
                    GetType(Settings))

        Public Property GlobalPriority As Dictionary(Of GarbeRen.Common.GlobalPriority, String)
            Get
                Return GetValue(GlobalPriorityProperty)
            End Get
            Set(ByVal value As Dictionary(Of GarbeRen.Common.GlobalPriority, String))
                SetValue(GlobalPriorityProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Parsed from the stored setting with CInt. On failure the constructor sets it to the enum
        ''' value of 5.
        ''' </summary>
        Public Shared SelGlobalPriorityProperty As DependencyProperty =
                DependencyProperty.Register(
                    "SelGlobalPriority",
                    GetType(GarbeRen.Common.GlobalPriority),
                    GetType(Settings))

        Public Property SelGlobalPriority As GarbeRen.Common.GlobalPriority
            Get
                Return GetValue(SelGlobalPriorityProperty)
            End Get
            Set(ByVal value As GarbeRen.Common.GlobalPriority)
                SetValue(SelGlobalPriorityProperty, value)
            End Set
        End Property
        ''' <summary>
        ''' Fills the three XML-backed lists once the window has loaded. Each refresh reads
        ''' lspecFile, so the field has to be set before this runs.
        ''' </summary>
        Private Sub Window_Loaded(sender As Object, e As RoutedEventArgs)
            RefreshOptionLinks()
            RefreshFileOptions()
            RefreshSolveRoutines()
        End Sub
        ''' <summary>
        ''' Rebuilds the list from the XML. Assigning a new collection to the dependency property is
        ''' what lets bound views pick up the fresh list.
        ''' </summary>
        Public Sub RefreshSolveRoutines()
            LogService._logger.LogInformation($"{NameOf(Settings)}.{NameOf(RefreshSolveRoutines)} START")
            SolveRoutines = New ObservableCollection(Of AcadSolveRoutine)(GarbeRenXml.GetSolveRoutines(lspecFile))
            LogService._logger.LogInformation($"{NameOf(Settings)}.{NameOf(RefreshSolveRoutines)} END")
        End Sub
        ''' <summary>
        ''' Same reload pattern as RefreshSolveRoutines, for the option links stored in lspecFile.
        ''' </summary>
        Public Sub RefreshOptionLinks()
            LogService._logger.LogInformation($"{NameOf(Settings)}.{NameOf(RefreshOptionLinks)} START")
            OptionLinks = New ObservableCollection(Of OptionLink)(GarbeRenXml.GetOptionLinks(lspecFile))

            LogService._logger.LogInformation($"{NameOf(Settings)}.{NameOf(RefreshOptionLinks)} END")
        End Sub
        ''' <summary>
        ''' Same reload pattern, for the file options.
        ''' </summary>
        Public Sub RefreshFileOptions()
            LogService._logger.LogInformation($"{NameOf(Settings)}.{NameOf(RefreshFileOptions)} START")
            FileOptions = New ObservableCollection(Of FileOpt)(GarbeRenXml.GetFileOpts(lspecFile))
            LogService._logger.LogInformation($"{NameOf(Settings)}.{NameOf(RefreshFileOptions)} END")
        End Sub

        ''' <summary>
        ''' The tree can hold items of other types, so only a selected OptionLink opens the editor;
        ''' other selections do nothing beyond logging.
        ''' </summary>
        Private Sub OptionLinks_MouseDoubleClick(sender As Object, e As Input.MouseButtonEventArgs)
            LogService._logger.LogInformation($"{NameOf(Settings)}.{NameOf(OptionLinks_MouseDoubleClick)} START")
            Dim selItem = CType(sender, TreeView).SelectedItem
            If TypeOf selItem Is OptionLink Then
                EditOptionLinkOptions(selItem)
            End If
            LogService._logger.LogInformation($"{NameOf(Settings)}.{NameOf(OptionLinks_MouseDoubleClick)} END")
        End Sub
        ''' <summary>
        ''' Opens EditOptionLink on the link's own file. After it closes, any find-and-replace
        ''' results it collected go to ProjectTools.RenameProjectFiles. The list is then reloaded
        ''' whether or not anything changed.
        ''' </summary>
        Private Sub EditOptionLinkOptions(ol As OptionLink)
            LogService._logger.LogInformation($"{NameOf(Settings)}.{NameOf(EditOptionLinkOptions)} START")

            Dim eolw As New EditOptionLink(ol.FilePath, lspecFile)

            Autodesk.AutoCAD.ApplicationServices.Core.Application.ShowModalWindow(eolw)

            ' An empty result list means there is nothing to rename, so RenameProjectFiles is
            ' skipped.
            If eolw.FindReplaceResults.Count > 0 Then
                ProjectTools.RenameProjectFiles(eolw.FindReplaceResults, True)
            End If
            RefreshOptionLinks()

            LogService._logger.LogInformation($"{NameOf(Settings)}.{NameOf(EditOptionLinkOptions)} END")
        End Sub
        ''' <summary>
        ''' Only .xml files are offered. GetOptionLink builds the entry for the chosen file against
        ''' lspecFile, and AddOptionLink then stores it. Cancelling the dialog changes nothing.
        ''' </summary>
        Private Sub AddOptionLink_Click(sender As Object, e As RoutedEventArgs)
            LogService._logger.LogInformation($"{NameOf(Settings)}.{NameOf(AddOptionLink_Click)} START")
            Dim ofd As New System.Windows.Forms.OpenFileDialog() With {
                    .Filter = "xml files (*.xml)|*.xml"
                }
            If ofd.ShowDialog() = System.Windows.Forms.DialogResult.OK Then
                GarbeRenXml.AddOptionLink(lspecFile, GarbeRenXml.GetOptionLink(lspecFile, ofd.FileName))
                RefreshOptionLinks()
            End If
            LogService._logger.LogInformation($"{NameOf(Settings)}.{NameOf(AddOptionLink_Click)} END")
        End Sub
        ''' <summary>
        ''' Creates the new option file first, then links it into lspecFile using the value
        ''' CreateNewOptionLinkFile returns. Cancelling the dialog writes nothing.
        ''' </summary>
        Private Sub CreateLinkFile_Click(sender As Object, e As RoutedEventArgs)
            LogService._logger.LogInformation($"{NameOf(Settings)}.{NameOf(CreateLinkFile_Click)} START")
            Dim sfd As New System.Windows.Forms.SaveFileDialog() With {
                .Filter = "xml files (*.xml)|*.xml",
                .Title = "New Option File"
                }
            If sfd.ShowDialog() = System.Windows.Forms.DialogResult.OK Then
                GarbeRenXml.AddOptionLink(lspecFile, GarbeRenXml.CreateNewOptionLinkFile(sfd.FileName))
                RefreshOptionLinks()
            End If
            LogService._logger.LogInformation($"{NameOf(Settings)}.{NameOf(CreateLinkFile_Click)} END")
        End Sub

        ''' <summary>
        ''' A condition node resolves to its parent FileOpt, so double-clicking either one edits the
        ''' same option. Other node types are ignored.
        ''' </summary>
        Private Sub FileOptions_MouseDoubleClick(sender As Object, e As Input.MouseButtonEventArgs)
            LogService._logger.LogInformation($"{NameOf(Settings)}.{NameOf(FileOptions_MouseDoubleClick)} START")
            Dim selItem = CType(sender, TreeView).SelectedItem
            If TypeOf selItem Is FileOpt Then
                EditFileOpt(TryCast(selItem, FileOpt))
            ElseIf TypeOf selItem Is FileOptCond Then
                EditFileOpt(TryCast(selItem, FileOptCond).FileOpt)
            End If
            LogService._logger.LogInformation($"{NameOf(Settings)}.{NameOf(FileOptions_MouseDoubleClick)} END")
        End Sub
        ''' <summary>
        ''' Needs a current project; without one nothing is edited, but the list is still refreshed.
        ''' The editor gets a flat list of project files plus a copy of the option re-read from the
        ''' XML by GUID. Dialog changes therefore reach the tree only through the write and refresh
        ''' that follow. Passing Nothing creates a new option.
        ''' </summary>
        Private Sub EditFileOpt(fo As FileOpt)
            LogService._logger.LogInformation($"{NameOf(Settings)}.{NameOf(EditFileOpt)} START")
            If ProjectBaseServices.Service.ProjectManager.HasCurrentProject Then
                ' The current project's file path is kept because the XML write at the end needs
                ' it alongside lspecFile.
                Dim dPos As New FileInfo(ProjectBaseServices.Service.ProjectManager.CurrentProjectFileName.Path)
                Dim projBase As Autodesk.Aec.Project.ProjectBaseManager = ProjectBaseServices.Service.ProjectManager
                ' Opens the current project for read through the project manager; the result is
                ' used only to list the project's files.
                Dim prevProj As Autodesk.Aec.Project.Project = projBase.OpenProject(Autodesk.AutoCAD.DatabaseServices.OpenMode.ForRead, dPos.FullName)

                Dim tSettings As New EditFileOpt With {
                    .lspecFile = lspecFile,
                    .Files = New ObservableCollection(Of FileModel)(ProjectTools.GetProjectFilesFlat(lspecFile, prevProj, True, True, Nothing, True, False))
                }
                If fo Is Nothing Then
                    fo = New FileOpt
                Else
                    ' Re-reading by GUID gives the dialog a fresh object instead of the item bound
                    ' to the tree.
                    fo = GarbeRenXml.GetFileOpt(lspecFile, fo.GUID)
                End If

                tSettings.FileOpt = fo
                ' Swaps the stored file reference for the matching instance in Files, compared
                ' case-insensitively, so the selected value is one of the dialog's listed items.
                ' For example, a stored path "Plans\A.DWG" matches an entry "plans\a.dwg". With no
                ' match the reference is cleared.
                If tSettings.FileOpt.FileModel IsNot Nothing Then
                    Dim query = From fm In tSettings.Files
                        Where fm.FilePath.ToLower() = fo.FileModel.FilePath.ToLower()
                    If query.Count > 0 Then
                        tSettings.FileOpt.FileModel = query(0)
                    Else
                        tSettings.FileOpt.FileModel = Nothing
                    End If
                End If


                ' Ensures at least one condition, an empty pair, so SelCond can take index 0 for a
                ' new option or one with no conditions.
                If tSettings.FileOpt.Conditions.Count < 1 Then
                    tSettings.FileOpt.Conditions.Add(New FileOptCond(tSettings.FileOpt, "", ""))
                End If
                tSettings.SelCond = tSettings.FileOpt.Conditions(0)
                ' Only a True result writes the option back; any other result leaves the XML
                ' unchanged.
                Dim res = Autodesk.AutoCAD.ApplicationServices.Core.Application.ShowModalWindow(tSettings)
                If res = True Then
                    GarbeRenXml.EditFileOpt(lspecFile, dPos.FullName, tSettings.FileOpt)
                End If


            End If
            ' Runs even when no project is open or the dialog was cancelled, reloading the list
            ' from the XML.
            RefreshFileOptions()
            LogService._logger.LogInformation($"{NameOf(Settings)}.{NameOf(EditFileOpt)} END")
        End Sub
        ''' <summary>
        ''' Exceptions here are logged as warnings rather than shown. EditSolveRoutine has its own
        ''' handler, which shows a message box.
        ''' </summary>
        Private Sub SolveRoutines_MouseDoubleClick(sender As Object, e As Input.MouseButtonEventArgs)
            LogService._logger.LogInformation($"{NameOf(Settings)}.{NameOf(SolveRoutines_MouseDoubleClick)} START")
            Try
                Dim selItem = CType(sender, DataGrid).SelectedItem
                If TypeOf selItem Is AcadSolveRoutine Then
                    EditSolveRoutine(TryCast(selItem, AcadSolveRoutine))
                End If
            Catch ex As Exception
                LogService._logger.LogWarning($"Error Details: {ex.Message} | StackTrace: {ex.StackTrace}")
            End Try
            LogService._logger.LogInformation($"{NameOf(Settings)}.{NameOf(SolveRoutines_MouseDoubleClick)} END")
        End Sub
        ''' <summary>
        ''' Edits a copy built from every field of sr, including its GUID, so cancelling leaves the
        ''' listed routine untouched. On OK the copy is written over the entry with the original
        ''' GUID and the list is reloaded. Any failure is shown in a message box and logged.
        ''' </summary>
        Private Sub EditSolveRoutine(sr As AcadSolveRoutine)
            LogService._logger.LogInformation($"{NameOf(Settings)}.{NameOf(EditSolveRoutine)} START")

            Try
                Dim srw As New EditSolveRoutine With {
                        .lspecFile = lspecFile,
                        .OriginalSolveRoutine = sr
                    }
                ' Records the routine's values before editing, keyed by property name.
                LogService._logger.LogDebug($"{NameOf(EditSolveRoutine)}", New Dictionary(Of String, String) From {
                                {NameOf(lspecFile), lspecFile},
                                {NameOf(AcadSolveRoutine.ActionString), sr.ActionString},
                                {NameOf(AcadSolveRoutine.ExecutePostMirror), sr.ExecutePostMirror.ToString},
                                {NameOf(AcadSolveRoutine.IsEnabled), sr.IsEnabled.ToString},
                                {NameOf(AcadSolveRoutine.Rule), sr.Rule}
                        })

                ' The copy keeps sr's GUID, so the dialog works on this object while sr stays as
                ' shown in the list until the refresh.
                Dim tmpSolveRoutine As New AcadSolveRoutine(
                        sr.Trigger,
                        sr.Action,
                        sr.ActionString,
                        sr.ExecutePostMirror,
                        sr.Rule,
                        sr.IsEnabled,
                        sr.GUID)

                srw.tmpSolveRoutine = tmpSolveRoutine

                Dim res = Autodesk.AutoCAD.ApplicationServices.Core.Application.ShowModalWindow(srw)

                If res = True Then
                    ' The original GUID locates the entry to replace in the XML, even if the
                    ' copy's values changed.
                    GarbeRenXml.EditSolveRoutine(srw.lspecFile, srw.tmpSolveRoutine, sr.GUID)
                    RefreshSolveRoutines()

                End If
            Catch ex As Exception
                MsgBox(ex.Message)
                LogService._logger.LogError($"Error in {NameOf(EditSolveRoutine)}", ex)
            End Try


            LogService._logger.LogInformation($"{NameOf(Settings)}.{NameOf(EditSolveRoutine)} END")
        End Sub
        ''' <summary>
        ''' Stores the chosen folder at once in the server section of the AutoCAD settings.
        ''' Cancelling the folder dialog leaves both the property and the stored value as they were.
        ''' </summary>
        Private Sub DispatchQueue_Click(sender As Object, e As RoutedEventArgs)
            LogService._logger.LogInformation($"{NameOf(Settings)}.{NameOf(DispatchQueue_Click)} START")
            Dim fbd As New System.Windows.Forms.FolderBrowserDialog()
            If fbd.ShowDialog() = System.Windows.Forms.DialogResult.OK Then
                DispatchQueue = fbd.SelectedPath
                GarbeRenDefaults.SaveAcadSetting(GarbeRenDefaults.ServerSectionName, GarbeRenDefaults.DispatchQueueFolderSettingName, DispatchQueue)
            End If
            LogService._logger.LogInformation($"{NameOf(Settings)}.{NameOf(DispatchQueue_Click)} END")
        End Sub
        ''' <summary>
        ''' Same pattern as DispatchQueue_Click, for the default job folder setting.
        ''' </summary>
        Private Sub DefaultJobLocation_Click(sender As Object, e As RoutedEventArgs)
            LogService._logger.LogInformation($"{NameOf(Settings)}.{NameOf(DefaultJobLocation_Click)} START")
            Dim fbd As New System.Windows.Forms.FolderBrowserDialog()
            If fbd.ShowDialog() = System.Windows.Forms.DialogResult.OK Then
                DefaultJobLocation = fbd.SelectedPath
                GarbeRenDefaults.SaveAcadSetting(
                    GarbeRenDefaults.ServerSectionName,
                    GarbeRenDefaults.DefaultJobLocationSettingName, DefaultJobLocation)
            End If
            LogService._logger.LogInformation($"{NameOf(Settings)}.{NameOf(DefaultJobLocation_Click)} END")
        End Sub
        ''' <summary>
        ''' EditLayerOptionCommand_CanExecute ignores its argument, so Nothing is passed. A
        ''' double-click with no selected layer, or on a dependent layer, does nothing.
        ''' </summary>
        Private Sub LayerOption_MouseDoubleClick(sender As Object, e As Input.MouseButtonEventArgs)
            LogService._logger.LogInformation($"{NameOf(Settings)}.{NameOf(LayerOption_MouseDoubleClick)} START")
            If EditLayerOptionCommand_CanExecute(Nothing) Then EditLayerOption()
            LogService._logger.LogInformation($"{NameOf(Settings)}.{NameOf(LayerOption_MouseDoubleClick)} END")
        End Sub
        ''' <summary>
        ''' Works on the layer of the selected row: lists the drawing's layers, loads the layer's
        ''' stored option or a blank one, and opens EditLayerOpt. On OK an empty Rule removes the
        ''' option's extension dictionary from the layer, and any other Rule saves it. The option is
        ''' then read back to rebuild the row's description. Callers check
        ''' EditLayerOptionCommand_CanExecute first, because this dereferences the selection
        ''' directly.
        ''' </summary>
        Private Sub EditLayerOption()
            LogService._logger.LogInformation($"{NameOf(Settings)}.{NameOf(EditLayerOption)} START")
            Dim SelLayer As LayerTableRecord = SelLayerOptionSetting.SelLayer.LayerTableRecord
            Dim els As New EditLayerOpt With {
                .lspecFile = lspecFile
            }
            ' A blank LayerModel goes first so the else-if layer selector has an empty choice at
            ' index 0.
            Dim intLayers = New ObservableCollection(Of LayerModel)(DwgTools.GetLayers(SelLayer.Database, True))
            intLayers.Insert(0, New LayerModel())
            els.Layers = intLayers

            Dim tmpLayerOpt As LayerOpt
            ' The stored option is read inside a transaction on the layer's own database. The
            ' transaction is disposed without a commit, which aborts it, so this step changes
            ' nothing.
            Using SelLayer.Database.TransactionManager.StartTransaction()
                tmpLayerOpt = DwgTools.GetLayerOpt(SelLayer)
                If tmpLayerOpt Is Nothing Then
                    els.LayerOpt = New LayerOpt
                    ' A layer with no stored option gets a new LayerOpt tied to its record, so the
                    ' dialog and the later save still know which layer is meant.
                    els.LayerOpt.LayerTableRecord = SelLayer
                Else
                    els.LayerOpt = tmpLayerOpt
                End If
            End Using

            ' Replaces the stored else-if layer with the entry of the same name from Layers, so
            ' the dialog's value is one of its listed items. With no matching name the stored
            ' object stays.
            If els.LayerOpt.ElseIfLayer IsNot Nothing Then
                For Each l In els.Layers
                    If l.Name = els.LayerOpt.ElseIfLayer.Name Then
                        els.LayerOpt.ElseIfLayer = l
                        Exit For
                    End If
                Next
            End If
            Try
                Dim res = Autodesk.AutoCAD.ApplicationServices.Core.Application.ShowModalWindow(els)
                If res Then
                    LogService._logger.LogDebug($"{NameOf(EditLayerOption)}", New Dictionary(Of String, String) From {
                                    {NameOf(lspecFile), lspecFile},
                                    {"LayerName", els.LayerOpt.LayerTableRecord.Name},
                                    {NameOf(LayerOpt.Rule), els.LayerOpt.Rule},
                                    {NameOf(LayerOpt.ElseIfRule), els.LayerOpt.ElseIfRule},
                                    {NameOf(LayerOpt.ElseIfLayer), els.LayerOpt.ElseIfLayer?.Name}
                            })
                    ' An empty or Nothing Rule means no option, so the layer's extension
                    ' dictionary entry is removed instead of saving an option without a rule.
                    If String.IsNullOrEmpty(els.LayerOpt.Rule) Then
                        DwgTools.RemoveExtDict(SelLayerOptionSetting.Document, SelLayer, GarbeRenDefaults.LayerOptDictName, Nothing)
                    Else
                        DwgTools.SaveLayerOpt(SelLayerOptionSetting.Document, SelLayer, els.LayerOpt, Nothing, "", False)
                    End If
                    ' The description is built from what was read back, not from the dialog. For
                    ' example, Rule "A", ElseIfRule "B" and else-if layer "L1" give "Keep If: A
                    ' Else If: B Then: L1", and an empty Rule gives an empty string.
                    Dim desc = ""
                    Dim tLayerOpt = DwgTools.GetLayerOpt(SelLayer)
                    If tLayerOpt IsNot Nothing Then
                        If Not String.IsNullOrEmpty(tLayerOpt.Rule) Then
                            desc = "Keep If: " & tLayerOpt.Rule
                            If Not String.IsNullOrEmpty(tLayerOpt.ElseIfRule) AndAlso Not String.IsNullOrEmpty(tLayerOpt.ElseIfLayer.Name) Then
                                desc &= " Else If: " & tLayerOpt.ElseIfRule & " Then: "
                                If Not String.IsNullOrEmpty(tLayerOpt.ElseIfLayer.Name) Then
                                    desc &= tLayerOpt.ElseIfLayer.Name
                                End If
                            End If
                        End If
                    End If
                    ' This description also drives RemoveLayerOptionCommand_CanExecute, which
                    ' stays False while it is empty.
                    SelLayerOptionSetting.SelLayer.LayerOptDescription = desc
                End If
            Catch ex As Exception
                LogService._logger.LogError($"Error in {NameOf(EditLayerOption)}", ex)
                MsgBox(ex.Message)
            End Try


            LogService._logger.LogInformation($"{NameOf(Settings)}.{NameOf(EditLayerOption)} END")
        End Sub
        ''' <summary>
        ''' Delete removes and Enter edits the selected layer option, each only when its CanExecute
        ''' allows. The key is marked handled either way, so the list control does not also act on
        ''' it.
        ''' </summary>
        Private Sub LayerOption_PreviewKeyDown(sender As Object, e As Input.KeyEventArgs)
            LogService._logger.LogInformation($"{NameOf(Settings)}.{NameOf(LayerOption_PreviewKeyDown)} START")
            If e.Key = Input.Key.Delete Then
                If RemoveLayerOptionCommand_CanExecute(Nothing) Then RemoveLayerOption()
                e.Handled = True
            ElseIf e.Key = Input.Key.Enter Then
                If EditLayerOptionCommand_CanExecute(Nothing) Then EditLayerOption()
                e.Handled = True
            End If
            LogService._logger.LogInformation($"{NameOf(Settings)}.{NameOf(LayerOption_PreviewKeyDown)} END")
        End Sub
        ''' <summary>
        ''' Checks the drawing first and returns early when the layer has no stored option; that
        ''' early return also skips the END log entry. Otherwise it asks for confirmation, removes
        ''' the extension dictionary entry and clears the description. Errors are shown and logged.
        ''' </summary>
        Private Sub RemoveLayerOption()
            LogService._logger.LogInformation($"{NameOf(Settings)}.{NameOf(RemoveLayerOption)} START")
            Try
                LogService._logger.LogDebug($"{NameOf(RemoveLayerOption)}", New Dictionary(Of String, String) From {
                                {NameOf(lspecFile), lspecFile},
                                {"LayerName", SelLayerOptionSetting.SelLayer.Name}
                        })
                If DwgTools.GetLayerOpt(SelLayerOptionSetting.SelLayer.LayerTableRecord) Is Nothing Then Exit Sub
                If MessageBox.Show(
                        "Remove Layer Option from " & SelLayerOptionSetting.SelLayer.Name & " ?",
                        "GarbeRen",
                        MessageBoxButton.YesNo,
                        MessageBoxImage.Question) = MessageBoxResult.Yes Then

                    ' Clearing LayerOptDescription updates the row without a reload and turns off
                    ' RemoveLayerOptionCommand for it.
                    With SelLayerOptionSetting.SelLayer
                        DwgTools.RemoveExtDict(SelLayerOptionSetting.Document, .LayerTableRecord, GarbeRenDefaults.LayerOptDictName, Nothing)
                        .LayerOptDescription = ""

                    End With
                End If
            Catch ex As Exception
                MessageBox.Show(ex.Message, "GarbeRen", MessageBoxButton.OK, MessageBoxImage.Error)
                LogService._logger.LogError($"Error in {NameOf(RemoveLayerOption)}", ex)
            End Try
            LogService._logger.LogInformation($"{NameOf(Settings)}.{NameOf(RemoveLayerOption)} END")
        End Sub
        ''' <summary>
        ''' Selects all the text on focus so that typing replaces the current value.
        ''' </summary>
        Private Sub TextBox_GotKeyboardFocus(sender As Object, e As Input.KeyboardFocusChangedEventArgs)
            LogService._logger.LogInformation($"{NameOf(Settings)}.{NameOf(TextBox_GotKeyboardFocus)} START")
            Dim tb As TextBox = CType(sender, TextBox)
            tb.SelectAll()
            LogService._logger.LogInformation($"{NameOf(Settings)}.{NameOf(TextBox_GotKeyboardFocus)} END")
        End Sub
        ''' <summary>
        ''' With metric project units, each typed chunk must parse as an Integer, so "7" passes
        ''' while ".", "-" or "a" are blocked. With other units this handler does not filter input.
        ''' </summary>
        Private Sub TextBox_PreviewTextInput(ByVal sender As Object, ByVal e As Input.TextCompositionEventArgs)
            If ConverterUnitUtils.GetProjectUnit = Enums.DisplayUnit.Metric Then
                Dim intNum As Integer
                e.Handled = Not Integer.TryParse(e.Text, intNum)
            End If
        End Sub

#Region "Commands"
        ''' <summary>
        ''' Every command property in this region returns a new RelayCommand on each read, wrapping
        ''' the paired Execute and CanExecute methods; no instance is cached.
        ''' </summary>
        Public ReadOnly Property OkCommand As ICommand
            Get
                Return New RelayCommand(AddressOf OkCommand_Execute, AddressOf OkCommand_CanExecute)
            End Get
        End Property
        ''' <summary>
        ''' Besides allowing the command, clears ErrorMessage as a side effect each time
        ''' availability is checked.
        ''' </summary>
        Private Function OkCommand_CanExecute(obj As Object) As Boolean
            ErrorMessage = ""
            Return True
        End Function
        ''' <summary>
        ''' Before closing, checks each auto-dimension setting that uses group auto-dimensions for
        ''' two complete rows with the same group and level name, ignoring case. The first clash
        ''' found is reported and the window stays open. With no clash, DialogResult is set to True,
        ''' which WPF accepts only for a window shown as a dialog.
        ''' </summary>
        Private Sub OkCommand_Execute(obj As Object)
            LogService._logger.LogInformation($"{NameOf(Settings)}.{NameOf(OkCommand_Execute)} START")
            For Each ad In AutoDims
                If ad.UseGroupAutoDim Then
                    If ad.ListGroupAutoDimension IsNot Nothing Then
                        If ad.ListGroupAutoDimension.Count > 0 Then
                            ' Only rows with a non-empty group and with level, layer and style set
                            ' are compared. VB string comparison treats Nothing as empty, so a
                            ' Nothing group is excluded as well. For example, groups "Wall" and
                            ' "WALL" on a level named "L1" form the key (WALL, L1) with count 2
                            ' and are reported.
                            Dim q = From x In ad.ListGroupAutoDimension
                                    Where x.SelGroup <> "" AndAlso x.SelLevel IsNot Nothing AndAlso
                                          x.SelLayer IsNot Nothing AndAlso x.SelStyle IsNot Nothing
                                    Select GroupName = x.SelGroup.ToUpper(), LevelName = x.SelLevel.Name.ToUpper()
                                    Group By Key = New With {GroupName, LevelName} Into Group
                                    Where Group.Count >= 2
                                    Select Key.GroupName, Key.LevelName

                            If q.Count > 0 Then
                                Dim MyResult = q.FirstOrDefault()
                                MessageBox.Show(
                                    $"'{MyResult.GroupName}' and '{MyResult.LevelName}' contain duplicate entries.",
                                    "GarbeRen",
                                    MessageBoxButton.OK,
                                    MessageBoxImage.Warning)
                                Exit Sub
                            End If
                        End If
                    End If
                End If
            Next

            ' The True DialogResult is what the modal caller reads as acceptance.
            DialogResult = True
            Close()
            LogService._logger.LogInformation($"{NameOf(Settings)}.{NameOf(OkCommand_Execute)} END")

        End Sub
        Public ReadOnly Property CancelCommand As ICommand
            Get
                Return New RelayCommand(AddressOf CancelCommand_Execute, AddressOf CancelCommand_CanExecute)
            End Get
        End Property
        Private Function CancelCommand_CanExecute(obj As Object) As Boolean
            Return True
        End Function
        ''' <summary>
        ''' Closes without setting DialogResult, so a modal ShowDialog caller receives False.
        ''' </summary>
        Private Sub CancelCommand_Execute(obj As Object)
            Close()
        End Sub

        Public ReadOnly Property RemoveOptionLinkCommand As ICommand
            Get
                Return New RelayCommand(AddressOf RemoveOptionLinkCommand_Execute,
                                        AddressOf RemoveOptionLinkCommand_CanExecute)
            End Get
        End Property
        ''' <summary>
        ''' Enabled only when the parameter is an OptionLink, which also means the cast in the
        ''' Execute method succeeds.
        ''' </summary>
        Private Function RemoveOptionLinkCommand_CanExecute(obj As Object) As Boolean
            If TypeOf (obj) Is OptionLink Then Return True
            Return False
        End Function
        ''' <summary>
        ''' After confirmation, removes the link from lspecFile and reloads the list; answering No
        ''' changes nothing.
        ''' </summary>
        Private Sub RemoveOptionLinkCommand_Execute(obj As Object)
            LogService._logger.LogInformation($"{NameOf(Settings)}.{NameOf(RemoveOptionLinkCommand_Execute)} START")
            If MessageBox.Show(
                "Remove Option Link?",
                "GarbeRen",
                MessageBoxButton.YesNo,
                MessageBoxImage.Question) = MessageBoxResult.Yes Then
                GarbeRenXml.DelOptionLink(lspecFile, CType(obj, OptionLink))
                RefreshOptionLinks()
            End If

            LogService._logger.LogInformation($"{NameOf(Settings)}.{NameOf(RemoveOptionLinkCommand_Execute)} END")
        End Sub

        Public ReadOnly Property EditOptionLinkOptionsCommand As ICommand
            Get
                Return New RelayCommand(AddressOf EditOptionLinkOptionsCommand_Execute,
                                        AddressOf EditOptionLinkOptionsCommand_CanExecute)
            End Get
        End Property
        Private Function EditOptionLinkOptionsCommand_CanExecute(obj As Object) As Boolean
            If TypeOf (obj) Is OptionLink Then Return True
            Return False
        End Function
        ''' <summary>
        ''' Shares EditOptionLinkOptions with the double-click handler, so both paths rename files
        ''' and refresh the same way.
        ''' </summary>
        Private Sub EditOptionLinkOptionsCommand_Execute(ol As OptionLink)
            LogService._logger.LogInformation($"{NameOf(Settings)}.{NameOf(EditOptionLinkOptionsCommand_Execute)} START")
            EditOptionLinkOptions(ol)
            LogService._logger.LogInformation($"{NameOf(Settings)}.{NameOf(EditOptionLinkOptionsCommand_Execute)} END")
        End Sub

        Public ReadOnly Property EditOptionLinkRuleCommand As ICommand
            Get
                Return New RelayCommand(AddressOf EditOptionLinkRuleCommand_Execute,
                                        AddressOf EditOptionLinkRuleCommand_CanExecute)
            End Get
        End Property
        Private Function EditOptionLinkRuleCommand_CanExecute(obj As Object) As Boolean
            If TypeOf (obj) Is OptionLink Then Return True
            Return False
        End Function
        ''' <summary>
        ''' Builds a RuleBuilder from the link's current rule and the option groups in lspecFile. On
        ''' OK the rule string is written into the link, which is saved with the same object passed
        ''' as old and new value, and the list is reloaded.
        ''' </summary>
        Private Sub EditOptionLinkRuleCommand_Execute(ol As OptionLink)
            LogService._logger.LogInformation($"{NameOf(Settings)}.{NameOf(EditOptionLinkRuleCommand_Execute)} START")

            Dim rb As New RuleBuilder(lspecFile)
            rb.Rule = New OptRule(lspecFile, ol.Rule)
            rb.OptGroups = GarbeRenXml.GetOptGroups(lspecFile, Nothing, Nothing, True)
            Dim res = Autodesk.AutoCAD.ApplicationServices.Core.Application.ShowModalWindow(rb)

            If res Then
                ol.Rule = rb.Rule.GetRuleString
                GarbeRenXml.EditOptionLink(lspecFile, ol, ol)
                RefreshOptionLinks()
            End If

            LogService._logger.LogInformation($"{NameOf(Settings)}.{NameOf(EditOptionLinkRuleCommand_Execute)} END")
        End Sub

        Public ReadOnly Property AddFileOptCommand As ICommand
            Get
                Return New RelayCommand(AddressOf AddFileOptCommand_Execute, AddressOf AddFileOptCommand_CanExecute)
            End Get
        End Property
        Private Function AddFileOptCommand_CanExecute(obj As Object) As Boolean
            Return True
        End Function
        ''' <summary>
        ''' Passing Nothing makes EditFileOpt create a new FileOpt instead of loading one by GUID.
        ''' </summary>
        Private Sub AddFileOptCommand_Execute(obj As Object)
            LogService._logger.LogInformation($"{NameOf(Settings)}.{NameOf(AddFileOptCommand_Execute)} START")

            EditFileOpt(Nothing)

            LogService._logger.LogInformation($"{NameOf(Settings)}.{NameOf(AddFileOptCommand_Execute)} END")
        End Sub

        Public ReadOnly Property EditFileOptCommand As ICommand
            Get
                Return New RelayCommand(AddressOf EditFileOptCommand_Execute, AddressOf EditFileOptCommand_CanExecute)
            End Get
        End Property
        Private Function EditFileOptCommand_CanExecute(obj As Object) As Boolean
            If TypeOf (obj) Is FileOpt OrElse TypeOf (obj) Is FileOptCond Then Return True
            Return False
        End Function
        ''' <summary>
        ''' A condition is edited through its parent FileOpt, matching the double-click handler.
        ''' </summary>
        Private Sub EditFileOptCommand_Execute(obj As Object)
            LogService._logger.LogInformation($"{NameOf(Settings)}.{NameOf(EditFileOptCommand_Execute)} START")
            If TypeOf (obj) Is FileOpt Then
                EditFileOpt(TryCast(obj, FileOpt))
            ElseIf TypeOf (obj) Is FileOptCond Then
                EditFileOpt(TryCast(obj, FileOptCond).FileOpt)
            End If
            LogService._logger.LogInformation($"{NameOf(Settings)}.{NameOf(EditFileOptCommand_Execute)} END")
        End Sub

        Public ReadOnly Property DeleteFileOptCommand As ICommand
            Get
                Return New RelayCommand(AddressOf DeleteFileOptCommand_Execute,
                                        AddressOf DeleteFileOptCommand_CanExecute)
            End Get
        End Property
        Private Function DeleteFileOptCommand_CanExecute(obj As Object) As Boolean
            If TypeOf (obj) Is FileOpt OrElse TypeOf (obj) Is FileOptCond Then Return True
            Return False
        End Function
        ''' <summary>
        ''' Deleting a condition node deletes its whole parent FileOpt, not just that condition. The
        ''' list is reloaded only after a Yes answer.
        ''' </summary>
        Private Sub DeleteFileOptCommand_Execute(obj As Object)
            LogService._logger.LogInformation($"{NameOf(Settings)}.{NameOf(DeleteFileOptCommand_Execute)} START")
            If MessageBox.Show(
                    "Delete File Option?",
                    "Delete?",
                    MessageBoxButton.YesNo,
                    MessageBoxImage.Question
                ) = MessageBoxResult.Yes Then
                If TypeOf (obj) Is FileOpt Then
                    GarbeRenXml.DeleteFileOpt(lspecFile, TryCast(obj, FileOpt))
                ElseIf TypeOf (obj) Is FileOptCond Then
                    GarbeRenXml.DeleteFileOpt(lspecFile, TryCast(obj, FileOptCond).FileOpt)
                End If
                RefreshFileOptions()
            End If
            LogService._logger.LogInformation($"{NameOf(Settings)}.{NameOf(DeleteFileOptCommand_Execute)} END")
        End Sub

        Public ReadOnly Property AddSolveRoutineCommand As ICommand
            Get
                Return New RelayCommand(AddressOf AddSolveRoutine_Execute, AddressOf AddSolveRoutine_CanExecute)
            End Get
        End Property
        Private Function AddSolveRoutine_CanExecute(obj As Object) As Boolean
            Return True
        End Function
        ''' <summary>
        ''' Starts the editor with no original routine and a default AcadSolveRoutine. On OK the new
        ''' routine is appended to lspecFile and the list reloaded. Cancelling writes nothing, and
        ''' errors are shown and logged.
        ''' </summary>
        Private Sub AddSolveRoutine_Execute()
            LogService._logger.LogInformation($"{NameOf(Settings)}.{NameOf(AddSolveRoutine_Execute)} START")
            Try
                Dim srw As New EditSolveRoutine With {
                    .lspecFile = lspecFile,
                    .OriginalSolveRoutine = Nothing
                }

                Dim tmpSolveRoutine As New AcadSolveRoutine

                srw.tmpSolveRoutine = tmpSolveRoutine

                LogService._logger.LogDebug($"{NameOf(AddSolveRoutine_Execute)}", New Dictionary(Of String, String) From {
                                {NameOf(lspecFile), lspecFile},
                                {NameOf(AcadSolveRoutine.ActionString), tmpSolveRoutine.ActionString},
                                {NameOf(AcadSolveRoutine.ExecutePostMirror), tmpSolveRoutine.ExecutePostMirror.ToString},
                                {NameOf(AcadSolveRoutine.IsEnabled), tmpSolveRoutine.IsEnabled.ToString},
                                {NameOf(AcadSolveRoutine.Rule), tmpSolveRoutine.Rule}
                        })
                Dim res = Autodesk.AutoCAD.ApplicationServices.Core.Application.ShowModalWindow(srw)
                If res Then
                    GarbeRenXml.AddSolveRoutine(srw.lspecFile, srw.tmpSolveRoutine)
                    RefreshSolveRoutines()
                End If
            Catch ex As Exception
                MsgBox(ex.Message)
                LogService._logger.LogError($"Error in {NameOf(AddSolveRoutine_Execute)}", ex)
            End Try

            LogService._logger.LogInformation($"{NameOf(Settings)}.{NameOf(AddSolveRoutine_Execute)} END")
        End Sub

        Public ReadOnly Property EditSolveRoutineCommand As ICommand
            Get
                Return New RelayCommand(AddressOf EditSolveRoutine_Execute,
                                        AddressOf EditSolveRoutine_CanExecute)
            End Get
        End Property
        Private Function EditSolveRoutine_CanExecute(obj As Object) As Boolean
            If TypeOf (obj) Is AcadSolveRoutine Then Return True
            Return False
        End Function
        Private Sub EditSolveRoutine_Execute(sr As AcadSolveRoutine)
            LogService._logger.LogInformation($"{NameOf(Settings)}.{NameOf(EditSolveRoutine_Execute)} START")
            EditSolveRoutine(sr)
            LogService._logger.LogInformation($"{NameOf(Settings)}.{NameOf(EditSolveRoutine_Execute)} END")
        End Sub

        Public ReadOnly Property DeleteSolveRoutineCommand As ICommand
            Get
                Return New RelayCommand(AddressOf DeleteSolveRoutine_Execute,
                                        AddressOf DeleteSolveRoutine_CanExecute)
            End Get
        End Property
        Private Function DeleteSolveRoutine_CanExecute(obj As Object) As Boolean
            If TypeOf (obj) Is AcadSolveRoutine Then Return True
            Return False
        End Function
        ''' <summary>
        ''' Deletes after confirmation, logging the routine's values first. The list is reloaded
        ''' only when something was deleted.
        ''' </summary>
        Private Sub DeleteSolveRoutine_Execute(sr As AcadSolveRoutine)
            LogService._logger.LogInformation($"{NameOf(Settings)}.{NameOf(DeleteSolveRoutine_Execute)} START")

            Try
                If MessageBox.Show(
                        "Delete Solve Routine?",
                        "Delete?",
                        MessageBoxButton.YesNo,
                        MessageBoxImage.Question
                    ) = MessageBoxResult.Yes Then
                    LogService._logger.LogDebug($"{NameOf(DeleteSolveRoutine_Execute)}", New Dictionary(Of String, String) From {
                                {NameOf(lspecFile), lspecFile},
                                {NameOf(AcadSolveRoutine.ActionString), sr.ActionString},
                                {NameOf(AcadSolveRoutine.ExecutePostMirror), sr.ExecutePostMirror.ToString},
                                {NameOf(AcadSolveRoutine.IsEnabled), sr.IsEnabled.ToString},
                                {NameOf(AcadSolveRoutine.Rule), sr.Rule}
                        })
                    GarbeRenXml.DeleteSolveRoutine(lspecFile, sr)
                    RefreshSolveRoutines()
                End If
            Catch ex As Exception
                MsgBox(ex.Message)
                LogService._logger.LogError($"Error in {NameOf(DeleteSolveRoutine_Execute)}", ex)
            End Try

            LogService._logger.LogInformation($"{NameOf(Settings)}.{NameOf(DeleteSolveRoutine_Execute)} END")
        End Sub

        Public ReadOnly Property AddLotExcludeFolderCommand As ICommand
            Get
                Return New RelayCommand(AddressOf AddLotExcludeFolderCommand_Execute,
                                        AddressOf AddLotExcludeFolderCommand_CanExecute)
            End Get
        End Property
        Private Function AddLotExcludeFolderCommand_CanExecute(obj As Object) As Boolean
            Return True
        End Function
        ''' <summary>
        ''' Opens the folder browser at the folder holding lspecFile, without a New Folder button.
        ''' An accepted folder is added to the in-memory list only, and no check stops the same
        ''' folder being added twice.
        ''' </summary>
        Private Sub AddLotExcludeFolderCommand_Execute(obj As Object)
            LogService._logger.LogInformation($"{NameOf(Settings)}.{NameOf(AddLotExcludeFolderCommand_Execute)} START")

            Dim projFile As New FileInfo(lspecFile)

            Dim fbd As New System.Windows.Forms.FolderBrowserDialog() With {
                .ShowNewFolderButton = False,
                .SelectedPath = projFile.DirectoryName
            }
            ' For example, with lspecFile in C:\Jobs\A, the folder C:\Jobs\A\Sub passes, while
            ' C:\Jobs\AB fails because the prefix test includes the trailing backslash.
            If fbd.ShowDialog() = System.Windows.Forms.DialogResult.OK Then
                ' Only folders inside the lspec file's folder, compared
                ' case-insensitively, are accepted. The folder itself is rejected. A rejected
                ' choice is ignored without a message.
                If fbd.SelectedPath.ToLower().StartsWith(projFile.DirectoryName.ToLower().TrimEnd("\"c) & "\") AndAlso fbd.SelectedPath.ToLower() <> projFile.DirectoryName.ToLower() Then
                    LotExcludeFolders.Add(New DirectoryInfo(fbd.SelectedPath))
                End If
            End If

            LogService._logger.LogInformation($"{NameOf(Settings)}.{NameOf(AddLotExcludeFolderCommand_Execute)} END")
        End Sub

        Public ReadOnly Property RemoveLotExcludeFolderCommand As ICommand
            Get
                Return New RelayCommand(AddressOf RemoveLotExcludeFolderCommand_Execute,
                                        AddressOf RemoveLotExcludeFolderCommand_CanExecute)
            End Get
        End Property
        ''' <summary>
        ''' Availability follows the lbLotExcludeFolders selection, not the command parameter.
        ''' </summary>
        Private Function RemoveLotExcludeFolderCommand_CanExecute(obj As Object) As Boolean
            If lbLotExcludeFolders.SelectedItem Is Nothing Then
                Return False
            End If
            Return True
        End Function
        ''' <summary>
        ''' Removes the selected folder from the collection; the CanExecute check keeps this from
        ''' running with nothing selected.
        ''' </summary>
        Private Sub RemoveLotExcludeFolderCommand_Execute(obj As Object)
            LogService._logger.LogInformation($"{NameOf(Settings)}.{NameOf(RemoveLotExcludeFolderCommand_Execute)} START")
            LotExcludeFolders.Remove(lbLotExcludeFolders.SelectedItem)
            LogService._logger.LogInformation($"{NameOf(Settings)}.{NameOf(RemoveLotExcludeFolderCommand_Execute)} END")
        End Sub

        Public ReadOnly Property EditLotSheetRuleCommand As ICommand
            Get
                Return New RelayCommand(AddressOf EditLotSheetRuleCommand_Execute,
                                        AddressOf EditLotSheetRuleCommand_CanExecute)
            End Get
        End Property
        Private Function EditLotSheetRuleCommand_CanExecute(obj As Object) As Boolean
            Return True
        End Function
        ''' <summary>
        ''' Changes only the LotSheet object in memory: on OK its Rule becomes the RuleBuilder's
        ''' rule string. Unlike EditOptionLinkRuleCommand_Execute, nothing is written to lspecFile
        ''' here.
        ''' </summary>
        Private Sub EditLotSheetRuleCommand_Execute(ls As LotSheet)
            LogService._logger.LogInformation($"{NameOf(Settings)}.{NameOf(EditLotSheetRuleCommand_Execute)} START")

            Dim rb As New RuleBuilder(lspecFile)
            rb.Rule = New OptRule(lspecFile, ls.Rule)
            rb.OptGroups = GarbeRenXml.GetOptGroups(lspecFile, Nothing, Nothing, True)
            Dim res = Autodesk.AutoCAD.ApplicationServices.Core.Application.ShowModalWindow(rb)

            If res Then
                ls.Rule = rb.Rule.GetRuleString
            End If

            LogService._logger.LogInformation($"{NameOf(Settings)}.{NameOf(EditLotSheetRuleCommand_Execute)} END")
        End Sub

        Public ReadOnly Property AddLotSheetCommand As ICommand
            Get
                Return New RelayCommand(AddressOf AddLotSheetCommand_Execute, AddressOf AddLotSheetCommand_CanExecute)
            End Get
        End Property
        Private Function AddLotSheetCommand_CanExecute(obj As Object) As Boolean
            Return True
        End Function
        ''' <summary>
        ''' Lets the user pick one or more drawings, starting in the lspecFile folder, and opens
        ''' each as a side database to read its layouts. A drawing with one layout is added
        ''' directly, one with several goes to SelectLayouts where checked layouts are added, and
        ''' one with none is skipped. Paths are stored relative to lspecFile.
        ''' </summary>
        Private Sub AddLotSheetCommand_Execute(obj As Object)
            LogService._logger.LogInformation($"{NameOf(Settings)}.{NameOf(AddLotSheetCommand_Execute)} START")
            ' AllowMultiple is what lets GetFilenames below return several paths.
            Dim opts As OpenFileDialog.OpenFileDialogFlags = OpenFileDialog.OpenFileDialogFlags.AllowMultiple Or
                                                             OpenFileDialog.OpenFileDialogFlags.NoFtpSites Or
                                                             OpenFileDialog.OpenFileDialogFlags.DoNotTransferRemoteFiles Or
                                                             OpenFileDialog.OpenFileDialogFlags.DefaultIsFolder

            Dim tLspecFile As New FileInfo(lspecFile)
            Dim ofd As New OpenFileDialog("Add Lot Sheet(s)", tLspecFile.DirectoryName, "dwg", "AddLotSheet", opts)

            If ofd.ShowDialog() = System.Windows.Forms.DialogResult.OK Then
                Dim tFileModel As New List(Of FileModel)
                Dim filePaths = ofd.GetFilenames()
                For Each file In filePaths
                    ' Database(False, True) gives an empty database not tied to an open document,
                    ' and the Using block disposes it before the next file. OpenForReadAndAllShare
                    ' opens the file for reading while letting others keep it open.
                    Using db As New Autodesk.AutoCAD.DatabaseServices.Database(False, True)
                        db.ReadDwgFile(file, FileOpenMode.OpenForReadAndAllShare, False, Nothing)
                        Dim newFileModel As New FileModel
                        ' The path is stored relative to the lspecFile path, and the same
                        ' FileModel is handed to GetDwgLayouts.
                        newFileModel.FilePath = Tools.GetRelativePath(file, tLspecFile.FullName)
                        Dim intLayouts As List(Of LayoutModel) = DwgTools.GetDwgLayouts(db, newFileModel)
                        ' For example, a drawing whose only layout is "Plan" becomes one lot sheet
                        ' at once, while one with "A1" and "A2" waits for the user's choice.
                        If intLayouts.Count < 1 Then
                            Continue For
                        ElseIf intLayouts.Count = 1 Then
                            Dim nLotSheet As New LotSheet
                            nLotSheet.FileModel = newFileModel
                            nLotSheet.Layout = intLayouts(0).Name
                            LotSheets.Add(nLotSheet)
                        Else
                            newFileModel.Layouts = New ObservableCollection(Of LayoutModel)(intLayouts)
                            tFileModel.Add(newFileModel)
                        End If
                    End Using
                Next
                If tFileModel.Count > 0 Then
                    Dim slw As New SelectLayouts With {
                            .FileModels = New ObservableCollection(Of FileModel)(tFileModel)
                        }

                    ' ShowDialog returns a nullable Boolean and If treats Nothing as False, so
                    ' closing the picker without accepting adds none of its layouts.
                    Dim res = slw.ShowDialog()
                    If res Then
                        For Each fm In slw.FileModels
                            For Each lm In fm.Layouts
                                If lm.IsChecked Then
                                    Dim nLotSheet As New LotSheet With {
                                                                      .FileModel = fm,
                                                                      .Layout = lm.Name
                                                                      }
                                    LotSheets.Add(nLotSheet)
                                End If
                            Next
                        Next
                    End If


                End If
                ' Runs whenever the file dialog was accepted, even if the layout picker was
                ' cancelled. It replaces the collection with a copy ordered by Sort, then layout
                ' name, then file path. Every LotSheet needs a FileModel, or the last sort key
                ' throws.
                LotSheets = New ObservableCollection(Of LotSheet)(LotSheets.OrderBy(Function(ls) ls.Sort).ThenBy(
                             Function(ls) ls.Layout).ThenBy(Function(ls) ls.FileModel.FilePath))
            End If
            LogService._logger.LogInformation($"{NameOf(Settings)}.{NameOf(AddLotSheetCommand_Execute)} END")
        End Sub

        Public ReadOnly Property RemoveLotSheetCommand As ICommand
            Get
                Return New RelayCommand(AddressOf RemoveLotSheetCommand_Execute, AddressOf RemoveLotSheetCommand_CanExecute)
            End Get
        End Property
        ''' <summary>
        ''' Availability follows the dgLotSheets selection count, not the parameter.
        ''' </summary>
        Private Function RemoveLotSheetCommand_CanExecute(obj As Object) As Boolean
            If dgLotSheets.SelectedItems.Count > 0 Then
                Return True
            End If
            Return False
        End Function
        Private Sub RemoveLotSheetCommand_Execute(obj As Object)
            LogService._logger.LogInformation($"{NameOf(Settings)}.{NameOf(RemoveLotSheetCommand_Execute)} START")
            ' Copies the selection first, because removing items from LotSheets changes
            ' dgLotSheets.SelectedItems and would disturb a loop over it.
            Dim tList As New List(Of LotSheet)
            For Each ls As LotSheet In dgLotSheets.SelectedItems
                tList.Add(ls)
            Next
            For Each ls In tList
                LotSheets.Remove(ls)
            Next
            LogService._logger.LogInformation($"{NameOf(Settings)}.{NameOf(RemoveLotSheetCommand_Execute)} END")
        End Sub
        Public ReadOnly Property EditLayerOptionCommand As ICommand
            Get
                Return New RelayCommand(AddressOf EditLayerOptionCommand_Execute,
                                        AddressOf EditLayerOptionCommand_CanExecute)
            End Get
        End Property
        ''' <summary>
        ''' True only for a selected row whose layer record is not dependent. Any exception during
        ''' the check, such as a missing record, is logged and treated as False.
        ''' </summary>
        Private Function EditLayerOptionCommand_CanExecute(obj As Object) As Boolean
            Try
                If SelLayerOptionSetting Is Nothing OrElse SelLayerOptionSetting.SelLayer Is Nothing Then
                    Return False
                End If
                If SelLayerOptionSetting.SelLayer.LayerTableRecord.IsDependent Then Return False
                Return True
            Catch ex As Exception
                LogService._logger.LogWarning($"Error Details: {ex.Message} | StackTrace: {ex.StackTrace}")
            End Try
            Return False
        End Function
        Private Sub EditLayerOptionCommand_Execute(obj As Object)
            LogService._logger.LogInformation($"{NameOf(Settings)}.{NameOf(EditLayerOptionCommand_Execute)} START")
            EditLayerOption()
            LogService._logger.LogInformation($"{NameOf(Settings)}.{NameOf(EditLayerOptionCommand_Execute)} END")
        End Sub
        Public ReadOnly Property RemoveLayerOptionCommand As ICommand
            Get
                Return New RelayCommand(AddressOf RemoveLayerOptionCommand_Execute,
                                        AddressOf RemoveLayerOptionCommand_CanExecute)
            End Get
        End Property
        ''' <summary>
        ''' Adds one condition to the edit check: the row's LayerOptDescription must be non-empty.
        ''' EditLayerOption and RemoveLayerOption keep that description in step with the stored
        ''' option.
        ''' </summary>
        Private Function RemoveLayerOptionCommand_CanExecute(obj As Object) As Boolean
            Try
                If SelLayerOptionSetting Is Nothing OrElse SelLayerOptionSetting.SelLayer Is Nothing _
                    OrElse String.IsNullOrEmpty(SelLayerOptionSetting.SelLayer.LayerOptDescription) Then
                    Return False
                End If
                If SelLayerOptionSetting.SelLayer.LayerTableRecord.IsDependent Then Return False
                Return True
            Catch ex As Exception
                LogService._logger.LogWarning($"Error Details: {ex.Message} | StackTrace: {ex.StackTrace}")
            End Try
            Return False
        End Function
        Private Sub RemoveLayerOptionCommand_Execute(obj As Object)
            LogService._logger.LogInformation($"{NameOf(Settings)}.{NameOf(RemoveLayerOptionCommand_Execute)} START")
            RemoveLayerOption()
            LogService._logger.LogInformation($"{NameOf(Settings)}.{NameOf(RemoveLayerOptionCommand_Execute)} END")
        End Sub
#End Region

        ''' <summary>
        ''' InitializeComponent runs first. Then each collection property except SolveRoutines gets
        ''' a collection, and stored settings are loaded. DataContext is set to the window last, so
        ''' bindings resolve against properties that already hold values.
        ''' </summary>
        Sub New()
            InitializeComponent()
            OptionLinks = New ObservableCollection(Of OptionLink)
            FileOptions = New ObservableCollection(Of FileOpt)
            AutoDims = New ObservableCollection(Of AutoDimSettings)
            LayerOptionSettings = New ObservableCollection(Of LayerOptionSettings)
            SolveBlockSettings = New ObservableCollection(Of SolveBlockSettings)
            LotExcludeFolders = New ObservableCollection(Of DirectoryInfo)
            LotSheets = New ObservableCollection(Of LotSheet)
            ' The two folder paths and the notify address are all read from the server section of
            ' the AutoCAD settings.
            DispatchQueue = GarbeRenDefaults.GetAcadSetting(GarbeRenDefaults.ServerSectionName,
                                                           GarbeRenDefaults.DispatchQueueFolderSettingName)
            DefaultJobLocation = GarbeRenDefaults.GetAcadSetting(GarbeRenDefaults.ServerSectionName,
                                                                GarbeRenDefaults.DefaultJobLocationSettingName)
            DefaultNotifyEmailAddress =
                GarbeRenDefaults.GetAcadSetting(GarbeRenDefaults.ServerSectionName,
                                               GarbeRenDefaults.DefaultNotifyEmailAddressSettingName)
            SourceDrawingCleanup = New ObservableCollection(Of Enums.SourceDrawingCleanup)
            ' Fills the choices with each value of the enum, in the order Enum.GetValues returns
            ' them.
            For Each value In System.Enum.GetValues(GetType(Enums.SourceDrawingCleanup))
                SourceDrawingCleanup.Add(value)
            Next
            GlobalPriority = New Dictionary(Of GarbeRen.Common.GlobalPriority, String)
            GlobalPriority = DispatchTools.DictGlobalPriority
            ' Stored settings are strings converted with CInt, so an empty or non-numeric value
            ' throws. The catch then resets both selections, even one that already parsed, to
            ' Ignore and 5.
            Try
                SelSourceDrawingCleanup =
                    CInt(
                        GarbeRenDefaults.GetAcadSetting(
                            GarbeRenDefaults.ServerSectionName,
                            GarbeRenDefaults.SourceDrawingCleanupSettingName))
                SelGlobalPriority =
                    CInt(
                        GarbeRenDefaults.GetAcadSetting(
                            GarbeRenDefaults.ServerSectionName,
                            GarbeRenDefaults.GlobalPrioritySettingName))
            Catch ex As Exception
                LogService._logger.LogWarning($"Error Details: {ex.Message} | StackTrace: {ex.StackTrace}")
                SelSourceDrawingCleanup = Enums.SourceDrawingCleanup.Ignore
                SelGlobalPriority = 5
            End Try


            DataContext = Me
        End Sub

    End Class
End Namespace
