' Scans a project's drawings and its XML settings file for rule-based options and lists each one
' as an OptionTool for a WPF option browser. The constructor builds nine option-type toggles,
' points LspecFile at the settings file and runs GetListOption. That scan opens each included
' drawing into a side database, hands it to the per-type Process and Add helpers, then appends
' file, solve-routine and lot-job options read from the settings file, and finally composes a
' SearchScope label. ListOption, FirstTime and CountOptionInSettingsProject are shared state that
' those helpers write during a scan. Click handlers keep the "show all" flags in step with the
' individual check boxes, and the edit and remove commands hand the selected tools to
' OptionBrowserTool.
Imports Autodesk.Aec.Project
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.ApplicationServices.Core
Imports Autodesk.AutoCAD.DatabaseServices
Imports System.IO
Imports System.Windows
Imports GarbeRen.Common
Imports GarbeRen.Common.Models
Imports GarbeRen.Acad.Common.Models
Imports GarbeRen.Acad.Common.Helpers
Imports GarbeRen.Logging
Imports System.Windows.Input
Imports GarbeRen.Common.Views
Imports System.Collections.ObjectModel

Namespace ViewModel

    ''' <summary>
    ''' State the window binds to is held in dependency properties read and written through GetValue
    ''' and SetValue, so replacing a whole model object (for example Options in RefreshAll) is
    ''' observed by bindings without extra notification code.
    ''' </summary>
    Public Class OptionBrowserViewModel
        Inherits BaseViewModel

        ''' <summary>
        ''' These strings name the OptionTypeModel toggles and are matched by value in GetListOption
        ''' and GetListMainOption. The last three are also compared with OptionTool.TypeDisplay in
        ''' UpdateSelectedViewModel and in the commands, so changing one of them changes how those
        ''' tools are routed.
        ''' </summary>
        Public Const TxtObjectOption As String = "Object"
        Public Const TxtPropertyOption = "Property"
        Public Const TxtTextOption = "Text"
        Public Const TxtLocationOption = "Location"
        Public Const TxtPolyOption = "Poly"
        Public Const TxtLayerOption = "Layer"
        Public Const TxtFileOption = "File Option"
        Public Const TxtSolveRoutinesOption = "Solve Routines"
        Public Const TxtLotJobOption = "Lot Job"
        ''' <summary>
        ''' True only while the constructor's first scan runs. While it is True, GetListOption
        ''' starts fresh category and drawing filter lists and every Add helper appends entries to
        ''' them. It is cleared only when that scan found at least one tool, so a later RefreshAll
        ''' keeps the user's check states.
        ''' </summary>
        Public FirstTime As Boolean = False
        ''' <summary>
        ''' Counts the tools taken from the settings file (file, solve-routine and lot-job options)
        ''' in the current scan. GetListOption resets it to 0 just before collecting them, and
        ''' compares it with ListOption.Count. Example: 7 tools with a count of 3 means 4 came from
        ''' drawings.
        ''' </summary>
        Public CountOptionInSettingsProject As Integer


        ''' <summary>
        ''' Registered without metadata, so each property starts at its type's default: Nothing for
        ''' the model and string properties, False for ActiveViewOnly. No change callbacks exist, so
        ''' setting any of these never starts a rescan by itself.
        ''' </summary>
        Public Shared SelectedViewModelProperty As DependencyProperty = DependencyProperty.Register("SelectedViewModel",
                    GetType(DependencyObject), GetType(OptionBrowserViewModel))
        Public Shared WindowStateProperty As DependencyProperty = DependencyProperty.Register("WindowState",
            GetType(WindowState), GetType(OptionBrowserViewModel))
        Public Shared ReadOnly OptionTypesProperty As DependencyProperty = DependencyProperty.Register("OptionTypes",
                GetType(ObjectTypeModel), GetType(OptionBrowserViewModel))
        Public Shared ReadOnly ObjectCategoriesProperty As DependencyProperty = DependencyProperty.Register("ObjectCategories",
                GetType(ObjectCategoriesModel), GetType(OptionBrowserViewModel))
        Public Shared ReadOnly ListOfDrawingsProperty As DependencyProperty = DependencyProperty.Register("ListOfDrawings",
                GetType(ListOfDrawingsModel), GetType(OptionBrowserViewModel))
        Public Shared ReadOnly OptionsProperty As DependencyProperty = DependencyProperty.Register("Options",
                GetType(OptionToolModel), GetType(OptionBrowserViewModel))
        ''' <summary>
        ''' When True, IncludeDrawing admits only the active document and ignores the drawing check
        ''' list. The default False means a fresh instance scans the drawings allowed by
        ''' ListOfDrawings.
        ''' </summary>
        Public Shared ReadOnly ActiveViewOnlyProperty As DependencyProperty = DependencyProperty.Register("ActiveViewOnly",
                GetType(Boolean), GetType(OptionBrowserViewModel))
        Public Shared ReadOnly SearchScopeProperty As DependencyProperty = DependencyProperty.Register("SearchScope",
                GetType(String), GetType(OptionBrowserViewModel))
        ''' <summary>
        ''' Filter text used by IncludeCondition as a case-insensitive substring test against option
        ''' rules or descriptions. RuleBuilder_Click sets it. It only takes effect on the next
        ''' GetListOption call.
        ''' </summary>
        Public Shared ReadOnly ConditionContainsProperty As DependencyProperty = DependencyProperty.Register("ConditionContains",
                GetType(String), GetType(OptionBrowserViewModel))
        ''' <summary>
        ''' Full path of the settings XML. The rule document, the project settings and the file,
        ''' solve-routine and lot-job lists are all read from this path.
        ''' </summary>
        Public Shared ReadOnly LspecFileProperty As DependencyProperty = DependencyProperty.Register("LspecFile",
                GetType(String), GetType(OptionBrowserViewModel))

        Public Property SelectedViewModel() As DependencyObject
            Get
                ' GetValue returns Object, and it is returned here as DependencyObject without a
                ' cast. The same pattern in every property below relies on implicit narrowing
                ' being allowed in this project.
                Return GetValue(SelectedViewModelProperty)
            End Get
            Set(ByVal value As DependencyObject)
                SetValue(SelectedViewModelProperty, value)
            End Set
        End Property

        Public Property WindowState As WindowState
            Get
                Return GetValue(WindowStateProperty)
            End Get
            Set(ByVal Value As WindowState)
                SetValue(WindowStateProperty, Value)
            End Set
        End Property

        Public Property OptionTypes() As ObjectTypeModel
            Get
                Return GetValue(OptionTypesProperty)
            End Get
            Set(ByVal value As ObjectTypeModel)
                SetValue(OptionTypesProperty, value)
            End Set
        End Property

        Public Property ObjectCategories() As ObjectCategoriesModel
            Get
                Return GetValue(ObjectCategoriesProperty)
            End Get
            Set(ByVal value As ObjectCategoriesModel)
                SetValue(ObjectCategoriesProperty, value)
            End Set
        End Property

        Public Property ListOfDrawings() As ListOfDrawingsModel
            Get
                Return GetValue(ListOfDrawingsProperty)
            End Get
            Set(ByVal value As ListOfDrawingsModel)
                SetValue(ListOfDrawingsProperty, value)
            End Set
        End Property

        Public Property Options() As OptionToolModel
            Get
                Return GetValue(OptionsProperty)
            End Get
            Set(ByVal value As OptionToolModel)
                SetValue(OptionsProperty, value)
            End Set
        End Property

        Public Property ActiveViewOnly As Boolean
            Get
                Return GetValue(ActiveViewOnlyProperty)
            End Get
            Set(ByVal value As Boolean)
                SetValue(ActiveViewOnlyProperty, value)
            End Set
        End Property

        Public Property SearchScope As String
            Get
                Return GetValue(SearchScopeProperty)
            End Get
            Set(ByVal value As String)
                SetValue(SearchScopeProperty, value)
            End Set
        End Property

        Public Property ConditionContains As String
            Get
                Return GetValue(ConditionContainsProperty)
            End Get
            Set(ByVal value As String)
                SetValue(ConditionContainsProperty, value)
            End Set
        End Property

        Public Property LspecFile As String
            Get
                Return GetValue(LspecFileProperty)
            End Get
            Set(ByVal value As String)
                SetValue(LspecFileProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' The collection filled by the scan in progress. GetListOption replaces it at the start of
        ''' each call, the helpers Add into it, and the same instance is returned and assigned to
        ''' Options.OptionTools.
        ''' </summary>
        Public ListOption As ObservableCollection(Of OptionTool)

        ''' <summary>
        ''' Steps run in a fixed order: FirstTime is raised, the toggles and empty models are built,
        ''' LspecFile is set, the first scan runs, and FirstTime is cleared only if that scan found
        ''' anything. The scan reads every included drawing synchronously, so construction takes as
        ''' long as that scan.
        ''' </summary>
        Public Sub New()
            FirstTime = True

            ' initialize Option Types
            Dim optObject As OptionTypeModel = New OptionTypeModel(True, TxtObjectOption)
            Dim optProperty As OptionTypeModel = New OptionTypeModel(True, TxtPropertyOption)
            Dim optText As OptionTypeModel = New OptionTypeModel(True, TxtTextOption)
            Dim optLocation As OptionTypeModel = New OptionTypeModel(True, TxtLocationOption)
            Dim optPoly As OptionTypeModel = New OptionTypeModel(True, TxtPolyOption)
            Dim optLayer As OptionTypeModel = New OptionTypeModel(True, TxtLayerOption)
            Dim optFile As OptionTypeModel = New OptionTypeModel(True, TxtFileOption)
            Dim optSolveRoutines As OptionTypeModel = New OptionTypeModel(True, TxtSolveRoutinesOption)
            Dim optLotJob As OptionTypeModel = New OptionTypeModel(True, TxtLotJobOption)
            ' All nine toggles start checked, so the first scan covers every type. The split
            ' matters later: the five OptionTypes1 entries are handled per drawing through
            ' GetListMainOption. In OptionTypes2, only Layer is read from drawings; File, Solve
            ' Routines and Lot Job come from the settings file after the drawing loop.
            OptionTypes = New ObjectTypeModel()
            OptionTypes.OptionTypes1.Add(optObject)
            OptionTypes.OptionTypes1.Add(optProperty)
            OptionTypes.OptionTypes1.Add(optText)
            OptionTypes.OptionTypes1.Add(optLocation)
            OptionTypes.OptionTypes1.Add(optPoly)
            OptionTypes.OptionTypes2.Add(optLayer)
            OptionTypes.OptionTypes2.Add(optFile)
            OptionTypes.OptionTypes2.Add(optSolveRoutines)
            OptionTypes.OptionTypes2.Add(optLotJob)

            ' initialize ObjectCategories
            ObjectCategories = New ObjectCategoriesModel()

            ' initialize List of Drawings
            ListOfDrawings = New ListOfDrawingsModel()

            Options = New OptionToolModel()
            ' Only the directory of the current project file is used here, so an open current
            ' project is required before this view model is built.
            Dim fileMain As System.IO.FileInfo = New System.IO.FileInfo(ProjectBaseServices.Service.ProjectManager.CurrentProjectFileName.Path)
            ' The settings file is always garberen.xml beside the project file. It must be set
            ' before GetListOption runs, which reads it through GetProjectFiles and the
            ' settings-option methods.
            LspecFile = fileMain.DirectoryName + "\garberen.xml"
            Options.OptionTools = GetListOption()

            ' The detail pane starts on the main option view until a tool is selected and
            ' UpdateSelectedViewModel switches it.
            SelectedViewModel = New MainOptionTypeViewModel(Me)

            ' If the first scan produced no tools, FirstTime stays True. The next RefreshAll then
            ' resets and rebuilds the category and drawing lists as if it were the first run.
            If Options.OptionTools.Count > 0 Then
                FirstTime = False
            End If
        End Sub

        ''' <summary>
        ''' Get list of option tool
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function GetListOption() As ObservableCollection(Of OptionTool)
            ' Builds the complete tool list for the current filters. It opens the project and
            ' loads the settings XML once, then for each drawing IncludeDrawing accepts it reads
            ' the drawing and collects entity and layer options. Next it appends the settings-file
            ' options and sets SearchScope. Only Autodesk runtime exceptions are caught. Errors
            ' from XDocument.Load or other library calls propagate to the caller, which is the
            ' constructor or RefreshAll.
            Try
                LogService._logger.LogInformation($"{NameOf(OptionBrowserViewModel)}.{NameOf(GetListOption)} START", Nothing)
                ListOption = New ObservableCollection(Of OptionTool)
                ' During the first scan, the category and drawing lists start empty and are filled
                ' only from options actually found. On later scans they are left alone, so the
                ' user's check states carry over and drive IncludeElemCategory and IncludeDrawing.
                If FirstTime Then
                    ObjectCategories.Categories = New ObservableCollection(Of CategoryModel)
                    ListOfDrawings.Drawings = New ObservableCollection(Of DrawingModel)
                End If

                Dim projectBaseMgr As ProjectBaseManager = ProjectBaseServices.Service.ProjectManager
                ' The project is reopened for read on every scan rather than cached, so files
                ' added to the project since the last refresh are picked up.
                Dim prj As Project = projectBaseMgr.OpenProject(OpenMode.ForRead, projectBaseMgr.CurrentProjectFileName.Path)
                Dim files As ObservableCollection(Of FileModel) = New ObservableCollection(Of FileModel)(GetProjectFiles(prj))
                ' The rule document is parsed once per scan and passed to every OptRule so that
                ' each rule is validated against the same content. A missing or malformed file
                ' throws here, before any drawing is read.
                Dim xdoc As System.Xml.Linq.XDocument = System.Xml.Linq.XDocument.Load(LspecFile)
                ' The guard runs before any drawing or settings option is collected. If the
                ' working database is not a project file, the user is warned and an empty list is
                ' returned, with SearchScope left unchanged from the previous scan.
                If ActiveViewOnly Then
                    If Not prj.FileBelongToProject(HostApplicationServices.WorkingDatabase) Then
                        MessageBox.Show("Active drawing does not belong to project.", "Option Browser", MessageBoxButton.OK, MessageBoxImage.Exclamation)
                        Return ListOption
                    End If
                End If
                For Each projFile As FileModel In files
                    ' IncludeDrawing is called with the project-relative path. In active-view mode
                    ' it expands that path and compares it with the active document's name;
                    ' otherwise it checks the path against the drawing list.
                    If IncludeDrawing(projFile.FilePath, prj) Then
                        ' Scan this file. A drawing that fails to read or process is logged and
                        ' skipped, so the remaining drawings are still scanned.
                        Try
                        ' Database(False, True) creates an empty database with no document
                        ' attached. Using disposes it after each drawing, so only one side
                        ' database is open at a time and its file is released before the next one
                        ' is read.
                        Using db = New Database(False, True)
                            ' The stored path is relative to the project. Every ".\" is removed
                            ' and the rest is appended to ProjectLocation. Example: a location L
                            ' and ".\Sheets\A.dwg" give L + "Sheets\A.dwg". The same expansion is
                            ' repeated in IncludeDrawing and ActiveViewOnly_Click, so those three
                            ' places must stay consistent.
                            Dim filepath As String = prj.Configuration.ProjectLocation + Replace(projFile.FilePath, ".\", "")
                            ' OpenForReadAndAllShare lets the file stay open elsewhere, for
                            ' example in the editor, while it is read. No password is passed.
                            db.ReadDwgFile(filepath, FileOpenMode.OpenForReadAndAllShare, False, Nothing)
                            'get COMMON - OBJECT, PROPERTY, TEXT, LOCATION, POLY OPTION in DRAWING

                            For Each optionType As OptionTypeModel In OptionTypes.OptionTypes1
                                ' Checked entity types are processed in list order (object,
                                ' property, text, location, poly). Each one appends its tools to
                                ' ListOption against the same database.
                                If optionType.IsChecked Then
                                    GetListMainOption(optionType.Name, db, projFile, xdoc)
                                End If
                            Next
                            For Each optionType As OptionTypeModel In OptionTypes.OptionTypes2
                                If optionType.IsChecked Then
                                    'get LAYER OPTION in DRAWING
                                    If optionType.Name = TxtLayerOption Then
                                        ' Layer options are the only OptionTypes2 entries read
                                        ' from a drawing. The other three entries are deliberately
                                        ' skipped inside this loop.
                                        GetListLayerOption(db, projFile, xdoc)
                                    End If
                                End If
                            Next
                        End Using
                        Catch ex As Autodesk.AutoCAD.Runtime.Exception
                            ' Only Autodesk runtime exceptions are caught per drawing. A bad
                            ' drawing is logged with its relative path and the loop moves to the
                            ' next file. Tools already added from that drawing before the failure
                            ' stay in ListOption.
                            LogService._logger.LogWarning($"Error Details: {projFile.FilePath} | {ex.Message} | StackTrace: {ex.StackTrace}", Nothing)
                        End Try
                    End If
                Next projFile

                ' Every Add helper appends one category and one drawing entry per tool, so
                ' duplicates pile up. Example: three tools on Line entities in A.dwg add three
                ' "Line" entries and three A.dwg entries, which Distinct collapses according to
                ' CategoryComparer and DrawingComparer. A list of zero or one item is skipped.
                ' When the guard passes, the collection is replaced by a new one.
                If ObjectCategories.Categories.Count > 1 Then
                    ObjectCategories.Categories = New ObservableCollection(Of CategoryModel)(ObjectCategories.Categories.Distinct(New CategoryComparer))
                End If

                If ListOfDrawings.Drawings.Count > 1 Then
                    ListOfDrawings.Drawings = New ObservableCollection(Of DrawingModel)(ListOfDrawings.Drawings.Distinct(New DrawingComparer))
                End If

                ' The counter is reset only now, after the drawing loop. Settings-file options are
                ' therefore appended after all drawing options, and the last
                ' CountOptionInSettingsProject entries of ListOption are the settings ones.
                CountOptionInSettingsProject = 0
                'get OPTION in SETTING DIALOG
                For Each optionType As OptionTypeModel In OptionTypes.OptionTypes2
                    If optionType.IsChecked Then
                        'get FILE OPTION in SETTING DIALOG
                        If optionType.Name = TxtFileOption Then
                            ' Each settings reader appends matching tools and raises
                            ' CountOptionInSettingsProject by one per tool, which the SearchScope
                            ' branches below depend on.
                            GetListFileOption(xdoc)
                        End If
                        'get SOLVE ROUTINES OPTION in SETTING DIALOG
                        If optionType.IsChecked Then
                            If optionType.Name = TxtSolveRoutinesOption Then
                                GetListSolveRoutinesOption(xdoc)
                            End If
                        End If
                        'get LOT JOB OPTION in SETTING DIALOG
                        If optionType.IsChecked Then
                            If optionType.Name = TxtLotJobOption Then
                                GetListLotJobOption(xdoc)
                            End If
                        End If
                    End If
                Next

                'Get Search Scope
                SearchScope = ""

                ' The label has three branches: active view only, all drawings, or selected
                ' drawings. In each branch, ListOption.Count > CountOptionInSettingsProject means
                ' at least one drawing tool was found. Example: in active-view mode with 5 tools,
                ' 2 of them from settings, the label is the drawing name + " drawing And Settings
                ' dialog". If no tools were found at all, it stays empty.
                If ActiveViewOnly Then
                    If ListOption.Count > CountOptionInSettingsProject Then
                        ' MdiActiveDocument.Name is the document's full file name.
                        ' GetFileNameWithoutExtension reduces it to the bare drawing name for the
                        ' label.
                        SearchScope = Path.GetFileNameWithoutExtension(Core.Application.DocumentManager.MdiActiveDocument.Name) + " drawing"
                        If CountOptionInSettingsProject > 0 Then
                            SearchScope += " And Settings dialog"
                        End If
                    Else
                        If CountOptionInSettingsProject > 0 Then
                            SearchScope += " Settings dialog"
                        End If
                    End If
                Else
                    If ListOfDrawings.ShowAllDrawings Then
                        If ListOption.Count > CountOptionInSettingsProject Then
                            ' When all drawings are shown, the label names the project file rather
                            ' than a drawing count, and settings options are not mentioned even
                            ' when present.
                            SearchScope = projectBaseMgr.CurrentProjectFileName.Name + " project"
                        Else
                            If CountOptionInSettingsProject > 0 Then
                                SearchScope += " Settings dialog"
                            End If
                        End If
                    Else
                        If ListOption.Count > CountOptionInSettingsProject Then
                            ' With exactly one drawing checked, that drawing's base name is shown.
                            ' Otherwise the label shows the count, e.g. 3 checked gives "3
                            ' selected Drawing".
                            If ListOfDrawings.Drawings.Where(Function(drawing) drawing.IsChecked).Count = 1 Then
                                SearchScope = Path.GetFileNameWithoutExtension(ListOfDrawings.Drawings.Where(Function(checkedDrawing) checkedDrawing.IsChecked).ElementAtOrDefault(0).Name) + " drawing"
                            Else
                                SearchScope = ListOfDrawings.Drawings.Where(Function(drawing) drawing.IsChecked).Count & " selected Drawing"
                            End If
                            If CountOptionInSettingsProject > 0 Then
                                SearchScope += " And Settings dialog"
                            End If
                        Else
                            If CountOptionInSettingsProject > 0 Then
                                SearchScope += " Settings dialog"
                            End If
                        End If
                    End If
                End If
            Catch ex As Autodesk.AutoCAD.Runtime.Exception
                ' An Autodesk runtime failure outside the per-drawing handler (for example while
                ' opening the project) ends the scan. The tools collected so far are returned, and
                ' SearchScope keeps its previous value if the failure came before it was reset.
                LogService._logger.LogWarning($"Error Details: {ex.Message} | StackTrace: {ex.StackTrace}", Nothing)
                LogService._logger.LogInformation($"{NameOf(OptionBrowserViewModel)}.{NameOf(GetListOption)} END", Nothing)
                Return ListOption
            End Try
            LogService._logger.LogInformation($"{NameOf(OptionBrowserViewModel)}.{NameOf(GetListOption)} END", Nothing)
            Return ListOption
        End Function

        ''' <summary>
        ''' Get file options in world. This will be commit in Setting dialog
        ''' </summary>
        ''' <remarks></remarks>
        Public Sub GetListFileOption(xdoc As System.Xml.Linq.XDocument)
            LogService._logger.LogInformation($"{NameOf(OptionBrowserViewModel)}.{NameOf(GetListFileOption)} START", Nothing)
            ' File options are read through GarbeRenXml from LspecFile. The already parsed xdoc is
            ' used only for rule validation.
            Dim listFileOptions As ObservableCollection(Of FileOpt) = New ObservableCollection(Of FileOpt)(GarbeRenXml.GetFileOpts(LspecFile))
            For Each fileOption As FileOpt In listFileOptions
                'Create option description at first
                Dim opt_description As String = "Keep If " + fileOption.Rule
                Dim validRule As Boolean = False
                ' An option counts as valid if ValidRule returns a part for the keep rule or for
                ' any rename condition. One valid rule anywhere is enough.
                If Not String.IsNullOrEmpty(fileOption.Rule) Then
                    Dim oRule As OptRule = New OptRule(xdoc, fileOption.Rule)
                    Dim oPart As RulePart = oRule.ValidRule(xdoc)
                    If Not oPart Is Nothing Then
                        validRule = True
                    End If
                End If

                For Each fileCond As FileOptCond In fileOption.Conditions
                    If Not String.IsNullOrEmpty(fileCond.Rule) Then
                        If Not String.IsNullOrEmpty(opt_description) Then opt_description += vbCrLf
                        ' Each condition with a rule adds its own line. Example: Rule "A" and one
                        ' condition with rule "B" and name "X" give "Keep If A", a line break,
                        ' then "Rename If B Then X".
                        opt_description += "Rename If " + fileCond.Rule + " Then " + fileCond.Name
                        Dim oRule As OptRule = New OptRule(xdoc, fileCond.Rule)
                        Dim oPart As RulePart = oRule.ValidRule(xdoc)
                        If Not oPart Is Nothing Then
                            validRule = True
                        End If
                    End If
                Next

                ' The text filter is applied to the whole multi-line description, so a match in
                ' any keep or rename line keeps the option.
                If Not IncludeCondition(opt_description) Then Continue For

                Dim optTool As OptionTool = New OptionTool(Enums.OptionToolType.FileOption, opt_description, fileOption, validRule)

                ListOption.Add(optTool)
                CountOptionInSettingsProject += 1
            Next
            LogService._logger.LogInformation($"{NameOf(OptionBrowserViewModel)}.{NameOf(GetListFileOption)} END", Nothing)
        End Sub

        ''' <summary>
        ''' Get solve routines options in world. This will be commit in Setting dialog
        ''' </summary>
        ''' <remarks></remarks>
        Public Sub GetListSolveRoutinesOption(xdoc As System.Xml.Linq.XDocument)
            LogService._logger.LogInformation($"{NameOf(OptionBrowserViewModel)}.{NameOf(GetListSolveRoutinesOption)} START", Nothing)
            Dim listSolveRoutines As List(Of AcadSolveRoutine) = GarbeRenXml.GetSolveRoutines(LspecFile)
            For Each solveRoutine As AcadSolveRoutine In listSolveRoutines
                ' Unlike file options, the filter here is tested on the raw rule, and the raw rule
                ' is also used as the tool's description. A routine with an empty rule yields a
                ' tool that is never valid.
                If Not IncludeCondition(solveRoutine.Rule) Then Continue For
                Dim validRule As Boolean = False
                If Not String.IsNullOrEmpty(solveRoutine.Rule) Then
                    Dim oRule As OptRule = New OptRule(xdoc, solveRoutine.Rule)
                    Dim oPart As RulePart = oRule.ValidRule(xdoc)
                    If Not oPart Is Nothing Then
                        validRule = True
                    End If
                End If
                Dim optTool As OptionTool = New OptionTool(Enums.OptionToolType.SolveRoutinesOption, solveRoutine.Rule, solveRoutine, validRule)
                ListOption.Add(optTool)
                CountOptionInSettingsProject += 1
            Next
            LogService._logger.LogInformation($"{NameOf(OptionBrowserViewModel)}.{NameOf(GetListSolveRoutinesOption)} END", Nothing)
        End Sub

        ''' <summary>
        ''' Get lot job options in world. This will be commit in Setting dialog
        ''' </summary>
        ''' <remarks></remarks>
        Public Sub GetListLotJobOption(xdoc As System.Xml.Linq.XDocument)
            LogService._logger.LogInformation($"{NameOf(OptionBrowserViewModel)}.{NameOf(GetListLotJobOption)} START", Nothing)
            ' Lot sheets follow the same pattern as solve routines: filter on the raw rule,
            ' validate it against xdoc, and count each tool as a settings option.
            Dim listSheets As List(Of LotSheet) = GarbeRenXml.GetLotSheets(LspecFile)
            For Each sheet As LotSheet In listSheets
                If Not IncludeCondition(sheet.Rule) Then Continue For
                Dim validRule As Boolean = False
                If Not String.IsNullOrEmpty(sheet.Rule) Then
                    Dim oRule As OptRule = New OptRule(xdoc, sheet.Rule)
                    Dim oPart As RulePart = oRule.ValidRule(xdoc)
                    If Not oPart Is Nothing Then
                        validRule = True
                    End If
                End If
                Dim optTool As OptionTool = New OptionTool(Enums.OptionToolType.LotJobOption, sheet.Rule, sheet, validRule)
                ListOption.Add(optTool)
                CountOptionInSettingsProject += 1
            Next
            LogService._logger.LogInformation($"{NameOf(OptionBrowserViewModel)}.{NameOf(GetListLotJobOption)} END", Nothing)
        End Sub

        ''' <summary>
        ''' Get layer options in drawing
        ''' </summary>
        ''' <param name="db"></param>
        ''' <remarks></remarks>
        Public Sub GetListLayerOption(db As Database, ByVal file As FileModel, xdoc As Xml.Linq.XDocument)
            LogService._logger.LogInformation($"{NameOf(OptionBrowserViewModel)}.{NameOf(GetListLayerOption)} START", Nothing)
            Dim listLayers As List(Of LayerModel) = New List(Of LayerModel)
            ' Layers whose LayerTableRecord is dependent (those coming from external references)
            ' are dropped first. Only the drawing's own layers can produce layer options.
            For Each layer As LayerModel In DwgTools.GetLayers(db, True)
                If Not layer.LayerTableRecord.IsDependent Then
                    listLayers.Add(layer)
                End If
            Next

            For Each layer As LayerModel In listLayers
                ' A layer yields a tool only when it has a layer option with a non-empty keep
                ' rule. Layers with no option, or with an option but no rule, produce nothing.
                Dim layerOption As LayerOpt = DwgTools.GetLayerOpt(layer.LayerTableRecord)
                If (Not layerOption Is Nothing) Then
                    If String.IsNullOrEmpty(layerOption.Rule) Then
                        Continue For
                    Else
                        Dim opt_description As String = "Keep If " + layerOption.Rule
                        Dim validRule As Boolean = False
                        Dim oRule As OptRule = New OptRule(xdoc, layerOption.Rule)
                        Dim oPart As RulePart = oRule.ValidRule(xdoc)
                        If Not oPart Is Nothing Then
                            validRule = True
                        End If
                        ' The "Else If" line is added only when both the else-if rule and the
                        ' target layer name are set. Example: Rule "A", ElseIfRule "B", layer "L2"
                        ' give "Keep If A", a line break, "Else If B Then L2". Either rule
                        ' validating marks the option valid.
                        If Not String.IsNullOrEmpty(layerOption.ElseIfRule) AndAlso Not String.IsNullOrEmpty(layerOption.ElseIfLayer.Name) Then
                            opt_description += vbCrLf
                            opt_description += "Else If " + layerOption.ElseIfRule + " Then "
                            If Not String.IsNullOrEmpty(layerOption.ElseIfLayer.Name) Then
                                opt_description += layerOption.ElseIfLayer.Name
                            End If
                            oRule = New OptRule(xdoc, layerOption.ElseIfRule)
                            oPart = oRule.ValidRule(xdoc)
                            If Not oPart Is Nothing Then
                                validRule = True
                            End If
                        End If

                        ' The description is stored on the layer model before the filter runs, so
                        ' it is set even on layers the filter then drops.
                        layer.LayerOptDescription = opt_description
                        If Not IncludeCondition(opt_description) Then
                            Continue For
                        Else
                            layer.FileModel = file
                            ' The record's handle is kept as a string alongside the owning file,
                            ' so the tool can locate this layer in its drawing later without
                            ' holding the side database open.
                            layer.Handle = layer.LayerTableRecord.Handle.ToString
                            Dim layerOptionTool As OptionTool = New OptionTool(Enums.OptionToolType.LayerOption, layer.LayerOptDescription, layer, validRule)
                            layerOptionTool.FileModel = file
                            ListOption.Add(layerOptionTool)
                            ' Layer tools add a drawing entry during the first scan but no
                            ' category entry, so the category list holds only entity type names.
                            If FirstTime Then
                                Dim newDrawing As DrawingModel = New DrawingModel()
                                newDrawing.IsChecked = True
                                newDrawing.Name = file.FilePath
                                ListOfDrawings.Drawings.Add(newDrawing)
                            End If
                        End If
                    End If
                End If
            Next
            LogService._logger.LogInformation($"{NameOf(OptionBrowserViewModel)}.{NameOf(GetListLayerOption)} END", Nothing)
        End Sub

        ''' <summary>
        ''' Case-insensitive substring test. An empty or missing filter accepts everything. Example:
        ''' filter "wall" accepts a description containing "Keep If WALL_TYPE".
        ''' </summary>
        Private Function IncludeCondition(txt As String) As Boolean
            If String.IsNullOrEmpty(ConditionContains) Then
                Return True
            End If
            Return txt.ToLower.Contains(ConditionContains.ToLower)
        End Function

        ''' <summary>
        ''' Category names are .NET type names of entities (from GetType().Name). A name is accepted
        ''' when show-all is on, or when it equals a checked category ignoring case. With show-all
        ''' off and nothing checked, every entity option is dropped.
        ''' </summary>
        Private Function IncludeElemCategory(nameCategory As String) As Boolean
            If ObjectCategories.ShowAllCategories Then Return True
            For Each cate As CategoryModel In ObjectCategories.Categories
                If cate.IsChecked Then
                    If nameCategory.ToLower = cate.Name.ToLower Then
                        Return True
                    End If
                End If
            Next
            Return False
        End Function

        ''' <summary>
        ''' Active-view mode takes precedence and ignores the drawing list. It expands the relative
        ''' path the same way GetListOption does and compares it with the active document name,
        ''' ignoring case.
        ''' </summary>
        Private Function IncludeDrawing(filePath As String, prj As Project) As Boolean
            If ActiveViewOnly Then
                If (prj.Configuration.ProjectLocation + Replace(filePath, ".\", "")).ToLower = Core.Application.DocumentManager.MdiActiveDocument.Name.ToLower Then
                    Return True
                Else
                    Return False
                End If
            End If
            If Not ListOfDrawings.ShowAllDrawings Then
                ' The relative path is matched against DrawingModel.Name, which the Add helpers
                ' set from FileModel.FilePath. A drawing therefore becomes selectable only after a
                ' scan has found options in it.
                For Each drawing As DrawingModel In ListOfDrawings.Drawings
                    If drawing.IsChecked Then
                        If filePath.ToLower = drawing.Name.ToLower Then
                            Return True
                        End If
                    End If
                Next
                Return False
            Else
                Return True
            End If
        End Function

        ''' <summary>
        ''' Get list of all project file
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function GetProjectFiles(prj As Project) As List(Of FileModel)
            LogService._logger.LogInformation($"{NameOf(OptionBrowserViewModel)}.{NameOf(GetProjectFiles)} START", Nothing)
            Dim fileMain As System.IO.FileInfo = New System.IO.FileInfo(ProjectBaseServices.Service.ProjectManager.CurrentProjectFileName.Path)
            Dim settings As ProjectSettings = GarbeRenXml.GetProjectSettings(LspecFile)
            Dim listOfFiles = New List(Of FileModel)
            ' Collects files from three project file categories in turn, cast from the values 1, 2
            ' and 3. The order of the resulting list follows that category order.
            For i As Integer = 0 To 2
                Dim fileCat As FileCategory
                If (i = 0) Then
                    fileCat = CType(1, FileCategory)
                ElseIf (i = 1) Then
                    fileCat = CType(2, FileCategory)
                ElseIf (i = 2) Then
                    fileCat = CType(3, FileCategory)
                End If

                Dim files() As ProjectFile
                files = prj.GetFiles(fileCat)
                For Each prjFile As ProjectFile In files
                    ' Category entries are skipped, as are files whose first relative-category
                    ' folder is the solved or option-sets folder. Example: RelativeCategory
                    ' "X\Sub" has prefix "X". Files in those folders are never scanned.
                    If Not (prjFile.IsCategory) Then
                        Dim prefixFolder As String = prjFile.RelativeCategory.Split("\")(0)
                        If prefixFolder = GarbeRen.Common.GarbeRenDefaults.SolvedCategory Then Continue For
                        If prefixFolder = GarbeRen.Common.GarbeRenDefaults.OptionSetsCategory Then Continue For
                        Dim prjFileModel As FileModel = Nothing
                        ' The stored path is made relative to the project file. IncludeDrawing and
                        ' GetListOption later rejoin it with ProjectLocation after removing ".\",
                        ' so both sides depend on this format.
                        prjFileModel = New FileModel(prjFile.FileName, prjFile.Category, Tools.GetRelativePath(prjFile.DrawingFullPath, fileMain.FullName), CInt(prjFile.FileCategory), False)
                        listOfFiles.Add(prjFileModel)
                    End If
                Next
            Next
            LogService._logger.LogInformation($"{NameOf(OptionBrowserViewModel)}.{NameOf(GetProjectFiles)} END", Nothing)
            Return listOfFiles
        End Function

        ''' <summary>
        ''' Check all option type models and uncheck top most one
        ''' </summary>
        ''' <remarks></remarks>
        Public Sub OptionType_OnClick()
            LogService._logger.LogInformation($"{NameOf(OptionBrowserViewModel)}.{NameOf(OptionType_OnClick)} START", Nothing)
            ' Makes the "all types" box mirror the individual boxes. It is cleared as soon as any
            ' of the nine is unchecked and set when all are checked. Each clearing assignment is
            ' made while IsUserCheck is False, so ObjectTypeModel sees it as a programmatic
            ' change. The END log line is written only on the all-checked path.
            For Each oT As OptionTypeModel In OptionTypes.OptionTypes1
                If (Not oT.IsChecked) Then
                    OptionTypes.IsUserCheck = False
                    OptionTypes.ShowAllOptionTypes = False
                    OptionTypes.IsUserCheck = True
                    Return
                End If
            Next

            For Each oT As OptionTypeModel In OptionTypes.OptionTypes2
                If (Not oT.IsChecked) Then
                    OptionTypes.IsUserCheck = False
                    OptionTypes.ShowAllOptionTypes = False
                    OptionTypes.IsUserCheck = True
                    Return
                End If
            Next

            OptionTypes.ShowAllOptionTypes = True
            OptionTypes.IsUserCheck = True
            LogService._logger.LogInformation($"{NameOf(OptionBrowserViewModel)}.{NameOf(OptionType_OnClick)} END", Nothing)
        End Sub

        ''' <summary>
        ''' Check all category and uncheck top most one
        ''' </summary>
        ''' <remarks></remarks>
        Public Sub Category_OnClick()
            LogService._logger.LogInformation($"{NameOf(OptionBrowserViewModel)}.{NameOf(Category_OnClick)} START", Nothing)
            ' Same mirroring for categories. With an empty category list the loop finds nothing
            ' unchecked, so ShowAllCategories becomes True and IncludeElemCategory accepts every
            ' type.
            For Each obj As CategoryModel In ObjectCategories.Categories
                If (Not obj.IsChecked) Then
                    ObjectCategories.IsUserCheck = False
                    ObjectCategories.ShowAllCategories = False
                    ObjectCategories.IsUserCheck = True
                    Return
                End If
            Next
            ObjectCategories.ShowAllCategories = True
            LogService._logger.LogInformation($"{NameOf(OptionBrowserViewModel)}.{NameOf(Category_OnClick)} END", Nothing)
        End Sub

        Public Sub Drawing_OnClick()
            LogService._logger.LogInformation($"{NameOf(OptionBrowserViewModel)}.{NameOf(Drawing_OnClick)} START", Nothing)
            ' Any click on an individual drawing leaves active-view mode, so the drawing list is
            ' what IncludeDrawing uses on the next scan.
            ActiveViewOnly = False

            For Each obj As DrawingModel In ListOfDrawings.Drawings
                If (Not obj.IsChecked) Then
                    ListOfDrawings.IsUserCheck = False
                    ListOfDrawings.ShowAllDrawings = False
                    ListOfDrawings.IsUserCheck = True
                    Return
                End If
            Next
            ListOfDrawings.ShowAllDrawings = True
            ListOfDrawings.IsUserCheck = True
            LogService._logger.LogInformation($"{NameOf(OptionBrowserViewModel)}.{NameOf(Drawing_OnClick)} END", Nothing)
        End Sub

        Public Sub AllDrawing_OnClick()
            LogService._logger.LogInformation($"{NameOf(OptionBrowserViewModel)}.{NameOf(AllDrawing_OnClick)} START", Nothing)
            ' Only turning "all drawings" on clears active-view mode. Turning it off leaves
            ' ActiveViewOnly as it was.
            If ListOfDrawings.ShowAllDrawings = True Then
                ActiveViewOnly = False
            End If
            LogService._logger.LogInformation($"{NameOf(OptionBrowserViewModel)}.{NameOf(AllDrawing_OnClick)} END", Nothing)
        End Sub

        ''' <summary>
        ''' Open Rule Builder form
        ''' </summary>
        ''' <remarks></remarks>
        Public Sub RuleBuilder_Click()
            LogService._logger.LogInformation($"{NameOf(OptionBrowserViewModel)}.{NameOf(RuleBuilder_Click)} START", Nothing)
            ' The rule builder is seeded with the current filter text parsed as a rule.
            ' GetValueOrDefault treats a cancelled or undecided dialog as False, so
            ' ConditionContains changes only on confirmation. The new filter is applied at the
            ' next scan.
            Dim ruleBuilderDialog As RuleBuilder = New RuleBuilder(LspecFile)
            ruleBuilderDialog.Rule = New OptRule(LspecFile, ConditionContains)
            ruleBuilderDialog.OptGroups = GarbeRenXml.GetOptGroups(LspecFile, Nothing, Nothing, True)

            If Core.Application.ShowModalWindow(ruleBuilderDialog).GetValueOrDefault Then
                ConditionContains = ruleBuilderDialog.Rule.GetRuleString
            End If
            LogService._logger.LogInformation($"{NameOf(OptionBrowserViewModel)}.{NameOf(RuleBuilder_Click)} END", Nothing)
        End Sub

        ''' <summary>
        ''' Active just only one file at the document is active
        ''' </summary>
        ''' <remarks></remarks>
        Public Sub ActiveViewOnly_Click()
            LogService._logger.LogInformation($"{NameOf(OptionBrowserViewModel)}.{NameOf(ActiveViewOnly_Click)} START", Nothing)
            ' Runs after the toggle has already changed ActiveViewOnly. When it was turned on with
            ' no open documents, the user is warned and the toggle is reverted.
            If ActiveViewOnly = True Then
                If Core.Application.DocumentManager.Count = 0 Then
                    MessageBox.Show("Do not have any active document.", "Option Browser", MessageBoxButton.OK, MessageBoxImage.Exclamation)
                    ActiveViewOnly = False
                    Exit Sub
                End If
            End If

            Dim projectBaseMgr As ProjectBaseManager = ProjectBaseServices.Service.ProjectManager
            Dim prj As Project = projectBaseMgr.OpenProject(OpenMode.ForRead, projectBaseMgr.CurrentProjectFileName.Path)
            ' Turning the mode on clears show-all and unchecks every drawing except the one whose
            ' expanded path equals the active document. Turning it off leaves the drawing checks
            ' untouched.
            If ActiveViewOnly Then
                For Each drawing As DrawingModel In ListOfDrawings.Drawings
                    ListOfDrawings.IsUserCheck = False
                    ListOfDrawings.ShowAllDrawings = False
                    ListOfDrawings.IsUserCheck = True
                    drawing.IsChecked = False
                    If (prj.Configuration.ProjectLocation + Replace(drawing.Name, ".\", "")).ToLower = Core.Application.DocumentManager.MdiActiveDocument.Name.ToLower Then
                        drawing.IsChecked = True
                    End If
                Next
            End If
            LogService._logger.LogInformation($"{NameOf(OptionBrowserViewModel)}.{NameOf(ActiveViewOnly_Click)} END", Nothing)
        End Sub

        ''' <summary>
        ''' Call this function when selecting option tool is changed 
        ''' </summary>
        ''' <remarks></remarks>
        Public Sub UpdateSelectedViewModel()
            LogService._logger.LogInformation($"{NameOf(OptionBrowserViewModel)}.{NameOf(UpdateSelectedViewModel)} START", Nothing)
            ' The detail pane is chosen by the selected tool's display type. The five entity types
            ' and any unmatched type share MainOptionTypeViewModel, and layer and the three
            ' settings types get their own view models. Each call creates a new view model bound
            ' to this instance.
            Select Case Options.SelOptionTool.TypeDisplay
                Case "Object Option"
                    SelectedViewModel = New MainOptionTypeViewModel(Me)
                Case "Property Option"
                    SelectedViewModel = New MainOptionTypeViewModel(Me)
                Case "Text Option"
                    SelectedViewModel = New MainOptionTypeViewModel(Me)
                Case "Location Option"
                    SelectedViewModel = New MainOptionTypeViewModel(Me)
                Case "Poly Option"
                    SelectedViewModel = New MainOptionTypeViewModel(Me)
                Case "Layer Option"
                    SelectedViewModel = New LayerOptionTypeViewModel(Me)
                Case TxtFileOption
                    SelectedViewModel = New FileOptionTypeViewModel(Me)
                Case TxtSolveRoutinesOption
                    SelectedViewModel = New SolveRoutinesOptionTypeViewModel(Me)
                Case TxtLotJobOption
                    SelectedViewModel = New LotJobOptionTypeViewModel(Me)
                Case Else
                    SelectedViewModel = New MainOptionTypeViewModel(Me)
            End Select
            LogService._logger.LogInformation($"{NameOf(OptionBrowserViewModel)}.{NameOf(UpdateSelectedViewModel)} END", Nothing)
        End Sub

        ''' <summary>
        ''' Get list of main options: object/property/text/location/poly 
        ''' </summary>
        ''' <param name="typeOption"></param>
        ''' <param name="db"></param>
        ''' <remarks></remarks>
        Public Sub GetListMainOption(typeOption As String, db As Database, ByVal file As FileModel, xdoc As Xml.Linq.XDocument)
            LogService._logger.LogDebug($"{NameOf(OptionBrowserViewModel)}.{NameOf(GetListMainOption)}", Nothing)

            ' Dispatches on the toggle name. A name outside the five entity constants does
            ' nothing.
            If (typeOption = TxtObjectOption) Then
                ProcessObjectOptions(db, file, xdoc)
            ElseIf (typeOption = TxtPropertyOption) Then
                ProcessPropertyOptions(db, file, xdoc)
            ElseIf (typeOption = TxtTextOption) Then
                ProcessTextOptions(db, file, xdoc)
            ElseIf (typeOption = TxtLocationOption) Then
                ProcessLocationOptions(db, file, xdoc)
            ElseIf (typeOption = TxtPolyOption) Then
                ProcessPolyOptions(db, file, xdoc)
            End If
        End Sub


#Region "Object Options"

        Private Sub ProcessObjectOptions(db As Database, ByVal file As FileModel, xdoc As Xml.Linq.XDocument)
            LogService._logger.LogDebug($"{NameOf(OptionBrowserViewModel)}.{NameOf(ProcessObjectOptions)}", Nothing)
            Dim opts As List(Of ObjectOpt) = New List(Of ObjectOpt)
            ' Entities are regrouped so that those sharing an option (as judged by FindDuplicate)
            ' end up in one ObjectOpt. Example: three entities, two with identical rules, give two
            ' ObjectOpts, one holding two entities. Each group then becomes a single tool.
            For Each oj As ObjectOpt In DwgTools.GetAllObjectOpts(Nothing, False, db) 'This collection of ObjectOpts is specific only to those that exist in the current drawing
                Dim ent As Entity = oj.Ent
                ' The filter here is tested on the keep rule and else-if rule joined with no
                ' separator. Example: "A=1" and "B=2" are tested as "A=1B=2", so a search text
                ' spanning the join such as "1B" also matches. Object options are filtered before
                ' grouping, unlike the other types.
                If Not IncludeCondition(oj.Rule + oj.ElseIfRule) Then Continue For
                If Not IncludeElemCategory(ent.GetType().Name) Then Continue For

                'Rebuild ObjectOpts, one for each unique rule/elseIfRule/elseIfLayer in the AllObjectOpts list
                Dim newObjectOpt As ObjectOpt = DwgTools.GetObjectOpt(ent, db)

                Dim objOpt As ObjectOpt = newObjectOpt.FindDuplicate(opts, False, Nothing)
                If objOpt Is Nothing Then
                    newObjectOpt.Ents.Add(ent)
                    opts.Add(newObjectOpt)
                Else
                    objOpt.Ents.Add(ent)
                End If
            Next

            'For each unique ObjectOpt (unique based on its rule/elseifrule/elseiflayer)
            'Add them as compliance tools in the optionbrowser dialog
            For Each opt As ObjectOpt In opts
                AddObjectOptionTool(opt, file, xdoc)
            Next
        End Sub

        Private Sub AddObjectOptionTool(opt As ObjectOpt, ByVal file As FileModel, xdoc As Xml.Linq.XDocument)
            LogService._logger.LogDebug($"{NameOf(OptionBrowserViewModel)}.{NameOf(AddObjectOptionTool)}", Nothing)
            'For a particular type of tool, just one option will apply to potentially many entities.
            'For example, one Object option will possibly apply to many autocad entities
            'So, when adding that option, all entities that this option acts on must also be associated with it
            Dim elems As List(Of ElementModel) = New List(Of ElementModel)
            ' Each entity in the group becomes one element of the tool. opt.Element is overwritten
            ' on every pass and ends as the last entity's element, which is where the first-scan
            ' category and drawing entries below get their names.
            For Each ent As Entity In opt.Ents
                opt.Element = New ElementModel
                opt.Element.FileModel = file
                opt.Element.Category = ent.GetType().Name
                opt.Element.Id = ent.ObjectId.ToString()
                opt.Element.Handle = ent.ObjectId.Handle.ToString
                elems.Add(opt.Element)
            Next

            Dim validRule As Boolean = False
            Dim oRule As OptRule = New OptRule(xdoc, opt.Rule)
            Dim oPart As RulePart = oRule.ValidRule(xdoc)
            If Not oPart Is Nothing Then
                validRule = True
            End If
            ' The else-if rule is validated even when empty. The option is valid if either rule
            ' validates.
            oRule = New OptRule(xdoc, opt.ElseIfRule)
            oPart = oRule.ValidRule(xdoc)
            If Not oPart Is Nothing Then
                validRule = True
            End If
            Dim description As String = "Keep If " + opt.Rule
            ' AndAlso binds tighter than OrElse, so the "Else If" line is added either when both
            ' an else-if rule and a layer name exist, or whenever ReleaseAnchor is set. Example:
            ' Rule "A", ElseIfRule "B", layer "L", ReleaseAnchor True give "Keep If A", a line
            ' break, "Else If B Then L + RELEASE".
            If Not String.IsNullOrEmpty(opt.ElseIfRule) AndAlso Not String.IsNullOrEmpty(opt.ElseIfLayer.Name) OrElse opt.ReleaseAnchor = True Then
                description += vbCrLf
                description += "Else If " + opt.ElseIfRule + " Then "
                If Not String.IsNullOrEmpty(opt.ElseIfLayer.Name) Then
                    description += opt.ElseIfLayer.Name
                End If
                If (opt.ReleaseAnchor = True AndAlso Not String.IsNullOrEmpty(opt.ElseIfLayer.Name)) Then
                    description += " + RELEASE"
                End If
            End If

            Dim optTool As OptionTool = New OptionTool(Enums.OptionToolType.ObjectOption, description, elems, validRule)
            optTool.FileModel = file
            ListOption.Add(optTool)
            If FirstTime Then
                Dim newCategory As CategoryModel = New CategoryModel()
                newCategory.IsChecked = True
                newCategory.Name = opt.Element.Category
                ObjectCategories.Categories.Add(newCategory)

                Dim newDrawing As DrawingModel = New DrawingModel()
                newDrawing.IsChecked = True
                newDrawing.Name = opt.Element.FileModel.FilePath
                ListOfDrawings.Drawings.Add(newDrawing)
            End If
        End Sub

#End Region

#Region "Property Options"

        Private Sub ProcessPropertyOptions(db As Database, ByVal file As FileModel, xdoc As Xml.Linq.XDocument)
            LogService._logger.LogDebug($"{NameOf(OptionBrowserViewModel)}.{NameOf(ProcessPropertyOptions)}", Nothing)
            Dim opts As List(Of PropertyOpt) = New List(Of PropertyOpt)
            ' Property options are grouped like object options, but without a text filter at this
            ' stage. The filter is applied later to the built description, and FindDuplicate also
            ' receives the database.
            For Each oj As PropertyOpt In DwgTools.GetAllPropertyOpts(Nothing, False, db)
                Dim ent As Entity = oj.Ent
                If Not IncludeElemCategory(ent.GetType().Name) Then Continue For
                'Rebuild PropertyOpts, one for each unique rule/elseIfRule/elseIfLayer in the AllObjectOpts list
                Dim newPropertyOpt As PropertyOpt = DwgTools.GetPropertyOpt(ent, db)
                Dim propOpt As PropertyOpt = newPropertyOpt.FindDuplicate(opts, False, Nothing, db)
                If propOpt Is Nothing Then
                    newPropertyOpt.Ents.Add(ent)
                    opts.Add(newPropertyOpt)
                Else
                    propOpt.Ents.Add(ent)
                End If
            Next
            For Each opt As PropertyOpt In opts
                AddPropertyOptionTool(opt, file, xdoc)
            Next
        End Sub

        Private Sub AddPropertyOptionTool(opt As PropertyOpt, ByVal file As FileModel, xdoc As Xml.Linq.XDocument)
            LogService._logger.LogDebug($"{NameOf(OptionBrowserViewModel)}.{NameOf(AddPropertyOptionTool)}", Nothing)
            Dim description As String = ""
            For Each cond As PropertyOptCond In opt.Conditions
                If String.IsNullOrEmpty(cond.Rule) Then
                    Continue For
                Else
                    If Not String.IsNullOrEmpty(description) Then description += vbCrLf
                    ' Each condition with a rule adds one line. Example: rule "R1", property
                    ' "Width", value "5" give "If R1 Then Width = 5". Conditions with empty rules
                    ' are left out of the text.
                    description += "If " + cond.Rule + " Then " + cond.SelProperty.Name + " = " + cond.OptValue
                End If
            Next
            If Not IncludeCondition(description) Then Return
            Dim elems As List(Of ElementModel) = New List(Of ElementModel)
            For Each ent As Entity In opt.Ents
                opt.Element = New ElementModel
                opt.Element.FileModel = file
                opt.Element.Category = ent.GetType().Name
                opt.Element.Id = ent.ObjectId.ToString()
                opt.Element.Handle = ent.ObjectId.Handle.ToString
                elems.Add(opt.Element)
            Next
            Dim validRule As Boolean = False
            ' Validation walks every condition, including those with empty rules that were left
            ' out of the description, and stops at the first one that validates.
            For Each cond As PropertyOptCond In opt.Conditions
                Dim oRule As OptRule = New OptRule(xdoc, cond.Rule)
                Dim oPart As RulePart = oRule.ValidRule(xdoc)
                If Not oPart Is Nothing Then
                    validRule = True
                    Exit For
                End If
            Next
            Dim optTool As OptionTool = New OptionTool(Enums.OptionToolType.PropertyOption, description, elems, validRule)
            optTool.FileModel = file
            ListOption.Add(optTool)
            If FirstTime Then
                Dim newCategory As CategoryModel = New CategoryModel()
                newCategory.IsChecked = True
                newCategory.Name = opt.Element.Category
                ObjectCategories.Categories.Add(newCategory)

                Dim newDrawing As DrawingModel = New DrawingModel()
                newDrawing.IsChecked = True
                newDrawing.Name = opt.Element.FileModel.FilePath
                ListOfDrawings.Drawings.Add(newDrawing)
            End If
        End Sub

#End Region

#Region "Text Options"

        Private Sub ProcessTextOptions(db As Database, ByVal file As FileModel, xdoc As Xml.Linq.XDocument)
            LogService._logger.LogDebug($"{NameOf(OptionBrowserViewModel)}.{NameOf(ProcessTextOptions)}", Nothing)
            Dim opts As List(Of TextOpt) = New List(Of TextOpt)

            ' Project settings are read from the settings file once per drawing and passed to
            ' FindDuplicate. Text options are the only type grouped with those settings and with
            ' the True flag.
            Dim mySettings As ProjectSettings = GarbeRenXml.GetProjectSettings(LspecFile)

            For Each textOption As TextOpt In DwgTools.GetAllTextOpts(Nothing, False, db)
                Dim ent As Entity = textOption.Ent
                If Not IncludeElemCategory(ent.GetType().Name) Then Continue For
                'Rebuild TextOpts, one for each unique rule/elseIfRule/elseIfLayer in the AllObjectOpts list
                Dim optionTextNew As TextOpt = DwgTools.GetTextOpt(ent, db)

                Dim textOptFind As TextOpt = optionTextNew.FindDuplicate(opts, True, mySettings)
                If textOptFind Is Nothing Then
                    optionTextNew.Ents.Add(ent)
                    opts.Add(optionTextNew)
                Else
                    textOptFind.Ents.Add(ent)
                End If
            Next

            For Each opt As TextOpt In opts
                AddTextOptionTool(opt, file, xdoc)
            Next
        End Sub

        Private Sub AddTextOptionTool(opt As TextOpt, ByVal file As FileModel, xdoc As Xml.Linq.XDocument)
            LogService._logger.LogDebug($"{NameOf(OptionBrowserViewModel)}.{NameOf(AddTextOptionTool)}", Nothing)
            Dim description As String = ""
            For Each cond As TextOptCond In opt.Conditions
                If String.IsNullOrEmpty(cond.Rule) Then
                    Continue For
                Else
                    ' AppendTextOption adds one to three lines per condition. The filter then runs
                    ' on the full description, so a group is dropped when no line contains the
                    ' search text.
                    description = AppendTextOption(description, cond)
                End If
            Next

            If Not IncludeCondition(description) Then Return

            Dim elems As List(Of ElementModel) = New List(Of ElementModel)
            For Each ent As Entity In opt.Ents
                opt.Element = New ElementModel With {.FileModel = file, .Category = ent.GetType().Name, .Id = ent.ObjectId.ToString(), .Handle = ent.ObjectId.Handle.ToString}
                elems.Add(opt.Element)
            Next

            Dim validRule As Boolean = False
            For Each cond As TextOptCond In opt.Conditions
                Dim oRule As OptRule = New OptRule(xdoc, cond.Rule)
                Dim oPart As RulePart = oRule.ValidRule(xdoc)
                If Not oPart Is Nothing Then
                    validRule = True
                    Exit For
                End If
            Next

            Dim optTool As OptionTool = New OptionTool(Enums.OptionToolType.TextOption, description, elems, validRule)
            optTool.FileModel = file
            ListOption.Add(optTool)
            If FirstTime Then
                Dim newCategory As CategoryModel = New CategoryModel With {.IsChecked = True, .Name = opt.Element.Category}
                ObjectCategories.Categories.Add(newCategory)
                Dim newDrawing As DrawingModel = New DrawingModel With {.IsChecked = True, .Name = opt.Element.FileModel.FilePath}
                ListOfDrawings.Drawings.Add(newDrawing)
            End If
        End Sub

        ''' <summary>
        ''' Builds lines in the order prefix, replacement text, suffix, each only when set. Example:
        ''' rule R, prefix "P", ReplaceText with text "T", empty suffix give "If R Then PREFIX = P",
        ''' a line break, "If R Then TEXT = T". A condition with none of the three adds nothing.
        ''' </summary>
        Private Function AppendTextOption(txt As String, cond As TextOptCond) As String
            LogService._logger.LogDebug($"{NameOf(OptionBrowserViewModel)}.{NameOf(AppendTextOption)}", Nothing)
            Dim description As String = txt
            If Not String.IsNullOrEmpty(cond.Prefix) Then
                If Not String.IsNullOrEmpty(description) Then description += vbCrLf
                description += String.Format("If {0} Then PREFIX = {1}", cond.Rule, cond.Prefix)
            End If
            If (cond.ReplaceText) Then
                If Not String.IsNullOrEmpty(description) Then description += vbCrLf
                description += String.Format("If {0} Then TEXT = {1}", cond.Rule, cond.Text)
            End If
            If Not String.IsNullOrEmpty(cond.Suffix) Then
                If Not String.IsNullOrEmpty(description) Then description += vbCrLf
                description += String.Format("If {0} Then SUFFIX = {1}", cond.Rule, cond.Suffix)
            End If
            Return description
        End Function

#End Region

#Region "Location Options"

        Private Sub ProcessLocationOptions(db As Database, ByVal file As FileModel, xdoc As Xml.Linq.XDocument)
            LogService._logger.LogDebug($"{NameOf(OptionBrowserViewModel)}.{NameOf(ProcessLocationOptions)}", Nothing)
            ' Location options are not grouped. Each LocationOpt holds a single entity and becomes
            ' its own tool.
            For Each opt As LocationOpt In DwgTools.GetAllLocationOpt(Nothing, False, db)
                AddLocationOptionTool(opt, file, xdoc)
            Next
        End Sub

        Private Sub AddLocationOptionTool(opt As LocationOpt, ByVal file As FileModel, xdoc As Xml.Linq.XDocument)
            LogService._logger.LogDebug($"{NameOf(OptionBrowserViewModel)}.{NameOf(AddLocationOptionTool)}", Nothing)
            Dim description As String = ""
            For Each cond As LocationOptCond In opt.Conditions
                If String.IsNullOrEmpty(cond.Rule) Then
                    Continue For
                Else
                    If Not String.IsNullOrEmpty(description) Then description += vbCrLf
                    ' The description is just the non-empty condition rules, one per line, with no
                    ' "If" or "Keep If" wording.
                    description += cond.Rule
                End If
            Next

            If Not IncludeCondition(description) Then Return

            Dim elems As List(Of ElementModel) = New List(Of ElementModel)
            opt.Element = New ElementModel
            opt.Element.FileModel = file
            opt.Element.Category = opt.Ent.GetType().Name
            opt.Element.Id = opt.Ent.ObjectId.ToString()
            opt.Element.Handle = opt.Ent.ObjectId.Handle.ToString
            elems.Add(opt.Element)
            ' The category filter runs after opt.Element is built, so an option dropped here still
            ' has its Element set. Only options that also pass this check produce a tool and
            ' first-scan filter entries.
            If Not IncludeElemCategory(opt.Ent.GetType().Name) Then Return
            Dim validRule As Boolean = False
            For Each cond As LocationOptCond In opt.Conditions
                Dim oRule As OptRule = New OptRule(xdoc, cond.Rule)
                Dim oPart As RulePart = oRule.ValidRule(xdoc)
                If Not oPart Is Nothing Then
                    validRule = True
                    Exit For
                End If
            Next
            Dim optTool As OptionTool = New OptionTool(Enums.OptionToolType.LocationOption, description, elems, validRule)
            optTool.FileModel = file
            ListOption.Add(optTool)
            If FirstTime Then
                Dim newCategory As CategoryModel = New CategoryModel With {.IsChecked = True, .Name = opt.Element.Category}
                ObjectCategories.Categories.Add(newCategory)

                Dim newDrawing As DrawingModel = New DrawingModel With {.IsChecked = True, .Name = opt.Element.FileModel.FilePath}
                ListOfDrawings.Drawings.Add(newDrawing)
            End If
        End Sub
#End Region

#Region "Poly Options"

        Private Sub ProcessPolyOptions(db As Database, ByVal file As FileModel, xdoc As Xml.Linq.XDocument)
            LogService._logger.LogDebug($"{NameOf(OptionBrowserViewModel)}.{NameOf(ProcessPolyOptions)}", Nothing)
            ' Poly options are handled one per PolyOpt like location options, keyed on the
            ' option's polyline instead of a generic entity.
            For Each opt As PolyOpt In DwgTools.GetAllPolyOpts(Nothing, False, db)
                AddPolyOptionTool(opt, file, xdoc)
            Next
        End Sub

        Private Sub AddPolyOptionTool(opt As PolyOpt, ByVal file As FileModel, xdoc As Xml.Linq.XDocument)
            LogService._logger.LogDebug($"{NameOf(OptionBrowserViewModel)}.{NameOf(AddPolyOptionTool)}", Nothing)
            Dim description As String = ""
            For Each cond As PolyOptCond In opt.Conditions
                If String.IsNullOrEmpty(cond.Rule) Then
                    Continue For
                Else
                    If Not String.IsNullOrEmpty(description) Then description += vbCrLf
                    description += cond.Rule
                End If
            Next

            If Not IncludeCondition(description) Then Return

            Dim elems As List(Of ElementModel) = New List(Of ElementModel)
            opt.Element = New ElementModel
            opt.Element.FileModel = file
            ' Category, id and handle come from the polyline. The category filter therefore
            ' compares the polyline's type name.
            opt.Element.Category = opt.Polyline.GetType().Name
            opt.Element.Id = opt.Polyline.ObjectId.ToString()
            opt.Element.Handle = opt.Polyline.ObjectId.Handle.ToString
            elems.Add(opt.Element)
            If Not IncludeElemCategory(opt.Polyline.GetType().Name) Then Return
            Dim validRule As Boolean = False
            For Each cond As PolyOptCond In opt.Conditions
                Dim oRule As OptRule = New OptRule(xdoc, cond.Rule)
                Dim oPart As RulePart = oRule.ValidRule(xdoc)
                If Not oPart Is Nothing Then
                    validRule = True
                    Exit For
                End If
            Next
            Dim optTool As OptionTool = New OptionTool(Enums.OptionToolType.PolyOption, description, elems, validRule)
            optTool.FileModel = file
            ListOption.Add(optTool)
            If FirstTime Then
                Dim newCategory As CategoryModel = New CategoryModel With {.IsChecked = True, .Name = opt.Element.Category}
                ObjectCategories.Categories.Add(newCategory)
                Dim newDrawing As DrawingModel = New DrawingModel With {.IsChecked = True, .Name = opt.Element.FileModel.FilePath}
                ListOfDrawings.Drawings.Add(newDrawing)
            End If
        End Sub

#End Region

#Region "Option Browser Command"

        ''' <summary>
        ''' Each read of the property returns a new RelayCommand wired to the two methods below. No
        ''' command state is kept between reads.
        ''' </summary>
        Public ReadOnly Property EditOptionToolCommand As ICommand
            Get
                Return New RelayCommand(AddressOf EditOptionToolCommand_Execute,
                    AddressOf EditOptionToolCommand_CanExecute)
            End Get
        End Property

        Private Function EditOptionToolCommand_CanExecute(obj As Object) As Boolean
            ' Editing needs exactly one selected tool of one of the nine known display types.
            ' Entity types are listed by their display strings, and the settings types by the
            ' shared constants.
            If Options.SelOptionTools.Count = 1 Then
                If Options.SelOptionTool.TypeDisplay = "Object Option" OrElse Options.SelOptionTool.TypeDisplay = "Property Option" OrElse
                Options.SelOptionTool.TypeDisplay = "Text Option" OrElse Options.SelOptionTool.TypeDisplay = "Location Option" OrElse
                Options.SelOptionTool.TypeDisplay = "Poly Option" OrElse
                Options.SelOptionTool.TypeDisplay = "Layer Option" OrElse Options.SelOptionTool.TypeDisplay = TxtSolveRoutinesOption OrElse
                Options.SelOptionTool.TypeDisplay = TxtLotJobOption OrElse Options.SelOptionTool.TypeDisplay = TxtFileOption Then Return True
            Else
                Return False
            End If
            Return False
        End Function

        Public Sub EditOptionToolCommand_Execute(obj As Object)
            LogService._logger.LogInformation($"{NameOf(OptionBrowserViewModel)}.{NameOf(EditOptionToolCommand_Execute)} START", Nothing)

            ' Routes by display type. Entity tools pass their element list, layer tools their
            ' layer model, and settings tools their FileOpt, AcadSolveRoutine or LotSheet. A type
            ' outside these lists reaches no branch and does nothing.
            If Options.SelOptionTool.TypeDisplay = "Object Option" OrElse Options.SelOptionTool.TypeDisplay = "Property Option" OrElse
                Options.SelOptionTool.TypeDisplay = "Text Option" OrElse Options.SelOptionTool.TypeDisplay = "Location Option" OrElse
                Options.SelOptionTool.TypeDisplay = "Poly Option" Then

                OptionBrowserTool.EditMainOptionTool(Me, Options.SelOptionTool.Elems)
            End If
            If Options.SelOptionTool.TypeDisplay = "Layer Option" Then
                OptionBrowserTool.EditLayerOptionInSettingDialog(Me, Options.SelOptionTool.Layer)
            End If
            If Options.SelOptionTool.TypeDisplay = TxtSolveRoutinesOption Then
                OptionBrowserTool.EditSolveRoutinesOptionInSettingDialog(Me, Options.SelOptionTool.AcadSolveRoutine)
            End If
            If Options.SelOptionTool.TypeDisplay = TxtLotJobOption Then
                OptionBrowserTool.EditLotJobOptionInSettingDialog(Me, Options.SelOptionTool.LotSheet)
            End If
            If Options.SelOptionTool.TypeDisplay = TxtFileOption Then
                OptionBrowserTool.EditFileOptionInSettingDialog(Me, Options.SelOptionTool.FileOption)
            End If
            LogService._logger.LogInformation($"{NameOf(OptionBrowserViewModel)}.{NameOf(EditOptionToolCommand_Execute)} END", Nothing)
        End Sub

        Public ReadOnly Property RemoveOptionToolCommand As ICommand
            Get
                Return New RelayCommand(AddressOf RemoveOptionToolCommand_Execute,
                    AddressOf RemoveOptionToolCommand_CanExecute)
            End Get
        End Property

        Private Function RemoveOptionToolCommand_CanExecute(obj As Object) As Boolean
            ' Removal is allowed when anything is selected, but only the primary selected tool's
            ' type is checked. The rest of the selection is routed one by one in the execute
            ' method.
            If Options.SelOptionTools.Count > 0 Then
                If Options.SelOptionTool.TypeDisplay = "Object Option" OrElse Options.SelOptionTool.TypeDisplay = "Property Option" OrElse
                Options.SelOptionTool.TypeDisplay = "Text Option" OrElse Options.SelOptionTool.TypeDisplay = "Location Option" OrElse
                Options.SelOptionTool.TypeDisplay = "Poly Option" OrElse
                Options.SelOptionTool.TypeDisplay = "Layer Option" OrElse Options.SelOptionTool.TypeDisplay = TxtSolveRoutinesOption OrElse
                Options.SelOptionTool.TypeDisplay = TxtLotJobOption OrElse Options.SelOptionTool.TypeDisplay = TxtFileOption Then Return True
            Else
                Return False
            End If
            Return False
        End Function

        Public Sub RemoveOptionToolCommand_Execute(obj As Object)
            LogService._logger.LogInformation($"{NameOf(OptionBrowserViewModel)}.{NameOf(RemoveOptionToolCommand_Execute)} START", Nothing)

            Dim message As String = ""
            ' The confirmation shows the number of selected tools. Declining skips the loop
            ' entirely.
            message = "Remove (" + CStr(Options.SelOptionTools.Count) + ") selected 'Option Tools' from project?"
            If MessageBox.Show(message, "GarbeRen", MessageBoxButton.YesNo, MessageBoxImage.Question) =
                MessageBoxResult.Yes Then
                ' Each selected tool is routed by its own display type, so a mixed selection sends
                ' each tool to its matching remove routine. No rescan happens here.
                For Each item As OptionTool In Options.SelOptionTools
                    If item.TypeDisplay = "Object Option" OrElse item.TypeDisplay = "Property Option" OrElse
                        item.TypeDisplay = "Text Option" OrElse item.TypeDisplay = "Location Option" OrElse
                        item.TypeDisplay = "Poly Option" Then

                        OptionBrowserTool.RemoveMainOptionTool(Me, item, item.Elems)
                    End If
                    If item.TypeDisplay = "Layer Option" Then
                        OptionBrowserTool.RemoveLayerOptionInSettingDialog(Me, item, item.Layer)
                    End If
                    If item.TypeDisplay = TxtSolveRoutinesOption Then
                        OptionBrowserTool.RemoveSolveRoutinesOptionInSettingDialog(Me, item.AcadSolveRoutine)
                    End If
                    If item.TypeDisplay = TxtLotJobOption Then
                        OptionBrowserTool.RemoveLotJobOptionInSettingDialog(Me, item.LotSheet)
                    End If
                    If item.TypeDisplay = TxtFileOption Then
                        OptionBrowserTool.RemoveFileOptionInSettingDialog(Me, item.FileOption)
                    End If
                Next
            End If
            LogService._logger.LogInformation($"{NameOf(OptionBrowserViewModel)}.{NameOf(RemoveOptionToolCommand_Execute)} END", Nothing)
        End Sub

        ''' <summary>
        ''' Refresh all tool in OptionBrowserDialog
        ''' </summary>
        ''' <remarks></remarks>
        Public Sub RefreshAll(Optional clickButton As Boolean = False)
            LogService._logger.LogInformation($"{NameOf(OptionBrowserViewModel)}.{NameOf(RefreshAll)} START", Nothing)
            ' The document check applies only to button clicks in active-view mode. Programmatic
            ' refreshes skip it.
            If clickButton = True Then
                If ActiveViewOnly = True Then
                    If Core.Application.DocumentManager.Count = 0 Then
                        MessageBox.Show("Do not have any active document.", "Option Browser", MessageBoxButton.OK, MessageBoxImage.Exclamation)
                        Exit Sub
                    End If
                End If
            End If
            ' A fresh OptionToolModel is assigned before the scan so bindings pick up the new list
            ' along with a cleared selection. The detail pane is then reset to the main view,
            ' since the previously selected tool no longer exists.
            Options = New OptionToolModel()
            Options.OptionTools = GetListOption()
            SelectedViewModel = New MainOptionTypeViewModel(Me)
            LogService._logger.LogInformation($"{NameOf(OptionBrowserViewModel)}.{NameOf(RefreshAll)} END", Nothing)
        End Sub
#End Region

    End Class
End Namespace
