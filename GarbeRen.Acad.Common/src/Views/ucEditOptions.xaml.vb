Imports System.Collections.ObjectModel
Imports System.IO
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports GarbeRen.Acad.Common.Helpers
Imports GarbeRen.Common
Imports GarbeRen.Common.Models
Imports GarbeRen.Logging
Imports GarbeRen.Logging.LogService
Imports System.Xml.Linq

Namespace Views
    Public Class ucEditOptions

        ''' <summary>
        ''' Registered without metadata, so each property starts as Nothing until the constructor or
        ''' RefreshAll assigns a collection.
        ''' </summary>
        Public Shared ReadOnly OptGroupsProperty As DependencyProperty = DependencyProperty.Register("OptGroups", GetType(ObservableCollection(Of OptGroup)), GetType(ucEditOptions))
        Public Shared ReadOnly OptSetsProperty As DependencyProperty = DependencyProperty.Register("OptSets", GetType(ObservableCollection(Of OptSet)), GetType(ucEditOptions))
        Public Shared ReadOnly LoadOptSetProperty As DependencyProperty = DependencyProperty.Register("LoadOptSet", GetType(OptSet), GetType(ucEditOptions))

        ''' <summary>
        ''' RefreshAll assigns a new collection here instead of clearing the old one, so bindings
        ''' pick up the change through the dependency property.
        ''' </summary>
        Public Property OptGroups As ObservableCollection(Of OptGroup)
            Get
                Return GetValue(OptGroupsProperty)
            End Get
            Set(value As ObservableCollection(Of OptGroup))
                SetValue(OptGroupsProperty, value)
            End Set
        End Property

        Public Property OptSets As ObservableCollection(Of OptSet)
            Get
                Return GetValue(OptSetsProperty)
            End Get
            Set(value As ObservableCollection(Of OptSet))
                SetValue(OptSetsProperty, value)
            End Set
        End Property

        Public Property LoadOptSet As OptSet
            Get
                Return GetValue(LoadOptSetProperty)
            End Get
            Set(value As OptSet)
                SetValue(LoadOptSetProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' The first tvOptions_Checked call runs inside RefreshAll only when the spec file exists;
        ''' this second call evaluates selections even when no project or file was found.
        ''' </summary>
        Private Sub UserControl_Loaded(sender As Object, e As RoutedEventArgs)
            RefreshAll()
            tvOptions_Checked(Nothing, Nothing)
        End Sub

        ''' <summary>
        ''' Each step replaces state rather than merging it, so a project change or a deleted spec
        ''' file leaves empty lists and no stale entries.
        ''' </summary>
        Public Sub RefreshAll()
            _logger.LogInformation($"{NameOf(ucEditOptions)}.{NameOf(RefreshAll)} START")

            OptGroups = New ObservableCollection(Of OptGroup)
            OptSets = New ObservableCollection(Of OptSet)
            ' Cleared first so that when no project is open, the command handlers that test for an
            ' empty path skip their file writes.
            ucEditOptionsViewModel.lspecFile = String.Empty

            If Autodesk.Aec.Project.ProjectBaseServices.Service.ProjectManager.HasCurrentProject Then
                Dim di As FileInfo = New FileInfo(Autodesk.Aec.Project.ProjectBaseServices.Service.ProjectManager.CurrentProjectFileName.Path)
                ' The spec file always sits beside the project file. A project file in folder P
                ' gives P\garberen.xml.
                ucEditOptionsViewModel.lspecFile = di.DirectoryName & "\garberen.xml"

                ' When the project exists but the file does not, the path stays set while both
                ' lists stay empty.
                If File.Exists(ucEditOptionsViewModel.lspecFile) Then
                    ' The file is parsed once, and that one XDocument is handed to both readers so
                    ' groups and sets come from the same snapshot.
                    Dim lsDoc As XDocument = XDocument.Load(ucEditOptionsViewModel.lspecFile)
                    OptGroups = GarbeRenXml.GetOptGroups(ucEditOptionsViewModel.lspecFile, Nothing, lsDoc)
                    OptSets = GarbeRenXml.GetOptSets(lsDoc)

                    ' The groups were just rebuilt, so the check state is evaluated again against
                    ' the new objects.
                    tvOptions_Checked(Nothing, Nothing)

                End If
            End If

            _logger.LogInformation($"{NameOf(ucEditOptions)}.{NameOf(RefreshAll)} END")
        End Sub

        Private Sub tvOptions_Checked(sender As Object, e As RoutedEventArgs)
            _logger.LogInformation($"{NameOf(ucEditOptions)}.{NameOf(tvOptions_Checked)} START")
            ' sender is Nothing when called from the load or refresh path rather than from a tree
            ' check event.
            EvalSelections.EvalOptions(sender, OptGroups, False)

            _logger.LogInformation($"{NameOf(ucEditOptions)}.{NameOf(tvOptions_Checked)} END")
        End Sub

        Private Sub tvOptions_MouseDoubleClick(sender As Object, e As System.Windows.Input.MouseButtonEventArgs)
            _logger.LogInformation($"{NameOf(ucEditOptions)}.{NameOf(tvOptions_MouseDoubleClick)} START")

            ' The handler is wired to the tree, so sender is cast straight to TreeView;
            ' SelectedItem may be a group, an option or Nothing, and EditOpt sorts that out.
            Dim treeView As TreeView = sender
            Dim obj As Object = treeView.SelectedItem
            EditOpt(obj)

            _logger.LogInformation($"{NameOf(ucEditOptions)}.{NameOf(tvOptions_MouseDoubleClick)} END")
        End Sub

        ''' <summary>
        ''' Only unlinked groups and options open an editor; other objects, including Nothing, fall
        ''' through to the sibling panel refresh alone.
        ''' </summary>
        Private Sub EditOpt(obj As Object)
            _logger.LogInformation($"{NameOf(ucEditOptions)}.{NameOf(EditOpt)} START")

            If TypeOf obj Is OptGroup Then
                Dim selOptGroup As OptGroup = obj

                If selOptGroup.IsLinked = False Then
                    ' The editor returns the group as edited; its code may be unchanged.
                    Dim newOptGroup As OptGroup = EditOptionTools.EditOptGroup(selOptGroup, ucEditOptionsViewModel.lspecFile)

                    ' Option rules are rewritten from the old lower-cased group code to the new
                    ' one, with empty names, and this runs even when the code is unchanged.
                    GarbeRenXml.FindReplaceOptSelRules(ucEditOptionsViewModel.lspecFile, New OptSel(selOptGroup.Code.ToLower, "", False), New OptSel(newOptGroup.Code.ToLower, "", False))
                    RefreshAll()
                End If

            ElseIf TypeOf obj Is OptSel Then
                Dim selOptSel As OptSel = obj

                If selOptSel.IsLinked = False Then
                    ' The returned option is compared with the original field by field below.
                    Dim newOptSel As OptSel = EditOptionTools.EditOptSel(selOptSel, ucEditOptionsViewModel.lspecFile)
                    If String.IsNullOrEmpty(ucEditOptionsViewModel.lspecFile) = False Then
                        ' True when any of Code, Name or Abbr changed; for example, a name change
                        ' alone makes the grouped test false, its Not true, and the block runs,
                        ' while an untouched option skips it.
                        If Not (selOptSel.Code = newOptSel.Code AndAlso selOptSel.Name = newOptSel.Name) OrElse selOptSel.Abbr <> newOptSel.Abbr Then
                            ' Rewrites the spec file's option sets and returns the find/replace
                            ' pairs; that list later drives file renaming.
                            Dim findReps As List(Of FindReplace) = GarbeRenXml.FindReplaceOptSet(ucEditOptionsViewModel.lspecFile, selOptSel, newOptSel)

                            GarbeRenXml.FindReplaceOptSelRules(ucEditOptionsViewModel.lspecFile, selOptSel, newOptSel)

                            ' Drawings are rewritten only after a code change and a Yes from the
                            ' user; a name or abbreviation change stays in the spec file and
                            ' project files.
                            If selOptSel.Code <> newOptSel.Code Then
                                If MessageBox.Show("Execute Find/Replace option rule in project?", "Option Code Changed", MessageBoxButton.YesNo, MessageBoxImage.Question) = MessageBoxResult.Yes Then
                                    DwgTools.BatchFindAndReplaceOptionRule(True, selOptSel.Code, newOptSel.Code)
                                End If
                            End If

                            If findReps.Count > 0 Then
                                ProjectTools.RenameProjectFiles(findReps)
                            End If
                        End If
                    End If
                    ' Runs whether or not anything changed, so the tree is rebuilt from the file
                    ' after every option edit.
                    RefreshAll()


                End If
            End If
            ' Sibling panel failures are logged as warnings, so the edit already written to the
            ' spec file stays in place.
            Try
                psGarbeRen.ucOptPackages.RefreshAll()
                psGarbeRen.ucOptSets.RefreshAll()
            Catch ex As Exception
                _logger.LogWarning($"Error Details: {ex.Message} | StackTrace: {ex.StackTrace}")
            End Try

            _logger.LogInformation($"{NameOf(ucEditOptions)}.{NameOf(EditOpt)} END")
        End Sub

#Region "COMMANDS"
        Public ReadOnly Property AddOptGroupCommand As ICommand
            Get
                ' Each read of the property builds a new RelayCommand around the same pair of
                ' handlers.
                Return New RelayCommand(AddressOf AddOptGroupCommand_Execute, AddressOf AddOptGroupCommand_CanExecute)
            End Get
        End Property

        Private Function AddOptGroupCommand_CanExecute(obj As Object) As Boolean
            Return True
        End Function

        Private Sub AddOptGroupCommand_Execute(obj As Object)
            _logger.LogInformation($"{NameOf(ucEditOptions)}.{NameOf(AddOptGroupCommand_Execute)} START")
            ' Refreshed first so the path is the current project's; with no project it is empty,
            ' and GarbeRenXml would write an empty path to the file it used last.
            RefreshAll()
            If ucEditOptionsViewModel.lspecFile <> "" Then
                EditOptionTools.AddOptGroup(ucEditOptionsViewModel.lspecFile)
            End If

            RefreshAll()
            _logger.LogInformation($"{NameOf(ucEditOptions)}.{NameOf(AddOptGroupCommand_Execute)} END")
        End Sub

        Public ReadOnly Property AddOptSelCommand As ICommand
            Get
                Return New RelayCommand(AddressOf AddOptSelCommand_Execute, AddressOf AddOptSelCommand_CanExecute)
            End Get
        End Property

        Private Function AddOptSelCommand_CanExecute(obj As Object) As Boolean
            ' Adding an option needs a group to attach to, so the command stays disabled until at
            ' least one group is loaded.
            If OptGroups.Count > 0 Then Return True
            Return False
        End Function

        Private Sub AddOptSelCommand_Execute(obj As Object)
            _logger.LogInformation($"{NameOf(ucEditOptions)}.{NameOf(AddOptSelCommand_Execute)} START")
            Dim optGroup As OptGroup = Nothing
            ' The parameter can be the group or one of its options; an option resolves to its own
            ' group, and any other value passes Nothing on.
            If TypeOf obj Is OptGroup Then
                optGroup = obj
            ElseIf TypeOf obj Is OptSel Then
                Dim docOptSel As OptSel = obj
                optGroup = docOptSel.OptGroup
            End If
            EditOptionTools.AddOptSel(optGroup, ucEditOptionsViewModel.lspecFile)
            RefreshAll()
            _logger.LogInformation($"{NameOf(ucEditOptions)}.{NameOf(AddOptSelCommand_Execute)} END")
        End Sub

        Public ReadOnly Property EditOptCommand As ICommand
            Get
                Return New RelayCommand(AddressOf EditOptCommand_Execute, AddressOf EditOptCommand_CanExecute)
            End Get
        End Property

        Private Function EditOptCommand_CanExecute(obj As Object) As Boolean
            ' Linked groups and options cannot be edited here; any object that is neither type
            ' disables the command.
            If TypeOf obj Is OptGroup Then
                Dim selOptGroup As OptGroup = obj
                If selOptGroup.IsLinked Then Return False
                Return True
            End If
            If TypeOf obj Is OptSel Then
                Dim selOptSel As OptSel = obj
                If selOptSel.IsLinked Then Return False
                Return True
            End If
            Return False
        End Function

        Private Sub EditOptCommand_Execute(obj As Object)
            _logger.LogInformation($"{NameOf(ucEditOptions)}.{NameOf(EditOptCommand_Execute)} START")
            EditOpt(obj)
            _logger.LogInformation($"{NameOf(ucEditOptions)}.{NameOf(EditOptCommand_Execute)} END")
        End Sub

        Public ReadOnly Property CopyOptCommand As ICommand
            Get
                Return New RelayCommand(AddressOf CopyOptCommand_Execute, AddressOf CopyOptCommand_CanExecute)
            End Get
        End Property

        Private Function CopyOptCommand_CanExecute(obj As Object) As Boolean
            ' Copying, unlike edit and delete, is allowed for linked items too.
            If TypeOf obj Is OptGroup Then Return True
            If TypeOf obj Is OptSel Then Return True
            Return False
        End Function

        ''' <summary>
        ''' The copy is written to the spec file first; RefreshAll then brings it into the tree.
        ''' </summary>
        Private Sub CopyOptCommand_Execute(obj As Object)
            _logger.LogInformation($"{NameOf(ucEditOptions)}.{NameOf(CopyOptCommand_Execute)} START")
            If TypeOf obj Is OptGroup Then
                Dim selOptGroup As OptGroup = obj
                EditOptionTools.CopyOptGroup(selOptGroup, ucEditOptionsViewModel.lspecFile)
            ElseIf TypeOf obj Is OptSel Then
                Dim selOptSel As OptSel = obj
                EditOptionTools.CopyOptSel(selOptSel, ucEditOptionsViewModel.lspecFile)

            End If
            RefreshAll()
            _logger.LogInformation($"{NameOf(ucEditOptions)}.{NameOf(CopyOptCommand_Execute)} END")
        End Sub

        Public ReadOnly Property ImportOptCommand As ICommand
            Get
                Return New RelayCommand(AddressOf ImportOptCommand_Execute, AddressOf ImportOptCommand_CanExecute)
            End Get
        End Property

        Private Function ImportOptCommand_CanExecute(obj As Object) As Boolean
            Return True
        End Function

        Private Sub ImportOptCommand_Execute(obj As Object)
            _logger.LogInformation($"{NameOf(ucEditOptions)}.{NameOf(ImportOptCommand_Execute)} START")
            ' Reloaded first so the path is the current project's; the existing groups are then
            ' read fresh from the file rather than taken from the bound collection.
            RefreshAll()
            If ucEditOptionsViewModel.lspecFile <> "" Then
                EditOptionTools.ImportOpt(GarbeRenXml.GetOptGroups(ucEditOptionsViewModel.lspecFile).ToList, ucEditOptionsViewModel.lspecFile)
            End If
            RefreshAll()
            _logger.LogInformation($"{NameOf(ucEditOptions)}.{NameOf(ImportOptCommand_Execute)} END")
        End Sub

        Public ReadOnly Property DeleteOptCommand As ICommand
            Get
                Return New RelayCommand(AddressOf DeleteOptCommand_Execute, AddressOf DeleteOptCommand_CanExecute)
            End Get
        End Property

        Private Function DeleteOptCommand_CanExecute(obj As Object) As Boolean
            If TypeOf obj Is OptGroup Then
                Dim selOptGroup As OptGroup = obj
                If selOptGroup.IsLinked Then Return False
                Return True
            End If
            If TypeOf obj Is OptSel Then
                Dim selOptSel As OptSel = obj
                ' An option marked default cannot be deleted even when it is unlinked.
                If selOptSel.IsLinked OrElse selOptSel.IsDefault Then Return False
                Return True
            End If
            Return False
        End Function

        Private Sub DeleteOptCommand_Execute(obj As Object)
            _logger.LogInformation($"{NameOf(ucEditOptions)}.{NameOf(DeleteOptCommand_Execute)} START")

            ' Unlike the other write commands, this handler does not call RefreshAll; it refreshes
            ' only the two sibling panels.
            ucEditOptionsViewModel.DelOpt(obj)

            Try
                psGarbeRen.ucOptPackages.RefreshAll()
                psGarbeRen.ucOptSets.RefreshAll()
            Catch ex As Exception
                _logger.LogWarning($"Error Details: {ex.Message} | StackTrace: {ex.StackTrace}")
            End Try

            _logger.LogInformation($"{NameOf(ucEditOptions)}.{NameOf(DeleteOptCommand_Execute)} END")
        End Sub

        Public ReadOnly Property ReloadCommand As ICommand
            Get
                Return New RelayCommand(AddressOf ReloadCommand_Execute, AddressOf ReloadCommand_CanExecute)
            End Get
        End Property

        Private Function ReloadCommand_CanExecute(obj As Object) As Boolean
            Return True
        End Function

        ''' <summary>
        ''' Reloads this panel from the spec file and then the two sibling panels, whose failures
        ''' are only logged.
        ''' </summary>
        Private Sub ReloadCommand_Execute(obj As Object)
            _logger.LogInformation($"{NameOf(ucEditOptions)}.{NameOf(ReloadCommand_Execute)} START")
            RefreshAll()
            Try
                psGarbeRen.ucOptPackages.RefreshAll()
                psGarbeRen.ucOptSets.RefreshAll()
            Catch ex As Exception
                _logger.LogWarning($"Error Details: {ex.Message} | StackTrace: {ex.StackTrace}")
            End Try

            _logger.LogInformation($"{NameOf(ucEditOptions)}.{NameOf(ReloadCommand_Execute)} END")

        End Sub

#End Region

        Public Sub New()
            InitializeComponent()

            Dim acadVersion As Version = Autodesk.AutoCAD.ApplicationServices.Core.Application.Version
            ' The background changes only for versions that pass this test, for example 23.1 or
            ' 24.0 but not 23.0.
            If acadVersion.Major >= 24 OrElse (acadVersion.Major >= 23 AndAlso acadVersion.Minor >= 1) Then
                Dim converter As New System.Windows.Media.BrushConverter
                ' A fixed brush is parsed from a hex color string and replaces the background set
                ' in XAML.
                Me.Background = DirectCast(converter.ConvertFrom("#3B4453"), System.Windows.Media.Brush)
            End If
            ' Empty collections, set before any load, let bindings and AddOptSelCommand_CanExecute
            ' read Count without meeting Nothing.
            OptGroups = New ObservableCollection(Of OptGroup)
            OptSets = New ObservableCollection(Of OptSet)

            ' Bindings and command references in the XAML resolve against this control's own
            ' properties.
            DataContext = Me
        End Sub

    End Class

End Namespace
