' Backs a WPF dialog that copies a folder holding an .apj project to a chosen output folder and
' converts its option data in the copy. MigrateCommand_Execute drives each run in a fixed order:
' it validates the paths, optionally builds a code mapping through OptionCodeRemapDlg, clones the
' folder, writes option groups, selections and option sets into garberen.xml, then rewrites the
' extension dictionaries of the project's drawings. The XML steps read from the source folder and
' write to the copy. _codeMapping is assigned once per run before any write step, and
' ReplaceOptionCode and ReplaceOptionCodesInRule read it wherever a code is carried over. Progress
' is reported through dependency properties, with a WakeUp call on the dialog after each change.
Imports System.IO
Imports System.IO.Path
Imports System.Windows
Imports System.Windows.Input
Imports System.Collections.ObjectModel
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.Aec.Project
Imports GarbeRen.Common
Imports GarbeRen.Common.Models
Imports GarbeRen.Acad.Common
Imports GarbeRen.Acad.Common.Helpers
Imports GarbeRen.Acad.Common.Models
Imports GarbeRen.Acad.BP2LSA.Models
Imports GarbeRen.Acad.BP2LSA.Views
Imports GarbeRen.Acad.BP2LSA.DI
Imports GarbeRen.Logging
Imports GarbeRen.Logging.LogService

Namespace ViewModel
    ''' <summary>
    ''' Inherits DependencyObject so the bindable state lives in the dependency properties
    ''' registered below, while the public Ck* and Path* fields hold plain copies that the migration
    ''' steps read.
    ''' </summary>
    Public Class Bp2LsaViewModel
        Inherits DependencyObject

        ''' <summary>
        ''' Folder holding the selected .apj, set from InputPath when a run starts; CloneProject,
        ''' RemapOptionSel and RemapOptionSet read from it.
        ''' </summary>
        Public PathFolderBp As String
        ''' <summary>
        ''' Target folder of the copy: OutPutPath plus the source folder's name, replaced by
        ''' CloneProject with a numbered name when that folder already exists. RemapOptionSel,
        ''' RemapOptionSet and MigrateAllOption all work inside it, so it must be final before they
        ''' run.
        ''' </summary>
        Public PathProjectLsa As String

        ''' <summary>
        ''' Copies of the checkbox properties taken at the start of MigrateCommand_Execute; the step
        ''' methods and MigrateAllOption test these fields, not the dependency properties.
        ''' </summary>
        Public CkRemapOptionName As Boolean
        Public CkRemapOptionSet As Boolean
        Public CkMigrateObjectOption As Boolean
        Public CkMigratePropertyOption As Boolean
        Public CkMigratePolyOption As Boolean

        ''' <summary>
        ''' Names of the sub-dictionary and Xrecord looked up in each entity's extension dictionary.
        ''' The style and connection Xrecords are numbered from 1 by appending the index, e.g.
        ''' StyleOption1, StyleOption2, Connection1.
        ''' </summary>
        Private Const SingleOptionDictName As String = "SingleOption"
        Private Const SingleOptionXrecName As String = "SingleOption"
        Private Const StyleOptionDictName As String = "StyleOptions"
        Private Const StyleOptionXrecName As String = "StyleOption"
        Private Const BoxOptionDictName As String = "OptionConnections"
        Private Const BoxOptionXrecName As String = "Connection"

        ''' <summary>
        ''' Both files are read from the source folder. garberen.xml is created in the copy.
        ''' </summary>
        Private Const BpOptionSetXmlFileName As String = "ProjectMasterOptionSets.xml"
        ''' <summary>
        ''' ModelOptions.xml supplies one option code per child of its root element;
        ''' ProjectMasterOptionSets.xml supplies option set names and their member codes.
        ''' </summary>
        Private Const BpOptionSelectionXmlFileName As String = "ModelOptions.xml"
        Private Const GarbeRenXmlFileName As String = "garberen.xml"
        ''' <summary>
        ''' Poly boxes migrated in the drawing being processed. MigrateAllOption replaces it with a
        ''' new list before each drawing, MigrateBoxOptionsToPolyOptions adds to it, and
        ''' ChangeColorPolyBoxNever reads it after the model space pass.
        ''' </summary>
        Private listPolyBox As List(Of PolyOpt)

        ''' <summary>
        ''' Old-to-new code mapping for the current run. MigrateCommand_Execute always assigns it
        ''' before any step that calls ReplaceOptionCode, as an empty dictionary when remapping is
        ''' off or no codes were found.
        ''' </summary>
        Private _codeMapping As Dictionary(Of String, String)
        ''' <summary>
        ''' Set by RemapOptionSel when it catches an exception; MigrateCommand_Execute checks it
        ''' right after that call and ends the run.
        ''' </summary>
        Private _remapOptionSelFailed As Boolean

        Public bp2LsaDlg As Bp2LsaDlg
        ''' <summary>
        ''' Default services, replaced by the ones passed to the constructor; every message box and
        ''' cursor change in this class goes through these two fields.
        ''' </summary>
        Public MessageboxService As IMessageBoxService = New MessageBoxService()
        Public MouseService As IMouseService = New MouseService()

        ''' <summary>
        ''' Starts with all five step checkboxes on and the progress bar hidden.
        ''' CheckRemapOptionCode is not set, so it keeps the Boolean default False and the remap
        ''' dialog stays off until the user turns it on.
        ''' </summary>
        Public Sub New(bp2LsaDlg As Bp2LsaDlg, ByVal msgBoxService As IMessageBoxService, ByVal mouseServ As IMouseService)
            Me.bp2LsaDlg = bp2LsaDlg
            CheckRemapOptionName = True
            CheckRemapOptionSet = True
            CheckMigrateObjectOption = True
            CheckMigratePropertyOption = True
            CheckMigratePolyOption = True
            ProgressBarVisibility = "Hidden"
            MessageboxService = msgBoxService
            MouseService = mouseServ
        End Sub

