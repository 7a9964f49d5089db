' A WPF window for editing the option groups and selections stored in an option-link file. The
' window binds to itself, keeps the loaded groups in OptGroups, and its edit, add, copy, import
' and delete commands pass the selected tree item and OptionLinkFile to EditOptionTools. After
' each command it calls RefreshAll, which reloads the groups from disk instead of patching the
' collection in place. If an lspecFile is set, changing a selection's code, name or abbreviation
' can add entries to FindReplaceResults. The list keeps growing for the life of the window, so the
' caller can read it after closing.
Imports System.Collections.ObjectModel
Imports System.IO
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports GarbeRen.Common.Helpers
Imports GarbeRen.Common.Models
Imports GarbeRen.Common.Views

Public Class EditOptionLink

    ''' <summary>
    ''' Optional path, empty by default in the constructor, in which case EditOpt skips the
    ''' find/replace step.
    ''' </summary>
    Public Property lspecFile As String
        Get
            Return GetValue(lspecFileProperty)
        End Get
        Set(value As String)
            SetValue(lspecFileProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Every load and every edit tool reads or writes this path.
    ''' </summary>
    Public Property OptionLinkFile As String
        Get
            Return GetValue(OptionLinkFileProperty)
        End Get
        Set(value As String)
            SetValue(OptionLinkFileProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Replaced with a new collection on every refresh, so bindings see a property change rather
    ''' than item changes.
    ''' </summary>
    Public Property OptGroups As ObservableCollection(Of OptGroup)
        Get
            Return GetValue(OptGroupsProperty)
        End Get
        Set(value As ObservableCollection(Of OptGroup))
            SetValue(OptGroupsProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Never cleared here, so results from several edits in one session pile up.
    ''' </summary>
    Public Property FindReplaceResults As List(Of FindReplace)
        Get
            Return GetValue(FindReplaceResultsProperty)
        End Get
        Set(value As List(Of FindReplace))
            SetValue(FindReplaceResultsProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Registered without default metadata, so each value is null until the constructor assigns it.
    ''' </summary>
    Public Shared ReadOnly lspecFileProperty As DependencyProperty = DependencyProperty.Register("lspecFile", GetType(String), GetType(EditOptionLink))
    Public Shared ReadOnly OptionLinkFileProperty As DependencyProperty = DependencyProperty.Register("OptionLinkFile", GetType(String), GetType(EditOptionLink))
    Public Shared ReadOnly OptGroupsProperty As DependencyProperty = DependencyProperty.Register("OptGroups", GetType(ObservableCollection(Of OptGroup)), GetType(EditOptionLink))
    Public Shared ReadOnly FindReplaceResultsProperty As DependencyProperty = DependencyProperty.Register("FindReplaceResults", GetType(List(Of FindReplace)), GetType(EditOptionLink))

    Private Sub Window_Loaded(sender As Object, e As RoutedEventArgs)
        RefreshAll()
    End Sub

    Private Sub Close_Click(sender As Object, e As RoutedEventArgs)
        Me.Close()
    End Sub

    Public Sub RefreshAll()

        ' Resetting first means a missing file shows an empty tree, and
        ' AddOptSelCommand_CanExecute then sees zero groups.
        OptGroups = New ObservableCollection(Of OptGroup)

        If File.Exists(OptionLinkFile) Then

            OptGroups = GarbeRenXml.GetOptGroups(OptionLinkFile, Nothing, Nothing, True)

            ' Reruns the checked-state evaluation with a null sender so the freshly loaded groups
            ' get their selection state recomputed.
            tvOptions_Checked(Nothing, Nothing)

        End If


    End Sub

    ''' <summary>
    ''' Wired as the tree's Checked handler and also called directly by RefreshAll.
    ''' </summary>
    Public Sub tvOptions_Checked(sender As Object, e As RoutedEventArgs)
        EvalSelections.EvalOptions(sender, OptGroups, False)
    End Sub

    Private Sub tvOptions_MouseDoubleClick(sender As Object, e As MouseButtonEventArgs)

        ' SelectedItem can be an OptGroup, an OptSel or Nothing; EditOpt ignores anything else but
        ' still refreshes.
        Dim obj As Object = DirectCast(sender, TreeView).SelectedItem

        EditOpt(obj)

    End Sub

    ''' <summary>
    ''' Edits the item by its type, records lspec find/replace results for a changed selection, then
    ''' reloads from the file.
    ''' </summary>
    Private Sub EditOpt(ByVal obj As Object)

        If TypeOf obj Is OptGroup Then

            EditOptionTools.EditOptGroup(DirectCast(obj, OptGroup), OptionLinkFile, isRevit)

        ElseIf TypeOf obj Is OptSel Then

            Dim o As OptSel = DirectCast(obj, OptSel)

            Dim o_edit As OptSel = EditOptionTools.EditOptSel(o, OptionLinkFile, isRevit)

            If Not String.IsNullOrEmpty(lspecFile) Then
                'make sure the option sel has been edited
                If (o.Code = o_edit.Code AndAlso o.Name = o_edit.Name) AndAlso o.Abbr = o_edit.Abbr Then

                Else
                    ' The query is deferred, so the lspec file is read when Count is evaluated on
                    ' the next line.
                    Dim os_main = (From c In GarbeRenXml.GetOptSels(lspecFile, False) Where c.Code = o.Code)
                    ' Find/replace runs only when the selection's original code is not among the
                    ' lspec file's own selections.
                    If os_main.Count < 1 Then
                        For Each frr As FindReplace In GarbeRenXml.FindReplaceOptSet(lspecFile, o, o_edit)
                            Me.FindReplaceResults.Add(frr)
                        Next
                    End If
                End If
            End If

        End If

        ' Runs in every branch, including an unknown item type, so the tree always reflects the
        ' file.
        RefreshAll()

    End Sub

    ''' <summary>
    ''' Each get builds a new RelayCommand; its enabled state comes back through CommandManager
    ''' requery rather than a stored instance.
    ''' </summary>
    Public ReadOnly Property AddOptGroupCommand As ICommand
        Get
            Return New RelayCommand(AddressOf AddOptGroupCommand_Execute, AddressOf AddOptGroupCommand_CanExecute)
        End Get
    End Property

    Private Function AddOptGroupCommand_CanExecute(ByVal obj As Object) As Boolean
        Return True
    End Function

    Private Sub AddOptGroupCommand_Execute(ByVal obj As Object)
        EditOptionTools.AddOptGroup(OptionLinkFile, isRevit)
        RefreshAll()
    End Sub

    Public ReadOnly Property AddOptSelCommand As ICommand
        Get
            Return New RelayCommand(AddressOf AddOptSelCommand_Execute, AddressOf AddOptSelCommand_CanExecute)
        End Get
    End Property

    Private Function AddOptSelCommand_CanExecute(ByVal obj As Object) As Boolean
        ' With no groups loaded there is nothing to attach a new selection to, so the command is
        ' disabled.
        If OptGroups.Count > 0 Then
            Return True
        Else
            Return False
        End If
    End Function

    Private Sub AddOptSelCommand_Execute(ByVal obj As Object)

        ' Stays Nothing when the parameter is neither a group nor a selection, and is passed on as
        ' Nothing.
        Dim og As OptGroup = Nothing

        If TypeOf obj Is OptGroup Then
            og = DirectCast(obj, OptGroup)
        ElseIf TypeOf obj Is OptSel Then
            og = DirectCast(obj, OptSel).OptGroup
        End If

        EditOptionTools.AddOptSel(og, OptionLinkFile, isRevit)
        RefreshAll()
    End Sub

    Public ReadOnly Property EditOptCommand As ICommand
        Get
            Return New RelayCommand(AddressOf EditOptCommand_Execute, AddressOf EditOptCommand_CanExecute)
        End Get
    End Property

    Private Function EditOptCommand_CanExecute(ByVal obj As Object) As Boolean
        If TypeOf obj Is OptGroup Then
            Return True
        ElseIf TypeOf obj Is OptSel Then
            Return True
        Else
            Return False
        End If
    End Function

    Private Sub EditOptCommand_Execute(ByVal obj As Object)

        EditOpt(obj)

    End Sub

    Public ReadOnly Property CopyOptCommand As ICommand
        Get
            Return New RelayCommand(AddressOf CopyOptCommand_Execute, AddressOf CopyOptCommand_CanExecute)
        End Get
    End Property

    Private Function CopyOptCommand_CanExecute(ByVal obj As Object) As Boolean
        If TypeOf obj Is OptGroup Then
            Return True
        ElseIf TypeOf obj Is OptSel Then
            Return True
        Else
            Return False
        End If
    End Function

    Private Sub CopyOptCommand_Execute(ByVal obj As Object)
        If TypeOf obj Is OptGroup Then
            EditOptionTools.CopyOptGroup(DirectCast(obj, OptGroup), OptionLinkFile, isRevit)
        ElseIf TypeOf obj Is OptSel Then
            EditOptionTools.CopyOptSel(DirectCast(obj, OptSel), OptionLinkFile, isRevit)
        End If
        RefreshAll()
    End Sub

    Public ReadOnly Property ImportOptCommand As ICommand
        Get
            Return New RelayCommand(AddressOf ImportOptCommand_Execute, AddressOf ImportOptCommand_CanExecute)
        End Get
    End Property

    Private Function ImportOptCommand_CanExecute(ByVal obj As Object) As Boolean
        Return True
    End Function

    Private Sub ImportOptCommand_Execute(ByVal obj As Object)

        ' ImportOpt gets a list copy of the current groups, not the bound collection.
        EditOptionTools.ImportOpt(OptGroups.ToList, OptionLinkFile)

        RefreshAll()

    End Sub


    Public ReadOnly Property DeleteOptCommand As ICommand
        Get
            Return New RelayCommand(AddressOf DeleteOptCommand_Execute, AddressOf DeleteOptCommand_CanExecute)
        End Get
    End Property

    Private Function DeleteOptCommand_CanExecute(ByVal obj As Object) As Boolean

        If TypeOf obj Is OptGroup Then
            Return True
        ElseIf TypeOf obj Is OptSel Then
            ' A default selection cannot be deleted, though its whole group can.
            If DirectCast(obj, OptSel).IsDefault Then
                Return False
            End If
            Return True
        Else
            Return False
        End If

    End Function

    Private Sub DeleteOptCommand_Execute(ByVal obj As Object)
        If TypeOf obj Is OptGroup Then
            EditOptionTools.DelOptGroup(DirectCast(obj, OptGroup), OptionLinkFile)
        ElseIf TypeOf obj Is OptSel Then
            EditOptionTools.DelOptSel(DirectCast(obj, OptSel), OptionLinkFile)
        End If
        RefreshAll()
    End Sub

    ''' <summary>
    ''' InitializeComponent runs before any property is set, and setting DataContext last makes the
    ''' XAML bindings resolve against the populated properties and commands.
    ''' </summary>
    Public Sub New(ByVal _linkfile As String, Optional ByVal _lspecfile As String = "")

        MyBase.New()
        Me.InitializeComponent()
        Me.OptionLinkFile = _linkfile
        Me.lspecFile = _lspecfile
        ' Starting with empty collections gives bindings and CanExecute something non-null before
        ' Window_Loaded triggers the first refresh.
        Me.OptGroups = New ObservableCollection(Of OptGroup)
        Me.FindReplaceResults = New List(Of FindReplace)
        Me.DataContext = Me

    End Sub

End Class