#Region "Property"
        ''' <summary>
        ''' Full path of the selected .apj. It is registered without metadata, so it is Nothing
        ''' until SelectInputPathCommand_Execute or a binding sets it.
        ''' </summary>
        Public Shared ReadOnly InputPathProperty As DependencyProperty =
        DependencyProperty.Register("InputPath", GetType(String), GetType(Bp2LsaViewModel))
        Public Property InputPath As String
            Get
                Return GetValue(InputPathProperty)
            End Get
            Set(value As String)
                SetValue(InputPathProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Existing folder under which the copy is created; ValidatePath rejects the run when it
        ''' does not exist.
        ''' </summary>
        Public Shared ReadOnly OutPutPathProperty As DependencyProperty =
        DependencyProperty.Register("OutPutPath", GetType(String), GetType(Bp2LsaViewModel))
        Public Property OutPutPath As String
            Get
                Return GetValue(OutPutPathProperty)
            End Get
            Set(value As String)
                SetValue(OutPutPathProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Enables RemapOptionSel, which writes option groups and selections to garberen.xml in the
        ''' copy.
        ''' </summary>
        Public Shared CheckRemapOptionNameProperty As DependencyProperty = DependencyProperty.Register("CheckRemapOptionName", GetType(Boolean), GetType(Bp2LsaViewModel))
        Public Property CheckRemapOptionName() As Boolean
            Get
                Return GetValue(CheckRemapOptionNameProperty)
            End Get
            Set(ByVal value As Boolean)
                SetValue(CheckRemapOptionNameProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Enables RemapOptionSet, which writes option sets to garberen.xml in the copy.
        ''' </summary>
        Public Shared CheckRemapOptionSetProperty As DependencyProperty = DependencyProperty.Register("CheckRemapOptionSet", GetType(Boolean), GetType(Bp2LsaViewModel))
        Public Property CheckRemapOptionSet() As Boolean
            Get
                Return GetValue(CheckRemapOptionSetProperty)
            End Get
            Set(ByVal value As Boolean)
                SetValue(CheckRemapOptionSetProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Enables converting each entity's SingleOption data into an object option dictionary.
        ''' </summary>
        Public Shared CheckMigrateObjectOptionProperty As DependencyProperty = DependencyProperty.Register("CheckMigrateObjectOption", GetType(Boolean), GetType(Bp2LsaViewModel))
        Public Property CheckMigrateObjectOption() As Boolean
            Get
                Return GetValue(CheckMigrateObjectOptionProperty)
            End Get
            Set(ByVal value As Boolean)
                SetValue(CheckMigrateObjectOptionProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Enables converting each entity's StyleOptions data into property option conditions on
        ''' StyleId.
        ''' </summary>
        Public Shared CheckMigratePropertyOptionProperty As DependencyProperty = DependencyProperty.Register("CheckMigratePropertyOption", GetType(Boolean), GetType(Bp2LsaViewModel))
        Public Property CheckMigratePropertyOption() As Boolean
            Get
                Return GetValue(CheckMigratePropertyOptionProperty)
            End Get
            Set(ByVal value As Boolean)
                SetValue(CheckMigratePropertyOptionProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Enables converting OptionConnections on polylines into poly options, followed by the
        ''' NEVER coloring.
        ''' </summary>
        Public Shared CheckMigratePolyOptionProperty As DependencyProperty = DependencyProperty.Register("CheckMigratePolyOption", GetType(Boolean), GetType(Bp2LsaViewModel))
        Public Property CheckMigratePolyOption() As Boolean
            Get
                Return GetValue(CheckMigratePolyOptionProperty)
            End Get
            Set(ByVal value As Boolean)
                SetValue(CheckMigratePolyOptionProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Only decides whether the code remap dialog appears before the copy. HasCheckOption does
        ''' not count it, so it cannot start a run on its own.
        ''' </summary>
        Public Shared CheckRemapOptionCodeProperty As DependencyProperty = DependencyProperty.Register("CheckRemapOptionCode", GetType(Boolean), GetType(Bp2LsaViewModel))
        Public Property CheckRemapOptionCode() As Boolean
            Get
                Return GetValue(CheckRemapOptionCodeProperty)
            End Get
            Set(ByVal value As Boolean)
                SetValue(CheckRemapOptionCodeProperty, value)
            End Set
        End Property
#End Region

#Region "ProgressBarProperty"
        ''' <summary>
        ''' Percentage reached so far. MigrateCommand_Execute sets it to 1, then adds 4, 3 and 2
        ''' after the clone and the two remap steps whether or not those steps ran, so
        ''' MigrateAllOption always starts at 10 and shares the remaining 90 among the drawings.
        ''' </summary>
        Public Shared ProgressBarCntProperty As DependencyProperty =
        DependencyProperty.Register("ProgressBarCnt", GetType(Integer), GetType(Bp2LsaViewModel))
        Public Property ProgressBarCnt As Integer
            Get
                Return GetValue(ProgressBarCntProperty)
            End Get
            Set(value As Integer)
                SetValue(ProgressBarCntProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Label text kept in step with ProgressBarCnt as "&lt;n&gt;%", e.g. "10%".
        ''' </summary>
        Public Shared ProgressBarPercentProperty As DependencyProperty =
            DependencyProperty.Register("ProgressBarPercent", GetType(String), GetType(Bp2LsaViewModel))
        Public Property ProgressBarPercent As String
            Get
                Return GetValue(ProgressBarPercentProperty)
            End Get
            Set(value As String)
                SetValue(ProgressBarPercentProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Visibility held as text; the constructor sets "Hidden" and a run sets "Visible".
        ''' </summary>
        Public Shared ProgressBarVisibilityProperty As DependencyProperty =
            DependencyProperty.Register("ProgressBarVisibility", GetType(String), GetType(Bp2LsaViewModel))
        Public Property ProgressBarVisibility As String
            Get
                Return GetValue(ProgressBarVisibilityProperty)
            End Get
            Set(value As String)
                SetValue(ProgressBarVisibilityProperty, value)
            End Set
        End Property
#End Region

#Region "MigrateCMD"
        ''' <summary>
        ''' Each read creates a new RelayCommand that wraps the same execute and can-execute
        ''' handlers.
        ''' </summary>
        Public ReadOnly Property MigrateCommand As ICommand
            Get
                Return New RelayCommand(New Action(Of Object)(AddressOf MigrateCommand_Execute), New Predicate(Of Object)(AddressOf MigrateCommand_CanExecute))
            End Get

        End Property

        Private Function MigrateCommand_CanExecute(obj As Object) As Boolean
            ' Disables the command only for an existing .apj whose folder already holds
            ' garberen.xml, the file this migration writes. Any other input leaves it enabled so
            ' ValidatePath can report it. The extension test is case-sensitive, so ".APJ" does not
            ' count.
            If IO.File.Exists(InputPath) AndAlso GetExtension(InputPath).ToString() = ".apj" Then
                ' GetDirectoryName ends with a backslash only for a root such as "C:\"; trimming
                ' it keeps the joined path from holding a double separator.
                Dim FolderPath As String = IO.Path.GetDirectoryName(InputPath).TrimEnd("\")
                If (IO.File.Exists(FolderPath & "\garberen.xml")) Then
                    Return False
                End If
            End If
            Return True
        End Function

        ''' <summary>
        ''' Runs the whole migration on the calling thread. Validation and the checkbox test come
        ''' first and end the run with a message, before any cursor change or file work. The copy
        ''' must exist before either remap step, because both write garberen.xml into
        ''' PathProjectLsa, and the drawing step opens the .apj of that copy.
        ''' </summary>
        Public Sub MigrateCommand_Execute(obj As Object)

            LogService._logger.LogInformation($"{NameOf(Bp2LsaViewModel)}.{NameOf(MigrateCommand_Execute)} START")

            'Check Validate Input Output Path
            If Not ValidatePath() Then
                MessageboxService.Show("Invalid InputPath/OutPath, please Select again.", "BP2LSA", Forms.MessageBoxButtons.OK)
                LogService._logger.LogInformation($"{NameOf(Bp2LsaViewModel)}.{NameOf(MigrateCommand_Execute)} END")
                Exit Sub
            End If

            'Check Has Check Option
            If Not HasCheckOption() Then
                MessageboxService.Show("Please Select at least one checkbox.", "BP2LSA", Forms.MessageBoxButtons.OK)
                LogService._logger.LogInformation($"{NameOf(Bp2LsaViewModel)}.{NameOf(MigrateCommand_Execute)} END")
                Exit Sub
            End If

            ' For an input of "C:\BP\Proj\Proj.apj" this is "C:\BP\Proj".
            PathFolderBp = IO.Path.GetDirectoryName(InputPath)

            ' --- Optional: show Code Remap dialog ---
            If (CheckRemapOptionCode) Then

                ' Codes come from the same source XML that the remap steps read later, so the
                ' dialog offers the codes those steps will look up.
                Dim allCodes As List(Of String) = ExtractBpOptionCodes(PathFolderBp)

                ' With no codes found, the dialog is skipped and the empty mapping leaves every
                ' code as it is.
                If allCodes.Count > 0 Then
                    Dim remapDlg As New OptionCodeRemapDlg(allCodes, MessageboxService)
                    Dim dlgResult = remapDlg.ShowDialog()
                    ' A False dialog result ends the run before anything is copied or written; no
                    ' wait cursor has been set yet, so none needs restoring.
                    If dlgResult <> True Then
                        LogService._logger.LogInformation($"{NameOf(Bp2LsaViewModel)}.{NameOf(MigrateCommand_Execute)} Cancelled by user at remapping step")
                        Exit Sub
                    End If

                    Dim codeVm As OptionCodeRemapViewModel = CType(remapDlg.DataContext, OptionCodeRemapViewModel)
                    ' The mapping is read from the dialog's view model after it closes; its key
                    ' comparer is whatever BuildMappingDictionary chose.
                    _codeMapping = codeVm.BuildMappingDictionary()
                    LogService._logger.LogInformation($"{NameOf(Bp2LsaViewModel)}.{NameOf(MigrateCommand_Execute)} Code mappings: {_codeMapping.Count}")
                Else
                    _codeMapping = New Dictionary(Of String, String)
                End If
            Else
                _codeMapping = New Dictionary(Of String, String)
            End If

            ' --- Wait cursor for migration ---
            MouseService.OverrideCursor(Cursors.Wait)

            'Migrate start
            PathProjectLsa = OutPutPath.TrimEnd("\") & "\" & IO.Path.GetFileName(PathFolderBp)

            ' Snapshot taken now, so the steps below use the choices that passed HasCheckOption
            ' even if the bound checkboxes change during the run.
            CkRemapOptionName = CheckRemapOptionName
            CkRemapOptionSet = CheckRemapOptionSet
            CkMigrateObjectOption = CheckMigrateObjectOption
            CkMigratePropertyOption = CheckMigratePropertyOption
            CkMigratePolyOption = CheckMigratePolyOption

            ' The bar moves through 1%, 5%, 8% and 10% around the clone and remap steps, and each
            ' change is followed by a WakeUp call on the dialog.
            ProgressBarCnt = 1
            ProgressBarPercent = ProgressBarCnt & "%"
            ProgressBarVisibility = "Visible"
            bp2LsaDlg.WakeUp()

            ' PathProjectLsa was set just above to OutPutPath plus the source folder name:
            ' "D:\Out" and "C:\BP\Proj" give "D:\Out\Proj". CloneProject may move it to a numbered
            ' folder, so nothing may write before this call.
            CloneProject()
            ProgressBarCnt += 4
            ProgressBarPercent = ProgressBarCnt & "%"
            bp2LsaDlg.WakeUp()

            ' A failed RemapOptionSel ends the run after restoring the cursor. The copied folder
            ' and whatever garberen.xml already holds stay in place, and no success message is
            ' shown.
            If CkRemapOptionName Then
                RemapOptionSel()
                If _remapOptionSelFailed Then
                    MouseService.OverrideCursor(Nothing)
                    LogService._logger.LogInformation($"{NameOf(Bp2LsaViewModel)}.{NameOf(MigrateCommand_Execute)} END")
                    Exit Sub
                End If
            End If
            ProgressBarCnt += 3
            ProgressBarPercent = ProgressBarCnt & "%"
            bp2LsaDlg.WakeUp()

            If CkRemapOptionSet Then
                RemapOptionSet()
            End If
            ProgressBarCnt += 2
            ProgressBarPercent = ProgressBarCnt & "%"
            bp2LsaDlg.WakeUp()

            ' Drawings are opened only when at least one drawing-level step is chosen; a run with
            ' only the remap steps ends after garberen.xml.
            If CkMigrateObjectOption OrElse CkMigratePropertyOption OrElse CkMigratePolyOption Then
                MigrateAllOption()
            End If
            ' The per-drawing stepping in MigrateAllOption can leave the count below or above 100,
            ' so it is set to exactly 100 before the completion message.
            If ProgressBarCnt <> 100 Then
                ProgressBarCnt = 100
                ProgressBarPercent = ProgressBarCnt & "%"
                bp2LsaDlg.WakeUp()
            End If

            MessageboxService.Show("Migration completed successfully!", "BP2LSA", Forms.MessageBoxButtons.OK)

            ' --- Restore cursor ---
            MouseService.OverrideCursor(Nothing)

            LogService._logger.LogInformation($"{NameOf(Bp2LsaViewModel)}.{NameOf(MigrateCommand_Execute)} END")

        End Sub
#End Region

#Region "SelectInputPathCMD"
        Public ReadOnly Property SelectInputPathCommand As ICommand
            Get
                Return New RelayCommand(New Action(Of Object)(AddressOf SelectInputPathCommand_Execute), New Predicate(Of Object)(AddressOf SelectInputPathCommand_CanExecute))
            End Get

        End Property

        Private Function SelectInputPathCommand_CanExecute(obj As Object) As Boolean
            Return True
        End Function

        ''' <summary>
        ''' Only a confirmed OK changes InputPath; cancelling keeps the previous path.
        ''' </summary>
        Public Sub SelectInputPathCommand_Execute(obj As Object)

            LogService._logger.LogInformation($"{NameOf(Bp2LsaViewModel)}.{NameOf(SelectInputPathCommand_Execute)} START")

            Dim ofd As New Forms.OpenFileDialog
            ofd.Title = "Select a Project File"
            ofd.DefaultExt = "apj"
            ofd.Filter = "Project File|*.apj"

            Dim dialogResult = ofd.ShowDialog
            If dialogResult = Forms.DialogResult.OK Then
                InputPath = ofd.FileName
            End If

            LogService._logger.LogInformation($"{NameOf(Bp2LsaViewModel)}.{NameOf(SelectInputPathCommand_Execute)} END")
        End Sub
#End Region

#Region "SelectOutPathCMD"
        Public ReadOnly Property SelectOutPathCommand As ICommand
            Get
                Return New RelayCommand(New Action(Of Object)(AddressOf SelectOutPathCommand_Execute), New Predicate(Of Object)(AddressOf SelectOutPathCommand_CanExecute))
            End Get

        End Property

        Private Function SelectOutPathCommand_CanExecute(obj As Object) As Boolean
            Return True
        End Function

        ''' <summary>
        ''' Only a confirmed OK changes OutPutPath; cancelling keeps the previous folder.
        ''' </summary>
        Public Sub SelectOutPathCommand_Execute(obj As Object)

            LogService._logger.LogInformation($"{NameOf(Bp2LsaViewModel)}.{NameOf(SelectOutPathCommand_Execute)} START")

            Dim fbd As New System.Windows.Forms.FolderBrowserDialog
            fbd.Description = "Select a Folder"

            Dim dialogResult As Forms.DialogResult = fbd.ShowDialog()
            If dialogResult = Forms.DialogResult.OK Then
                OutPutPath = fbd.SelectedPath
            End If

            LogService._logger.LogInformation($"{NameOf(Bp2LsaViewModel)}.{NameOf(SelectOutPathCommand_Execute)} END")

        End Sub
#End Region

        ''' <summary>
        ''' The input must be an existing file whose extension is exactly ".apj" (the comparison is
        ''' case-sensitive), and the output must be an existing folder. Both checks are made, and
        ''' MigrateCommand_Execute shows one message for either failure.
        ''' </summary>
        Private Function ValidatePath() As Boolean

            LogService._logger.LogInformation($"{NameOf(Bp2LsaViewModel)}.{NameOf(ValidatePath)} START")

            Dim valid As Boolean = True
            If Not File.Exists(InputPath) OrElse Not GetExtension(InputPath).ToString() = ".apj" Then
                valid = False
            End If
            If Not Directory.Exists(OutPutPath) Then
                valid = False
            End If

            LogService._logger.LogInformation($"{NameOf(Bp2LsaViewModel)}.{NameOf(ValidatePath)} END")
            Return valid
        End Function

        ''' <summary>
        ''' True when at least one of the five step checkboxes is on; CheckRemapOptionCode plays no
        ''' part in the test.
        ''' </summary>
        Private Function HasCheckOption() As Boolean
            If CheckRemapOptionName = False AndAlso
                CheckRemapOptionSet = False AndAlso
                CheckMigrateObjectOption = False AndAlso
                CheckMigratePropertyOption = False AndAlso
                CheckMigratePolyOption = False Then
                Return False
            End If
            Return True
        End Function

        ''' <summary>
        ''' Replace an option code using _codeMapping. If no mapping exists,
        ''' return the original code unchanged.
        ''' </summary>
        Public Function ReplaceOptionCode(ByVal code As String) As String

            LogService._logger.LogInformation($"{NameOf(Bp2LsaViewModel)}.{NameOf(ReplaceOptionCode)} START - code: {code}")

            ' Nothing or empty codes pass through as given. The lookup follows the key comparer of
            ' _codeMapping, so whether "DA_1" matches a key "da_1" depends on how the dialog built
            ' the dictionary.
            If _codeMapping Is Nothing OrElse String.IsNullOrEmpty(code) Then
                Return code
            End If

            Dim replacement As String = Nothing
            If _codeMapping.TryGetValue(code, replacement) Then
                Return replacement
            Else
                ' No explicit mapping: return original unchanged
                Return code
            End If
        End Function

        ''' <summary>
        ''' Replace all option codes found in a rule string using _codeMapping,
        ''' with a word-boundary match to avoid partial replacements.
        ''' </summary>
        Public Function ReplaceOptionCodesInRule(ByVal rule As String) As String

            LogService._logger.LogInformation($"{NameOf(Bp2LsaViewModel)}.{NameOf(ReplaceOptionCodesInRule)} START - rule: {rule}")

            If _codeMapping Is Nothing OrElse String.IsNullOrEmpty(rule) Then
                Return rule
            End If

            Dim result As String = rule
            ' An empty mapping must return here. Joining no keys would give the pattern
            ' "\b(?:)\b", which matches the empty text at every word boundary and hands each match
            ' to the evaluator, where First finds no pair and throws.
            If _codeMapping.Count = 0 Then
                Return result
            End If

            ' All keys are matched in a single pass over the original rule, so text produced by
            ' one replacement is never matched again: with A->B and B->A the two codes swap.
            ' \b anchors only next to a word character (letter, digit, underscore). A mapping
            ' for da_1 therefore leaves da_10 and xda_1 alone but matches da_1 in "da_1)".
            Dim pattern As String = "\b(?:" & String.Join("|", _codeMapping.Keys.Select(Function(k) System.Text.RegularExpressions.Regex.Escape(k))) & ")\b"
            ' The new code is inserted as plain text. Matching ignores case, so "DA_1" in a rule
            ' is also replaced.
            result = System.Text.RegularExpressions.Regex.Replace(
                result, pattern,
                Function(m) _codeMapping.First(Function(kvp) String.Equals(kvp.Key, m.Value, StringComparison.OrdinalIgnoreCase)).Value,
                System.Text.RegularExpressions.RegexOptions.IgnoreCase)

            ' If two keys differ only in case, every match of either spelling takes the value of
            ' whichever pair the dictionary enumerates first.
            Return result
        End Function

        ''' <summary>
        ''' Scan BP folder XMLs and collect all existing option/optionset codes.
        ''' Used by the Code Remap dialog.
        ''' </summary>
        Public Function ExtractBpOptionCodes(ByVal bpFolderPath As String) As List(Of String)

            LogService._logger.LogInformation($"{NameOf(Bp2LsaViewModel)}.{NameOf(ExtractBpOptionCodes)} START")

            ' The set ignores case, so "da_1" and "DA_1" in the files give one entry, kept with
            ' the spelling read first. ALWAYS, MIRROR and NEVER are left out in any case, the same
            ' codes that RemapOptionSel and RemapOptionSet skip.
            Dim codes As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

            ' Extract from ModelOptions.xml (single options)
            Dim modelOptsPath As String = bpFolderPath & "\" & BpOptionSelectionXmlFileName
            ' A missing file adds nothing. Malformed XML is logged and skipped, so the other file
            ' is still read; other exceptions, such as an I/O error, are not caught here.
            If File.Exists(modelOptsPath) Then
                Try
                    Dim xmlDoc As XDocument = XDocument.Load(modelOptsPath)
                    For Each elem As XElement In xmlDoc.Root.Elements()
                        Dim name As String = elem.Value.Trim()
                        If Not String.IsNullOrEmpty(name) AndAlso name.ToUpper() <> "ALWAYS" AndAlso name.ToUpper() <> "MIRROR" AndAlso name.ToUpper() <> "NEVER" Then
                            codes.Add(name)
                        End If
                    Next
                Catch ex As System.Xml.XmlException
                    LogService._logger.LogWarning($"Error reading {modelOptsPath}: {ex.Message}")
                End Try
            End If

            ' Extract from ProjectMasterOptionSets.xml (optionset codes)
            Dim masterOptSetsPath As String = bpFolderPath & "\" & BpOptionSetXmlFileName
            If File.Exists(masterOptSetsPath) Then
                Try
                    Dim xRoot As XElement = XElement.Load(masterOptSetsPath)
                    ' Only OptionName values of ProjectMasterOptionSetOpts children are taken;
                    ' option set descriptions are not offered for remapping.
                    For Each xElem As XElement In xRoot.Elements("ProjectMasterOptionSetOpts")
                        Dim optName As XElement = xElem.Element("OptionName")
                        If optName IsNot Nothing Then
                            Dim nameVal As String = optName.Value.Trim()
                            If Not String.IsNullOrEmpty(nameVal) AndAlso nameVal.ToUpper() <> "ALWAYS" AndAlso nameVal.ToUpper() <> "MIRROR" AndAlso nameVal.ToUpper() <> "NEVER" Then
                                codes.Add(nameVal)
                            End If
                        End If
                    Next
                Catch ex As System.Xml.XmlException
                    LogService._logger.LogWarning($"Error reading {masterOptSetsPath}: {ex.Message}")
                End Try
            End If

            ' Sorted with the default string comparer so the dialog lists codes alphabetically. An
            ' empty list makes MigrateCommand_Execute skip the dialog.
            Dim result As List(Of String) = codes.ToList()
            result.Sort()
            LogService._logger.LogInformation($"{NameOf(Bp2LsaViewModel)}.{NameOf(ExtractBpOptionCodes)} END - Found {result.Count} codes")
            Return result
        End Function

#Region "CloneProject"
        ''' <summary>
        ''' Copies the source folder into PathProjectLsa, picking a free name first when that folder
        ''' exists. With "D:\Out\Proj" and "D:\Out\Proj(2)" present, the loop moves on to "(3)",
        ''' creates "D:\Out\Proj(3)" and stores it in PathProjectLsa so every later step writes
        ''' there. A new folder name is left for CopyFolderContents to create.
        ''' </summary>
        Private Sub CloneProject()

            LogService._logger.LogInformation($"{NameOf(Bp2LsaViewModel)}.{NameOf(CloneProject)} START")

            Dim sourceFolder As String = PathFolderBp
            Dim destinationFolder As String = PathProjectLsa

            ' Check if the destination folder already exists
            If Directory.Exists(destinationFolder) Then
                ' Find the first free numbered folder name
                Dim i As Integer = 2
                Dim newDestinationFolder As String = destinationFolder & "(" & i.ToString() & ")"
                While Directory.Exists(newDestinationFolder)
                    i += 1
                    newDestinationFolder = destinationFolder & "(" & i.ToString() & ")"
                End While
                Directory.CreateDirectory(newDestinationFolder)
                PathProjectLsa = newDestinationFolder
                destinationFolder = newDestinationFolder
            End If

            ' Copy the contents of the source folder to the destination folder
            CopyFolderContents(sourceFolder, destinationFolder)

            LogService._logger.LogInformation($"{NameOf(Bp2LsaViewModel)}.{NameOf(CloneProject)} END")
        End Sub

        ''' <summary>
        ''' Copies every file, overwriting files of the same name in the target, then recurses into
        ''' each subfolder and creates each target folder on the way. A missing source shows a
        ''' message and returns without throwing.
        ''' </summary>
        Public Sub CopyFolderContents(ByVal sourceFolder As String, ByVal destinationFolder As String)

            LogService._logger.LogInformation($"{NameOf(Bp2LsaViewModel)}.{NameOf(CopyFolderContents)} START")

            ' Check if the source folder exists
            If Not Directory.Exists(sourceFolder) Then
                LogService._logger.LogInformation($"{NameOf(Bp2LsaViewModel)}.{NameOf(CopyFolderContents)} END")
                MessageboxService.Show($"Source folder '{sourceFolder}' does not exist.", "BP2LSA", Forms.MessageBoxButtons.OK)
                Exit Sub
            End If

            ' Create the destination folder if it doesn't exist
            If Not Directory.Exists(destinationFolder) Then
                Directory.CreateDirectory(destinationFolder)
            End If

            ' Copy files from source folder to destination folder
            Dim sourceFiles() As String = Directory.GetFiles(sourceFolder)
            For Each sourceFile As String In sourceFiles
                Dim fileName As String = IO.Path.GetFileName(sourceFile)
                Dim destinationFile As String = IO.Path.Combine(destinationFolder, fileName)
                File.Copy(sourceFile, destinationFile, True) ' Overwrite existing files
            Next

            ' Copy subdirectories and their contents recursively
            Dim sourceDirectories() As String = Directory.GetDirectories(sourceFolder)
            For Each sourceDirectory As String In sourceDirectories
                Dim directoryName As String = IO.Path.GetFileName(sourceDirectory)
                Dim destinationDirectory As String = IO.Path.Combine(destinationFolder, directoryName)
                CopyFolderContents(sourceDirectory, destinationDirectory) ' Recursively call the function for subdirectories
            Next

            LogService._logger.LogInformation($"{NameOf(Bp2LsaViewModel)}.{NameOf(CopyFolderContents)} END")
        End Sub
#End Region

#Region "Remap OptionSel"
        ''' <summary>
        ''' Turns the codes in ModelOptions.xml into option groups and selections in the copy's
        ''' garberen.xml. Codes are sorted and grouped by the text before their first underscore;
        ''' each group becomes "Group 01", "Group 02" and so on, and each code becomes one selection
        ''' in its group under its remapped name. Any exception is shown, logged and recorded in
        ''' _remapOptionSelFailed instead of propagating.
        ''' </summary>
        Public Sub RemapOptionSel()
            _remapOptionSelFailed = False
            Try

                LogService._logger.LogInformation($"{NameOf(Bp2LsaViewModel)}.{NameOf(RemapOptionSel)} START")

                ' Options are read from the source folder and written to garberen.xml in the copy.
                Dim xFilePath As String = PathFolderBp & "\" & BpOptionSelectionXmlFileName
                Dim ProjectLsaXmlPath As String = PathProjectLsa & "\" & GarbeRenXmlFileName

                ' Create GarbeRen XML File if not exists
                GarbeRenXml.CreateNewFileIfDontExist(ProjectLsaXmlPath)

                ' Load XML
                Dim xDoc As XDocument = XDocument.Load(xFilePath)
                Dim xList = xDoc.Root.Elements.Select(Function(xelem) xelem)

                ' An empty root ends the step with no groups written; the failure flag stays
                ' False, so the run continues.
                If (xList.Count < 1) Then
                    Exit Sub
                End If

                ' Prepare List Of Option
                Dim OptionList As New List(Of String)
                For Each xElem As XElement In xList
                    ' if element in ignore list then no need add
                    If xElem.Value.ToUpper = "ALWAYS" OrElse xElem.Value.ToUpper = "MIRROR" OrElse xElem.Value.ToUpper = "NEVER" Then
                        Continue For
                    End If
                    OptionList.Add(xElem.Value)
                Next

                ' Sorting fixes both the group numbering and the order of selections in each
                ' group. Codes "ds_1", "da_2" and "da_1" become "da_1", "da_2", "ds_1", so Group
                ' 01 holds the da codes and Group 02 the ds codes.
                OptionList.Sort()

                ' Group Option by Option Prefix
                Dim ListPrefixGroup = OptionList.GroupBy(Function(s) GetPrefix(s)).ToDictionary(Function(g) g.Key, Function(g) g.ToList()) ' ToDictionary() Build the Mapping ex: {da_ {da_1, da_2}, ds_ {ds_1, ds_2}}

                ' Configure the GroupName coincide with Option Prefix
                Dim groupNum As Integer = 1
                Dim setOptSelModel As New List(Of OptSel)

                For Each itemPrefixGroup In ListPrefixGroup

                    ' Create OptGroup
                    Dim NewGroup = New OptGroup
                    ' Two-digit numbering: 1 gives name "Group 01" and sort key "01"; past 99 the
                    ' number grows to three digits, e.g. "Group 100".
                    NewGroup.Name = "Group " & String.Format("{0:00}", groupNum)
                    NewGroup.Sort = String.Format("{0:00}", groupNum)
                    NewGroup.Code = ""
                    NewGroup.MultiSel = False
                    NewGroup.RequireSel = False

                    ' First add a new Option Group to the garberen.xml file
                    GarbeRenXml.AddOptGroup(ProjectLsaXmlPath, NewGroup)

                    ' Grouping uses the original code, while the stored code, name and
                    ' abbreviation use the remapped one.
                    For Each OptionName In itemPrefixGroup.Value

                        LogService._logger.LogDebug($"{NameOf(RemapOptionSel)}", New Dictionary(Of String, String) From {
                            {"optionName", OptionName},
                            {"optGroup", NewGroup.Name}
                        })

                        Dim newOptionName As String = ReplaceOptionCode(OptionName)
                        Dim optSel As OptSel = New OptSel
                        optSel.OptGroup = NewGroup
                        optSel.Code = newOptionName
                        optSel.Name = newOptionName
                        optSel.Rule = ""
                        ' The abbreviation is the text after the first underscore of the remapped
                        ' code: "da_12" gives "12", "a_b_c" gives "b", and a code without an
                        ' underscore is used whole.
                        optSel.Abbr = GetSuffix(newOptionName)
                        optSel.IncludeAllOptSets = False
                        optSel.IsDefault = False
                        ' The duplicate check spans every group of this call and compares
                        ' case-sensitively. When two source codes map to the same new code, only
                        ' the first is written; the group itself has already been added either
                        ' way.
                        If Not setOptSelModel.Any(Function(o) o.Code = newOptionName) Then
                            'Then add all options in that option group to the garberen.xml file.
                            GarbeRenXml.AddOptSel(ProjectLsaXmlPath, optSel)
                            setOptSelModel.Add(optSel)
                        End If
                    Next

                    groupNum += 1
                Next

            Catch ex As Exception
                ' The message is shown and logged and the flag is set; the copy and any groups
                ' already written to garberen.xml remain.
                MsgBox(ex.Message)
                LogService._logger.LogError($"Error in {NameOf(RemapOptionSel)}", ex)
                _remapOptionSelFailed = True
            End Try

            LogService._logger.LogInformation($"{NameOf(Bp2LsaViewModel)}.{NameOf(RemapOptionSel)} END")
        End Sub

        ''' <summary>
        ''' Text before the first underscore: "da_1" gives "da", "ds_2_x" gives "ds", "base" gives
        ''' "base" and "" gives "".
        ''' </summary>
        Public Function GetPrefix(ByVal s As String) As String

            LogService._logger.LogInformation($"{NameOf(Bp2LsaViewModel)}.{NameOf(GetPrefix)} START")

            Dim parts As String() = s.Split("_")
            If parts.Length > 0 Then
                Return parts(0)
            Else
                Return ""
            End If
        End Function

        ''' <summary>
        ''' Text between the first and second underscore, or the whole string when it has no
        ''' underscore: "ds_2_x" gives "2", "base" gives "base".
        ''' </summary>
        Public Function GetSuffix(ByVal s As String) As String

            LogService._logger.LogInformation($"{NameOf(Bp2LsaViewModel)}.{NameOf(GetSuffix)} START")

            Dim parts As String() = s.Split("_")
            If parts.Length > 1 Then
                Return parts(1)
            Else
                Return parts(0)
            End If
        End Function
#End Region

#Region "Remap OptionSet"
        ''' <summary>
        ''' Writes one option set per OptionSetID from ProjectMasterOptionSets.xml into the copy's
        ''' garberen.xml. The set code is a two-digit counter that advances only when a set is
        ''' written, so written sets are numbered 00, 01, 02 with no gaps even when sets named BLANK
        ''' are skipped. Members skip ALWAYS, MIRROR and NEVER and carry remapped codes.
        ''' </summary>
        Public Sub RemapOptionSet()

            LogService._logger.LogInformation($"{NameOf(Bp2LsaViewModel)}.{NameOf(RemapOptionSet)} START")

            Dim xFilePath As String = PathFolderBp & "\" & BpOptionSetXmlFileName
            Dim ProjectLsaXmlPath As String = PathProjectLsa & "\" & GarbeRenXmlFileName

            Dim xml As XElement = XElement.Load(xFilePath)

            Dim data As Dictionary(Of Integer, List(Of ProjectMasterOptionSet)) = ParseXml(xml)

            Dim countOptionSet As Integer = 0
            For Each itemData In data
                Dim CurrentOptionSet As New OptSet
                CurrentOptionSet.Code = String.Format("{0:00}", countOptionSet)
                CurrentOptionSet.Description = ""
                CurrentOptionSet.ForMaterials = True

                Dim tmpOptSels As New ObservableCollection(Of OptSel)

                For Each itemValue In itemData.Value
                    ' ParseXml keeps one entry per ID, so this loop runs once and the name is that
                    ' entry's Description. An empty description falls back to the code, e.g. "03".
                    CurrentOptionSet.Name = itemValue.Description

                    If CurrentOptionSet.Name = "" Then
                        CurrentOptionSet.Name = CurrentOptionSet.Code
                    End If

                    For Each opt In itemValue.Options
                        If opt.OptionName.ToUpper = "ALWAYS" OrElse opt.OptionName.ToUpper = "MIRROR" OrElse opt.OptionName.ToUpper = "NEVER" Then
                            Continue For
                        End If
                        ' Members are added without a duplicate check, so a code listed twice for
                        ' one set appears twice in it.
                        tmpOptSels.Add(New OptSel(ReplaceOptionCode(opt.OptionName), "", False))
                    Next
                Next

                CurrentOptionSet.OptSels = tmpOptSels

                ' A set named BLANK in any case is dropped, and countOptionSet keeps its value for
                ' the next set.
                If CurrentOptionSet.Name.ToUpper <> "BLANK" Then
                    GarbeRenXml.AddOptSet(ProjectLsaXmlPath, CurrentOptionSet)
                    countOptionSet += 1
                End If

            Next

            LogService._logger.LogInformation($"{NameOf(Bp2LsaViewModel)}.{NameOf(RemapOptionSet)} END")
        End Sub

        ''' <summary>
        ''' Builds a map from OptionSetID to its set. Each ProjectMasterOptionSetNames element needs
        ''' an integer OptionSetID and a Description child, and a repeated ID keeps only its first
        ''' element. Members are all ProjectMasterOptionSetOpts elements with the same ID, each
        ''' needing an integer OptionSetID and an OptionName; Description is optional and defaults
        ''' to "".
        ''' </summary>
        Public Function ParseXml(ByVal xml As XElement) As Dictionary(Of Integer, List(Of ProjectMasterOptionSet))

            LogService._logger.LogInformation($"{NameOf(Bp2LsaViewModel)}.{NameOf(ParseXml)} START")

            Dim ProjectMasterOptionSetDictionary As New Dictionary(Of Integer, List(Of ProjectMasterOptionSet))
            Dim ListCheckRedundant As New List(Of Integer)

            For Each element As XElement In xml.Elements("ProjectMasterOptionSetNames")
                Dim ProjectMasterOptionSetValue As New ProjectMasterOptionSet()
                ProjectMasterOptionSetValue.OptionSetID = Integer.Parse(element.Element("OptionSetID").Value)
                ProjectMasterOptionSetValue.Description = element.Element("Description").Value

                If ListCheckRedundant.Contains(ProjectMasterOptionSetValue.OptionSetID) Then
                    Continue For
                Else
                    ' ToList runs the query at once, while the captured value is still the set for
                    ' this element.
                    Dim queryOptions As IEnumerable(Of XElement) = xml.Elements("ProjectMasterOptionSetOpts").Where(Function(opt) Integer.Parse(opt.Element("OptionSetID").Value) = ProjectMasterOptionSetValue.OptionSetID)
                    ProjectMasterOptionSetValue.Options = queryOptions.Select(Function(opt) New ProjectMasterOptionSetOpt() With {
                            .OptionName = opt.Element("OptionName").Value,
                            .Description = If(opt.Element("Description") IsNot Nothing, opt.Element("Description").Value, "")
                        }).ToList()

                    If ProjectMasterOptionSetDictionary.ContainsKey(ProjectMasterOptionSetValue.OptionSetID) Then
                        ProjectMasterOptionSetDictionary(ProjectMasterOptionSetValue.OptionSetID).Add(ProjectMasterOptionSetValue)
                    Else
                        ProjectMasterOptionSetDictionary.Add(ProjectMasterOptionSetValue.OptionSetID, New List(Of ProjectMasterOptionSet) From {ProjectMasterOptionSetValue})
                    End If

                    ListCheckRedundant.Add(ProjectMasterOptionSetValue.OptionSetID)
                End If

            Next

            LogService._logger.LogInformation($"{NameOf(Bp2LsaViewModel)}.{NameOf(ParseXml)} END")

            Return ProjectMasterOptionSetDictionary

        End Function
#End Region

#Region "Migrate Option To LSA"
        ''' <summary>
        ''' Opens the copied .apj through the project manager, collects its Model, Sheets and
        ''' Imports drawings and rewrites each one without an open document. Each drawing is read
        ''' into a side database, every model space entity with an extension dictionary goes through
        ''' the chosen conversions, NEVER boxes are colored, and the drawing is committed and saved
        ''' over the same path. A drawing that cannot be read is logged and skipped; the project is
        ''' closed in Finally.
        ''' </summary>
        Private Sub MigrateAllOption()

            LogService._logger.LogInformation($"{NameOf(Bp2LsaViewModel)}.{NameOf(MigrateAllOption)} START")

            Dim xFilePath As String = PathProjectLsa & "\" & GarbeRenXmlFileName
            Dim prj As Project = Nothing
            Try
                ' The .apj used is the first one found directly in the copy's top folder.
                Dim dirInf As New DirectoryInfo(PathProjectLsa)
                'Get Apj File in PathProjectLsa
                Dim ApjInf As FileInfo = dirInf.GetFiles("*.apj")(0)

                If ApjInf Is Nothing Then
                    MessageboxService.Show(vbCrLf & "Migrate Process Failed: APJ file not found." & vbCrLf, "BP2LSA", Forms.MessageBoxButtons.OK)
                    Exit Sub
                End If
                Dim prjMang As ProjectBaseManager = ProjectBaseServices.Service.ProjectManager
                prj = prjMang.OpenProject(OpenMode.ForRead, ApjInf.FullName)
                Dim listFile = New ObservableCollection(Of FileModel)(GetProjectFiles(prj))
                Dim CountStyleOption As Integer = 0
                Dim CountSingleOption As Integer = 0
                Dim maxStep As Double = 0.0
                Dim perForm As Double = 0.0

                ' Spreads the 90 remaining points over the drawings; maxStep is how many drawings
                ' make one point. 180 drawings give 2 and 130 give 1 (rounded from 1.44). 45 or
                ' fewer give 0, since Math.Round takes 0.5 to the even 0, and then the bar does
                ' not move until the final jump to 100.
                maxStep = Math.Round(listFile.Count / (100 - ProgressBarCnt))

                For Each fileItem In listFile

                    LogService._logger.LogDebug($"{NameOf(MigrateAllOption)}", New Dictionary(Of String, String) From {
                            {"ProjectLocation", prj.Configuration.ProjectLocation},
                            {"FilePath", fileItem.FilePath}
                        })

                    ' The side database starts empty and is not tied to a document; ReadDwgFile
                    ' fills it, and Using disposes it after each drawing.
                    Using db As New Database(False, True)
                        ' No separator is added, so the project location has to end with one:
                        ' "D:\Out\Proj\" and ".\Models\A.dwg" give "D:\Out\Proj\Models\A.dwg".
                        ' Replace removes every ".\" in the relative path, not only the leading
                        ' one.
                        Dim FilePath As String = prj.Configuration.ProjectLocation & Replace(fileItem.FilePath, ".\", "")
                        Try
                            db.ReadDwgFile(FilePath, FileOpenMode.OpenForReadAndAllShare, False, Nothing)
                        Catch exRead As Autodesk.AutoCAD.Runtime.Exception
                            LogService._logger.LogWarning($"Error Details: {exRead.Message} | StackTrace: {exRead.StackTrace}")
                            Continue For
                        End Try

                        ' Reset for each drawing so boxes from one drawing are never colored or
                        ' searched in the next.
                        listPolyBox = New List(Of PolyOpt)

                        Try
                            Using trans As Transaction = db.TransactionManager.StartTransaction
                                'using 'Model'
                                Dim btr As BlockTableRecord = Nothing
                                ' Only model space is scanned; entities in layouts and block
                                ' definitions keep their old data.
                                btr = trans.GetObject(SymbolUtilityServices.GetBlockModelSpaceId(db), OpenMode.ForRead)
                                For Each id As ObjectId In btr

                                    Dim ent As Entity = trans.GetObject(id, OpenMode.ForRead)

                                    ' An entity without an extension dictionary cannot hold any of
                                    ' the three source dictionaries, so it is skipped before the
                                    ' conversion methods try to open one.
                                    If ent.IsErased Then
                                        Continue For
                                    End If

                                    If ent.ExtensionDictionary.IsNull Then
                                        Continue For
                                    End If

                                    'Object
                                    If CkMigrateObjectOption Then
                                        'SingleOption
                                        MigrateSingleOptionsToObjectOptions(trans, ent, db, CountSingleOption)
                                    End If

                                    'Property
                                    If CkMigratePropertyOption Then
                                        'StyleOption
                                        MigrateStyleOptionsToPropertyOptions(trans, ent, db, CountStyleOption)
                                    End If

                                    'Poly
                                    If CkMigratePolyOption Then
                                        'Connection
                                        MigrateBoxOptionsToPolyOptions(trans, ent, db, CountStyleOption)
                                    End If

                                Next

                                'ChangeColorBoxNever
                                ChangeColorPolyBoxNever(trans, db)

                                ' perForm counts drawings since the last point, and when it
                                ' reaches maxStep the bar gains one point. The under-100 test
                                ' keeps the label from passing 100% when rounding allows more
                                ' points than remain, e.g. 130 drawings with maxStep 1 would add
                                ' 130.
                                Try
                                    perForm += 1
                                    If maxStep = perForm Then
                                        perForm = 0
                                        ProgressBarCnt += 1
                                        If ProgressBarCnt < 100 Then
                                            ProgressBarPercent = ProgressBarCnt & "%"
                                            bp2LsaDlg.WakeUp()
                                        End If

                                    End If
                                Catch exWakeUp As Autodesk.AutoCAD.Runtime.Exception
                                    LogService._logger.LogWarning($"Error Details: {exWakeUp.Message} | StackTrace: {exWakeUp.StackTrace}")
                                End Try

                                ' Commit is reached only when the entity loop and the coloring
                                ' both succeed; otherwise the transaction is disposed uncommitted
                                ' and this drawing's changes are dropped before SaveAs.
                                trans.Commit()
                            End Using

                        Catch ex As Autodesk.AutoCAD.Runtime.Exception
                            LogService._logger.LogWarning($"Error Details: {ex.Message} | StackTrace: {ex.StackTrace}")
                        Finally

                        End Try
                        ' Every drawing that was read is saved over its own path in the AC1027
                        ' format, whether or not its transaction committed.
                        db.SaveAs(FilePath, DwgVersion.AC1027)
                    End Using
                Next

            Catch ex As Autodesk.AutoCAD.Runtime.Exception
                MsgBox(ex.Message)
                LogService._logger.LogError($"Error in {NameOf(MigrateAllOption)}", ex)
            Finally
                If prj IsNot Nothing Then
                    ProjectBaseServices.Service.ProjectManager.CloseProject(prj, False)
                End If
            End Try

            LogService._logger.LogInformation($"{NameOf(Bp2LsaViewModel)}.{NameOf(MigrateAllOption)} END")
        End Sub

        ''' <summary>
        ''' Colors each recorded poly box with NeverBoxColor when one of its conditions has a rule
        ''' equal to NEVER in any case, then colors every other recorded box that
        ''' DwgTools.GetAllInsidePline finds inside it. Boxes are handled from largest to smallest
        ''' area. Only boxes in listPolyBox, those migrated in this drawing, are ever colored.
        ''' </summary>
        Private Sub ChangeColorPolyBoxNever(ByVal tr As Transaction, ByVal db As Database)

            LogService._logger.LogInformation($"{NameOf(Bp2LsaViewModel)}.{NameOf(ChangeColorPolyBoxNever)} START")

            Dim sortedListPolyBox As List(Of PolyOpt) = listPolyBox.OrderByDescending(Function(po) po.Area).ToList()
            For Each po As PolyOpt In sortedListPolyBox
                If po.Conditions.Any(Function(x) x.Rule.ToUpper = "NEVER") Then

                    ' Reopening an object already open in this transaction upgrades it to write
                    ' and yields the same object, so the color can be set through the reference
                    ' kept in PolyOpt.
                    tr.GetObject(po.Polyline.ObjectId, OpenMode.ForWrite)
                    CType(po.Polyline, Entity).Color = GarbeRen.Acad.Common.GarbeRenDefaults.NeverBoxColor

                    Dim listAllInside As List(Of Entity) = DwgTools.GetAllInsidePline(po.Polyline, Nothing, db)
                    For Each itemEnt As Entity In listAllInside
                        ' Entities inside the box that are not migrated poly boxes keep their
                        ' color.
                        If listPolyBox.Any(Function(poly) poly.Polyline = itemEnt) Then
                            tr.GetObject(itemEnt.ObjectId, OpenMode.ForWrite)
                            itemEnt.Color = GarbeRen.Acad.Common.GarbeRenDefaults.NeverBoxColor
                        End If
                    Next
                End If
            Next

            LogService._logger.LogInformation($"{NameOf(Bp2LsaViewModel)}.{NameOf(ChangeColorPolyBoxNever)} END")
        End Sub

        ''' <summary>
        ''' Collects every non-empty value of the entity's SingleOption Xrecord, remaps each and
        ''' joins them with " OR ": values "da_1" and "ds_2" with the mapping da_1 to opt_a give
        ''' "opt_a OR ds_2". When the formatted rule is not empty, a new object option dictionary
        ''' with one Xrecord is written and countSingleOption goes up by one.
        ''' </summary>
        Private Sub MigrateSingleOptionsToObjectOptions(ByVal tr As Transaction, ByVal ent As Entity, ByVal db As Database, ByRef countSingleOption As Integer)

            LogService._logger.LogInformation($"{NameOf(Bp2LsaViewModel)}.{NameOf(MigrateSingleOptionsToObjectOptions)} START")

            ' The same extension dictionary is opened for read and then upgraded to write, so
            ' dictRead and dictWrite refer to it in both modes.
            Dim dictRead As DBDictionary = tr.GetObject(ent.ExtensionDictionary, OpenMode.ForRead)
            Dim dictWrite As DBDictionary = tr.GetObject(ent.ExtensionDictionary, OpenMode.ForWrite)

            ' Entities without this sub-dictionary are left untouched.
            If Not dictRead.Contains(SingleOptionDictName) Then
                Exit Sub
            End If

            Dim dictSingleOptionId As ObjectId = dictRead.GetAt(SingleOptionDictName)
            Dim dictSingleOptionRead As DBDictionary = tr.GetObject(dictSingleOptionId, OpenMode.ForRead)
            Dim xrecSingleOptionId As ObjectId = dictSingleOptionRead.GetAt(SingleOptionXrecName)
            Dim xrecSingleOption As Xrecord = tr.GetObject(xrecSingleOptionId, OpenMode.ForRead)

            Dim objOption As ObjectOpt = New ObjectOpt
            CType(objOption, ObjectOptBase).Ent = ent
            objOption.Rule = ""
            'create objOption
            If xrecSingleOption.Data.AsArray.Count > 0 Then
                For Each xtValue As TypedValue In xrecSingleOption.Data.AsArray
                    If xtValue.Value IsNot Nothing AndAlso xtValue.Value.ToString <> "" Then
                        ' replace the option code in the rule with the new option name
                        Dim transformedName As String = ReplaceOptionCode(xtValue.Value.ToString)
                        If objOption.Rule = "" Then
                            objOption.Rule = transformedName
                        Else
                            objOption.Rule += " OR " & transformedName
                        End If
                    End If
                Next
            End If

            'format rule string
            objOption.Rule = FormatRuleString(objOption.Rule)

            'create a new dictionary
            If objOption.Rule <> "" Then
                countSingleOption += 1

                'create OptionDict
                If dictWrite.Contains(GarbeRen.Acad.Common.GarbeRenDefaults.ObjectOptDictName) Then
                    ' Any existing object option dictionary is removed and erased first, so an
                    ' entity never ends up with two.
                    Dim oldObjectOptDictId As ObjectId = dictWrite.GetAt(GarbeRen.Acad.Common.GarbeRenDefaults.ObjectOptDictName)
                    dictWrite.Remove(oldObjectOptDictId)
                    tr.GetObject(oldObjectOptDictId, OpenMode.ForWrite).Erase()
                End If
                Dim dict As New DBDictionary
                dict.TreatElementsAsHard = True
                dictWrite.SetAt(GarbeRen.Acad.Common.GarbeRenDefaults.ObjectOptDictName, dict)
                ' Registering the new object with the transaction lets the commit keep it and an
                ' abort discard it; the same pattern is used for every new dictionary and Xrecord
                ' below.
                tr.AddNewlyCreatedDBObject(dict, True)
                tr.GetObject(dict.ObjectId, OpenMode.ForWrite)

                'create Xrecord for Optiondict_.Connection01....
                Dim xrecObjectOptionRead As New Xrecord
                ' Xrecord layout: DXF 1 rule, DXF 1 else-if rule, then either DXF 1 "" and DXF 290
                ' False when there is no else-if rule, or the else-if layer as a DXF 340 pointer
                ' (DXF 1 "" when the layer is not found) followed by DXF 290 ReleaseAnchor.
                Dim resbufObjectOptionRead As New ResultBuffer(New TypedValue() {
                    New TypedValue(1, objOption.Rule.Trim)})
                resbufObjectOptionRead.Add(New TypedValue(1, objOption.ElseIfRule.Trim))
                If String.IsNullOrEmpty(objOption.ElseIfRule) Then
                    resbufObjectOptionRead.Add(New TypedValue(1, ""))
                    resbufObjectOptionRead.Add(New TypedValue(290, False))
                Else
                    If Not String.IsNullOrEmpty(objOption.ElseIfRule) AndAlso DwgTools.GetLayerId(db, objOption.ElseIfLayer.Name).IsValid Then
                        resbufObjectOptionRead.Add(New TypedValue(340, DwgTools.GetLayerId(db, objOption.ElseIfLayer.Name)))
                    Else
                        resbufObjectOptionRead.Add(New TypedValue(1, ""))
                    End If

                    resbufObjectOptionRead.Add(New TypedValue(290, objOption.ReleaseAnchor))
                End If

                xrecObjectOptionRead.Data = resbufObjectOptionRead
                dict.SetAt(GarbeRen.Acad.Common.GarbeRenDefaults.ObjectOptXrecName, xrecObjectOptionRead)
                tr.AddNewlyCreatedDBObject(xrecObjectOptionRead, True)

            End If

            LogService._logger.LogInformation($"{NameOf(Bp2LsaViewModel)}.{NameOf(MigrateSingleOptionsToObjectOptions)} END")

        End Sub

        ''' <summary>
        ''' Converts the entity's StyleOptions Xrecords into property option conditions on StyleId.
        ''' Xrecords StyleOption1 to StyleOption&lt;n&gt;, n being the entry count, are read in
        ''' order; element 0 is a rule whose codes are remapped and element 1 the style value.
        ''' Reading stops at the first rule that formats to empty. Kept conditions are matched
        ''' against the entity's properties and written as numbered Xrecords into a new property
        ''' option dictionary that replaces any existing one.
        ''' </summary>
        Public Sub MigrateStyleOptionsToPropertyOptions(ByVal tr As Transaction, ByVal ent As Entity, ByVal db As Database, ByRef countStyleOption As Integer)

            LogService._logger.LogInformation($"{NameOf(Bp2LsaViewModel)}.{NameOf(MigrateStyleOptionsToPropertyOptions)} START")

            Dim dictRead As DBDictionary = tr.GetObject(ent.ExtensionDictionary, OpenMode.ForRead)
            Dim dictWrite As DBDictionary = tr.GetObject(ent.ExtensionDictionary, OpenMode.ForWrite)

            If Not dictRead.Contains(StyleOptionDictName) Then
                Exit Sub
            End If

            Dim dictStyleOptionId As ObjectId = dictRead.GetAt(StyleOptionDictName)
            Dim dictStyleOptionRead As DBDictionary = tr.GetObject(dictStyleOptionId, OpenMode.ForRead)

            'Dictionary Property
            Dim PropertyOption As PropertyOpt = New PropertyOpt(ent)

            Dim PropOptCondition As ObservableCollection(Of PropertyOptCond) = New ObservableCollection(Of PropertyOptCond)
            PropertyOption.Conditions = PropOptCondition
            ' Built before the count check so the conditions can later be matched against the
            ' entity's own property models.
            PropertyOption.Properties = New ObservableCollection(Of PropertyModel)(DwgTools.GetPropListByEntity(ent, db))

            Dim countStyleOptions = dictStyleOptionRead.Count
            If countStyleOptions < 1 Then
                Exit Sub
            End If
            For i = 1 To countStyleOptions
                Dim proOptCond As New PropertyOptCond(PropertyOption, "")
                Dim xrecStyleOptionId As ObjectId = dictStyleOptionRead.GetAt(StyleOptionXrecName & i)
                Dim xrecStyleOptionRead As Xrecord = tr.GetObject(xrecStyleOptionId, OpenMode.ForRead)

                proOptCond.Rule = ReplaceOptionCodesInRule(xrecStyleOptionRead.Data.AsArray.ElementAt(0).Value)

                'catch Rule
                proOptCond.Rule = FormatRuleString(proOptCond.Rule)
                If proOptCond.Rule = "" Then
                    Exit For
                End If

                ' Every migrated condition targets StyleId; this placeholder model is replaced
                ' further down by the entity's own model of that name.
                proOptCond.SelProperty = New PropertyModel("StyleId", "", False, False)
                proOptCond.OptValue = xrecStyleOptionRead.Data.AsArray.ElementAt(1).Value
                PropOptCondition.Add(proOptCond)
            Next

            If (PropOptCondition.Count > 0) Then
                ' Counts entities, not conditions.
                countStyleOption += 1

                If dictWrite.Contains(GarbeRen.Acad.Common.GarbeRenDefaults.PropertyOptDictName) Then
                    Dim oldPropertyOptDictId As ObjectId = dictWrite.GetAt(GarbeRen.Acad.Common.GarbeRenDefaults.PropertyOptDictName)
                    dictWrite.Remove(oldPropertyOptDictId)
                    tr.GetObject(oldPropertyOptDictId, OpenMode.ForWrite).Erase()
                End If

                Dim dict As New DBDictionary
                dict.TreatElementsAsHard = True
                dictWrite.SetAt(GarbeRen.Acad.Common.GarbeRenDefaults.PropertyOptDictName, dict)
                tr.AddNewlyCreatedDBObject(dict, True)
                tr.GetObject(dict.ObjectId, OpenMode.ForWrite)

                Dim i = 1
                For Each condition In PropertyOption.Conditions
                    If condition.SelProperty IsNot Nothing AndAlso Not String.IsNullOrEmpty(condition.SelProperty.Name) Then
                        ' Matches the condition to the entity property of the same name. For an
                        ' ObjectId property, the stored style value is looked up by name among
                        ' AllowedObjectIdModels, so a value "Standard" picks the allowed model
                        ' whose Name is "Standard".
                        For Each prop In PropertyOption.Properties
                            If prop.Name = condition.SelProperty.Name Then
                                Dim optValue = condition.OptValue
                                condition.SelProperty = prop
                                If condition.SelProperty.IsObjectId Then
                                    If optValue IsNot Nothing Then
                                        Try
                                            For Each item In condition.SelProperty.AllowedObjectIdModels
                                                If optValue = item.Name Then
                                                    condition.OptValueAsObjectIdModel = item
                                                    Exit For
                                                End If
                                            Next
                                        Catch ex As Autodesk.AutoCAD.Runtime.Exception
                                            LogService._logger.LogWarning($"Error Details: {ex.Message} | StackTrace: {ex.StackTrace}")
                                        End Try
                                    End If
                                End If
                                Exit For
                            End If
                        Next
                    End If

                    Dim resbufPropertyOptionRead As New ResultBuffer
                    Dim xrecPropertyOptionRead As New Xrecord
                    If condition.OptValueAsObjectIdModel Is Nothing Then
                        Return
                    Else
                        ' The third value depends on the property kind: a DXF 340 pointer to the
                        ' resolved object, a DXF 62 color index, or the value as DXF 1 text. Every
                        ' branch writes the rule and property name before it and the four DXF 290
                        ' flags (dynamic block, attribute, ObjectId, color) after it.
                        If condition.SelProperty.IsObjectId Then
                            resbufPropertyOptionRead = New ResultBuffer(New TypedValue() {
                            New TypedValue(1, condition.Rule),
                            New TypedValue(1, condition.SelProperty.Name),
                            New TypedValue(340, condition.OptValueAsObjectIdModel.ObjectId),
                            New TypedValue(290, condition.SelProperty.IsDynamicBlockProperty),
                            New TypedValue(290, condition.SelProperty.IsAttribute),
                            New TypedValue(290, condition.SelProperty.IsObjectId),
                            New TypedValue(290, condition.SelProperty.IsColor)})
                        ElseIf condition.SelProperty.IsColor Then
                            resbufPropertyOptionRead = New ResultBuffer(New TypedValue() {
                            New TypedValue(1, condition.Rule),
                            New TypedValue(1, condition.SelProperty.Name),
                            New TypedValue(62, condition.OptValueAsColor.ColorIndex),
                            New TypedValue(290, condition.SelProperty.IsDynamicBlockProperty),
                            New TypedValue(290, condition.SelProperty.IsAttribute),
                            New TypedValue(290, condition.SelProperty.IsObjectId),
                            New TypedValue(290, condition.SelProperty.IsColor)})
                        Else
                            resbufPropertyOptionRead = New ResultBuffer(New TypedValue() {
                            New TypedValue(1, condition.Rule),
                            New TypedValue(1, condition.SelProperty.Name),
                            New TypedValue(1, condition.OptValue),
                            New TypedValue(290, condition.SelProperty.IsDynamicBlockProperty),
                            New TypedValue(290, condition.SelProperty.IsAttribute),
                            New TypedValue(290, condition.SelProperty.IsObjectId),
                            New TypedValue(290, condition.SelProperty.IsColor)})
                        End If
                    End If

                    xrecPropertyOptionRead.Data = resbufPropertyOptionRead
                    ' Keys are numbered from 1 in condition order by appending i to
                    ' PropertyOptConditionXrecName.
                    dict.SetAt(GarbeRen.Acad.Common.GarbeRenDefaults.PropertyOptConditionXrecName & i, xrecPropertyOptionRead)
                    tr.AddNewlyCreatedDBObject(xrecPropertyOptionRead, True)

                    i = i + 1

                Next

            End If

            LogService._logger.LogInformation($"{NameOf(Bp2LsaViewModel)}.{NameOf(MigrateStyleOptionsToPropertyOptions)} END")
        End Sub

        ''' <summary>
        ''' Converts an OptionConnections dictionary on a polyline into a poly option. Each
        ''' ConnectionN Xrecord holds a rule in element 0 and the handles of an origin and a
        ''' destination datum block reference in elements 1 and 2. Those two references are replaced
        ''' by new references to the datum block on the datum layer at the same positions, and their
        ''' new handles are kept with the rule. The polyline then moves to the poly option layer,
        ''' gets a new poly option dictionary and joins listPolyBox.
        ''' </summary>
        Private Sub MigrateBoxOptionsToPolyOptions(ByVal tr As Transaction, ByVal ent As Entity, ByVal db As Database, ByRef countBoxOption As Integer)

            LogService._logger.LogInformation($"{NameOf(Bp2LsaViewModel)}.{NameOf(MigrateBoxOptionsToPolyOptions)} START")

            Dim dictRead As DBDictionary = tr.GetObject(ent.ExtensionDictionary, OpenMode.ForRead)
            Dim dictWrite As DBDictionary = tr.GetObject(ent.ExtensionDictionary, OpenMode.ForWrite)

            If Not dictRead.Contains(BoxOptionDictName) Then
                Exit Sub
            End If

            Dim dictBoxOptionId As ObjectId = dictRead.GetAt(BoxOptionDictName)
            Dim dictBoxOptionRead As DBDictionary = tr.GetObject(dictBoxOptionId, OpenMode.ForRead)

            Dim PolyOption As New PolyOpt

            ' Only a Polyline can hold a poly option. Any other entity carrying OptionConnections
            ' is left unmigrated.
            If Not TypeOf ent Is Polyline Then
                Exit Sub
            End If
            PolyOption.Polyline = CType(ent, Polyline)
            ' The area is kept so ChangeColorPolyBoxNever can handle larger boxes first.
            PolyOption.Area = CType(ent, Polyline).Area

            Dim PolyOptCondition As ObservableCollection(Of PolyOptCond) = New ObservableCollection(Of PolyOptCond)
            PolyOption.Conditions = PolyOptCondition

            Dim countBoxOptions As Integer = dictBoxOptionRead.Count
            If countBoxOptions < 1 Then
                Exit Sub
            End If
            For i = 1 To countBoxOptions
                Dim polyOptCond As New PolyOptCond(PolyOption, "")
                Dim xrecBoxOptionId As ObjectId = dictBoxOptionRead.GetAt(BoxOptionXrecName & i)
                Dim xrecBoxOptionRead As Xrecord = tr.GetObject(xrecBoxOptionId, OpenMode.ForRead)

                polyOptCond.Rule = ReplaceOptionCodesInRule(xrecBoxOptionRead.Data.AsArray.ElementAt(0).Value)

                'Format String Rule
                polyOptCond.Rule = FormatRuleString(polyOptCond.Rule)

                'catch Rule
                If polyOptCond.Rule = "" Then
                    ' Reading stops at the first empty rule; Connection entries after it are not
                    ' migrated.
                    Exit For
                End If

                Try
                    ' The datum block definition and datum layer are looked up for each condition
                    ' and created only when the lookup returns a null id.
                    Dim DatumBlockId As ObjectId = GetBlockId(GarbeRen.Acad.Common.GarbeRenDefaults.DatumBlockName, db)
                    If DatumBlockId.IsNull Then
                        DatumBlockId = CreateBlockId(GarbeRen.Acad.Common.GarbeRenDefaults.DatumBlockName, db)
                    End If

                    Dim OptionDatumLayerId As ObjectId = DwgTools.GetLayerId(db, GarbeRen.Acad.Common.GarbeRenDefaults.OptionDatumLayerName)
                    If OptionDatumLayerId.IsNull Then
                        OptionDatumLayerId = DwgTools.CreateLayer(GarbeRen.Acad.Common.GarbeRenDefaults.OptionDatumLayerName, GarbeRen.Acad.Common.GarbeRenDefaults.OptionDatumLayerColor.ColorIndex, "", False, db)
                    End If

                    ' Elements 1 and 2 are handle strings that GetObjectIdByHandle turns into ids
                    ' in this database.
                    Dim originDatum As BlockReference = tr.GetObject(DwgTools.GetObjectIdByHandle(xrecBoxOptionRead.Data.AsArray.ElementAt(1).Value, db), OpenMode.ForRead)
                    Dim destinationDatum As BlockReference = tr.GetObject(DwgTools.GetObjectIdByHandle(xrecBoxOptionRead.Data.AsArray.ElementAt(2).Value, db), OpenMode.ForRead)

                    Dim btr As BlockTableRecord
                    Dim originData As New BlockReference(originDatum.Position, DatumBlockId)
                    Dim destinationData As New BlockReference(destinationDatum.Position, DatumBlockId)
                    originData.LayerId = OptionDatumLayerId
                    destinationData.LayerId = OptionDatumLayerId

                    ' New references go into db.CurrentSpaceId; the old ones are erased only after
                    ' both new ones are appended and registered.
                    btr = tr.GetObject(db.CurrentSpaceId, OpenMode.ForWrite)
                    btr.AppendEntity(originData)
                    tr.AddNewlyCreatedDBObject(originData, True)
                    btr.AppendEntity(destinationData)
                    tr.AddNewlyCreatedDBObject(destinationData, True)

                    Dim originDatumWrite As BlockReference = tr.GetObject(originDatum.ObjectId, OpenMode.ForWrite)
                    Dim destinationDatumWrite As BlockReference = tr.GetObject(destinationDatum.ObjectId, OpenMode.ForWrite)
                    originDatumWrite.Erase()
                    destinationDatumWrite.Erase()

                    Dim OriginHandle As String = originData.Handle.ToString()
                    Dim DestinationHandle As String = destinationData.Handle.ToString()

                    ' Handles come from the newly appended references. If anything in this block
                    ' throws, both handles are set empty and the condition is kept with its rule
                    ' alone.
                    If Not String.IsNullOrEmpty(OriginHandle) OrElse Not String.IsNullOrEmpty(DestinationHandle) Then
                        polyOptCond.OriginHandle = OriginHandle
                        polyOptCond.DestinationHandle = DestinationHandle
                    End If
                Catch ex As Exception
                    polyOptCond.OriginHandle = ""
                    polyOptCond.DestinationHandle = ""

                    LogService._logger.LogWarning($"Error Details: {ex.Message} | StackTrace: {ex.StackTrace}")
                End Try

                PolyOptCondition.Add(polyOptCond)
            Next

            If PolyOptCondition.Count > 0 Then
                countBoxOption += 1
                ' Only polylines with at least one condition reach listPolyBox and the later
                ' coloring.
                listPolyBox.Add(PolyOption)

                Dim OptionPolyLayerId As ObjectId = DwgTools.GetLayerId(db, GarbeRen.Acad.Common.GarbeRenDefaults.PolyOptLayerName)
                If Not OptionPolyLayerId.IsValid Then
                    OptionPolyLayerId = DwgTools.CreateLayer(GarbeRen.Acad.Common.GarbeRenDefaults.PolyOptLayerName, GarbeRen.Acad.Common.GarbeRenDefaults.PolyOptLayerColor.ColorIndex, "", False, db)
                End If

                tr.GetObject(ent.ObjectId, OpenMode.ForWrite)
                ent.LayerId = OptionPolyLayerId

                If dictWrite.Contains(GarbeRen.Acad.Common.GarbeRenDefaults.PolyOptDictName) Then
                    Dim oldPolyOptDictId As ObjectId = dictWrite.GetAt(GarbeRen.Acad.Common.GarbeRenDefaults.PolyOptDictName)
                    dictWrite.Remove(oldPolyOptDictId)
                    tr.GetObject(oldPolyOptDictId, OpenMode.ForWrite).Erase()
                End If

                Dim dict As New DBDictionary
                dict.TreatElementsAsHard = True
                dictWrite.SetAt(GarbeRen.Acad.Common.GarbeRenDefaults.PolyOptDictName, dict)
                tr.AddNewlyCreatedDBObject(dict, True)
                tr.GetObject(dict.ObjectId, OpenMode.ForWrite)

                Dim xrecPolyOptionRead As New Xrecord

                ' Common Xrecord: DXF 290 Stretch and DXF 290 IsCopy, with the values the new
                ' PolyOpt holds as created here.
                Dim resbufPolyOptionRead As ResultBuffer = New ResultBuffer(New TypedValue() {
                    New TypedValue(290, PolyOption.Stretch),
                    New TypedValue(290, PolyOption.IsCopy)})

                xrecPolyOptionRead.Data = resbufPolyOptionRead
                dict.SetAt(GarbeRen.Acad.Common.GarbeRenDefaults.PolyOptCommonXrecName, xrecPolyOptionRead)
                tr.AddNewlyCreatedDBObject(xrecPolyOptionRead, True)

                Dim i As Integer = 1
                For Each conditions As PolyOptCond In PolyOption.Conditions
                    Dim resPoly As New ResultBuffer
                    Dim xrecPoly As New Xrecord

                    ' Both datum ids are written as DXF 330 pointers only when both handles
                    ' resolve to valid ids; otherwise the Xrecord holds the rule alone. Keys are
                    ' numbered from 1 in condition order.
                    If (Not String.IsNullOrEmpty(conditions.OriginHandle) OrElse Not String.IsNullOrEmpty(conditions.DestinationHandle)) AndAlso DwgTools.GetObjectIdByHandle(conditions.OriginHandle, db).IsValid AndAlso DwgTools.GetObjectIdByHandle(conditions.DestinationHandle, db).IsValid Then
                        resPoly = New ResultBuffer(New TypedValue() {
                                New TypedValue(1, conditions.Rule),
                                New TypedValue(330, DwgTools.GetObjectIdByHandle(conditions.OriginHandle, db)),
                                New TypedValue(330, DwgTools.GetObjectIdByHandle(conditions.DestinationHandle, db))})
                    Else
                        resPoly = New ResultBuffer(New TypedValue() {
                            New TypedValue(1, conditions.Rule)})
                    End If

                    xrecPoly.Data = resPoly
                    dict.SetAt(GarbeRen.Acad.Common.GarbeRenDefaults.PolyOptConditionXrecName & i, xrecPoly)
                    tr.AddNewlyCreatedDBObject(xrecPoly, True)
                    i += 1

                Next
            End If

            LogService._logger.LogInformation($"{NameOf(Bp2LsaViewModel)}.{NameOf(MigrateBoxOptionsToPolyOptions)} END")
        End Sub

        ''' <summary>
        ''' Gathers drawings from the Model, Sheets and Imports categories in that order, skipping
        ''' entries that are categories themselves. Each path is stored relative to the .apj file so
        ''' MigrateAllOption can join it to the project location.
        ''' </summary>
        Private Function GetProjectFiles(ByVal prj As Autodesk.Aec.Project.Project) As List(Of FileModel)

            LogService._logger.LogInformation($"{NameOf(Bp2LsaViewModel)}.{NameOf(GetProjectFiles)} START")

            Dim projectFileInfo As New FileInfo(prj.Configuration.ProjectFilePath)
            Dim files As New List(Of FileModel)

            For i = 0 To 2
                Dim categories As Autodesk.Aec.Project.FileCategory
                If i = 0 Then
                    categories = Autodesk.Aec.Project.FileCategory.Model
                ElseIf i = 1 Then
                    categories = Autodesk.Aec.Project.FileCategory.Sheets
                ElseIf i = 2 Then
                    categories = Autodesk.Aec.Project.FileCategory.Imports
                End If

                Dim projectFiles() As Autodesk.Aec.Project.ProjectFile = prj.GetFiles(categories)
                For Each projectFile As Autodesk.Aec.Project.ProjectFile In projectFiles
                    If Not projectFile.IsCategory Then
                        Dim fileModel As FileModel = Nothing
                        fileModel = New FileModel(projectFile.FileName, projectFile.Category, Tools.GetRelativePath(projectFile.DrawingFullPath, projectFileInfo.FullName), projectFile.FileCategory)
                        files.Add(fileModel)
                    End If
                Next
            Next

            LogService._logger.LogInformation($"{NameOf(Bp2LsaViewModel)}.{NameOf(GetProjectFiles)} END")
            Return files
        End Function

        ''' <summary>
        ''' Searches the block table for an exact, case-sensitive name in its own transaction.
        ''' Without a match the result stays ObjectId.Null, which the caller tests; the transaction
        ''' only reads, so ending it without Commit changes nothing.
        ''' </summary>
        Private Function GetBlockId(ByVal blockName As String, ByVal db As Database) As ObjectId

            LogService._logger.LogInformation($"{NameOf(Bp2LsaViewModel)}.{NameOf(GetBlockId)} START")

            Dim result As ObjectId

            Using trans As Transaction = db.TransactionManager.StartTransaction
                Dim bt As BlockTable = trans.GetObject(db.BlockTableId, OpenMode.ForRead)

                For Each id As ObjectId In bt
                    Dim btr As BlockTableRecord = trans.GetObject(id, OpenMode.ForRead)

                    If btr.Name.Equals(blockName) Then
                        result = id
                        Exit For
                    End If
                Next
            End Using

            LogService._logger.LogInformation($"{NameOf(Bp2LsaViewModel)}.{NameOf(GetBlockId)} END")
            Return result
        End Function

        ''' <summary>
        ''' Adds a block definition holding the datum symbol from DrawOptionDatum and commits it in
        ''' its own transaction. Called inside MigrateAllOption's transaction, this one is nested,
        ''' so its commit becomes final only when the outer transaction commits.
        ''' </summary>
        Private Function CreateBlockId(ByVal blockName As String, ByVal db As Database) As ObjectId

            LogService._logger.LogInformation($"{NameOf(Bp2LsaViewModel)}.{NameOf(CreateBlockId)} START")

            Dim result As ObjectId

            Dim newBlockTableRecord As New BlockTableRecord()
            newBlockTableRecord.Name = blockName

            Using trans As Transaction = db.TransactionManager.StartTransaction
                Dim bt As BlockTable = trans.GetObject(db.BlockTableId, OpenMode.ForWrite)
                result = bt.Add(newBlockTableRecord)
                trans.AddNewlyCreatedDBObject(newBlockTableRecord, True)

                Dim entities As New DBObjectCollection()
                entities = DrawOptionDatum(db)
                For Each entity As Entity In entities
                    newBlockTableRecord.AppendEntity(entity)
                    trans.AddNewlyCreatedDBObject(entity, True)
                Next
                trans.Commit()
            End Using

            LogService._logger.LogInformation($"{NameOf(Bp2LsaViewModel)}.{NameOf(CreateBlockId)} END")
            Return result
        End Function

        ''' <summary>
        ''' Datum symbol centered on the origin: a circle of radius 4 crossed by a horizontal and a
        ''' vertical line running from -4 to 4. Layer "0" is made current first, and the entities
        ''' are returned unattached for CreateBlockId to append.
        ''' </summary>
        Private Function DrawOptionDatum(ByVal db As Database) As DBObjectCollection

            LogService._logger.LogInformation($"{NameOf(Bp2LsaViewModel)}.{NameOf(DrawOptionDatum)} START")

            SetActiveLayer("0", db)
            Dim entities As New DBObjectCollection()

            Dim Circle As New Circle(New Point3d(0, 0, 0), New Vector3d(0, 0, 1), 4)
            Dim HLine As New Line(New Point3d(-4, 0, 0), New Point3d(4, 0, 0))
            Dim VLine As New Line(New Point3d(0, -4, 0), New Point3d(0, 4, 0))

            entities.Add(Circle)
            entities.Add(HLine)
            entities.Add(VLine)

            LogService._logger.LogInformation($"{NameOf(Bp2LsaViewModel)}.{NameOf(DrawOptionDatum)} END")
            Return entities
        End Function

        ''' <summary>
        ''' Makes the layer named exactly LayerName current and returns True only when a matching
        ''' layer was found and set. Layer "0" exists in every drawing, so the call from
        ''' DrawOptionDatum finds it. The inner transaction is committed.
        ''' </summary>
        Private Function SetActiveLayer(ByVal LayerName As String, ByVal db As Database) As Boolean

            LogService._logger.LogInformation($"{NameOf(Bp2LsaViewModel)}.{NameOf(SetActiveLayer)} START")

            Dim IsExist As Boolean = False

            Using trans As Transaction = db.TransactionManager.StartTransaction
                Dim layertable As LayerTable = trans.GetObject(db.LayerTableId, OpenMode.ForRead)

                For Each id As ObjectId In layertable
                    Dim layer As LayerTableRecord = trans.GetObject(id, OpenMode.ForRead)

                    If layer.Name = LayerName Then
                        Try
                            db.Clayer = id
                            IsExist = True
                        Catch ex As Exception
                            LogService._logger.LogWarning($"Error Details: {ex.Message} | StackTrace: {ex.StackTrace}")
                        End Try
                    End If
                Next

                trans.Commit()
            End Using

            LogService._logger.LogInformation($"{NameOf(Bp2LsaViewModel)}.{NameOf(SetActiveLayer)} END")
            Return IsExist
        End Function

#End Region

#Region "Format rule string"
        ''' <summary>
        ''' Normalizes spacing in a rule: one space after "(" and before ")", one space after NOT
        ''' and around AND and OR, runs of whitespace collapsed and ends trimmed. "(da_1  AND(NOT
        ''' ds_2))" becomes "( da_1 AND ( NOT ds_2 ) )". Keywords match only in upper case and as
        ''' whole words, so "and" or a code such as "BRAND" is untouched. Each replacement throws
        ''' RegexMatchTimeoutException if it runs past 150 ms.
        ''' </summary>
        Public Function FormatRuleString(rule As String) As String

            LogService._logger.LogDebug($"{NameOf(Bp2LsaViewModel)}.{NameOf(FormatRuleString)}")
            Dim timeout As TimeSpan = TimeSpan.FromMilliseconds(150)

            Dim formattedRule As String = rule.Trim()
            formattedRule = System.Text.RegularExpressions.Regex.Replace(formattedRule, "\(\s*", "( ", options:=System.Text.RegularExpressions.RegexOptions.None, matchTimeout:=timeout) ' Remove leading whitespace after '('
            formattedRule = System.Text.RegularExpressions.Regex.Replace(formattedRule, "\s*\)", " )", options:=System.Text.RegularExpressions.RegexOptions.None, matchTimeout:=timeout)
            formattedRule = System.Text.RegularExpressions.Regex.Replace(formattedRule, "\bNOT\b\s*", "NOT ", options:=System.Text.RegularExpressions.RegexOptions.None, matchTimeout:=timeout)
            formattedRule = System.Text.RegularExpressions.Regex.Replace(formattedRule, "\s*\bAND\b\s*", " AND ", options:=System.Text.RegularExpressions.RegexOptions.None, matchTimeout:=timeout)
            formattedRule = System.Text.RegularExpressions.Regex.Replace(formattedRule, "\s*\bOR\b\s*", " OR ", options:=System.Text.RegularExpressions.RegexOptions.None, matchTimeout:=timeout)
            formattedRule = System.Text.RegularExpressions.Regex.Replace(formattedRule, "\s+", " ", options:=System.Text.RegularExpressions.RegexOptions.None, matchTimeout:=timeout) ' Remove extra spaces

            Return formattedRule.Trim()
        End Function

#End Region
    End Class
End Namespace
