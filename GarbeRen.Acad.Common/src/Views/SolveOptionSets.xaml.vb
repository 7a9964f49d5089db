' A WPF dialog for choosing option sets, arranged into numbered option-set groups, and project
' files with their solve items, then closing with a dialog result. The constructor creates empty
' collections and tree roots, reads the dispatch queue folder from settings, and binds the window
' to itself. Window_Loaded then copies lspecFile into the option-set tree, adds a first group, and
' loads the solve index from the project database. Each command acts on the tree node passed as
' its parameter. The outcome is left in the public DialogResult, SolveUsed, JobPriority and the
' selection state of the trees.
Imports System.Collections.ObjectModel
Imports System.IO
Imports System.Windows
Imports System.Windows.Controls.Primitives
Imports System.Windows.Input

Imports Autodesk.Aec.Project
Imports GarbeRen.Acad.Common.Helpers
Imports GarbeRen.Acad.Common.Models
Imports GarbeRen.Common
Imports GarbeRen.Common.Models
Imports GarbeRen.Logging

Namespace Views
Public Class SolveOptionSets
  ''' <summary>
  ''' Must be set before the window loads. Window_Loaded copies it into OptSetsGrouped, and
  ''' RefreshSolveIndex passes it both to the database query and to ProjectTools.GetProjectFiles.
  ''' </summary>
  Public lspecFile As String
  ''' <summary>
  ''' Set to True only by OkUsedCommand, so the two OK paths can be told apart after the dialog
  ''' returns. Cancel and the plain OK command leave it False.
  ''' </summary>
  Public SolveUsed As Boolean = False
#Region "Properties"
  ''' <summary>
  ''' Registered without metadata, so it reads False until set. None of the shown code reads or
  ''' writes it.
  ''' </summary>
  Public Shared ReadOnly MirrorProperty As DependencyProperty = DependencyProperty.Register("Mirror", GetType(Boolean), GetType(SolveOptionSets))
  Public Property Mirror() As Boolean
    Get
      ' GetValue returns Object, and the implicit conversion to Boolean relies on late-bound
      ' conversion. The same pattern is used in every getter below.
      Return GetValue(MirrorProperty)
    End Get
    Set(ByVal value As Boolean)
      SetValue(MirrorProperty, value)
    End Set
  End Property

  ''' <summary>
  ''' Pool of group names. The count of OptSetGroups is capped at this collection's count, and the
  ''' nth added group takes the name of the nth entry here.
  ''' </summary>
  Public Shared ReadOnly OptGroupsProperty As DependencyProperty = DependencyProperty.Register("OptGroups", GetType(ObservableCollection(Of OptGroup)), GetType(SolveOptionSets))
  Public Property OptGroups() As ObservableCollection(Of OptGroup)
    Get
      Return GetValue(OptGroupsProperty)
    End Get
    Set(ByVal value As ObservableCollection(Of OptGroup))
      SetValue(OptGroupsProperty, value)
    End Set
  End Property

  ''' <summary>
  ''' Flat list of option sets. It is handed, together with OptSetGroups, to
  ''' OptSetsGrouped.BuildOptSetTree whenever the tree is rebuilt.
  ''' </summary>
  Public Shared ReadOnly OptSetsProperty As DependencyProperty = DependencyProperty.Register("OptSets", GetType(ObservableCollection(Of OptSet)), GetType(SolveOptionSets))
  Public Property OptSets() As ObservableCollection(Of OptSet)
    Get
      Return GetValue(OptSetsProperty)
    End Get
    Set(ByVal value As ObservableCollection(Of OptSet))
      SetValue(OptSetsProperty, value)
    End Set
  End Property

  Public Shared ReadOnly OptSetsGroupedProperty As DependencyProperty = DependencyProperty.Register("OptSetsGrouped", GetType(OptSetGroup), GetType(SolveOptionSets))
  Public Property OptSetsGrouped() As OptSetGroup
    Get
      Return GetValue(OptSetsGroupedProperty)
    End Get
    Set(ByVal value As OptSetGroup)
      SetValue(OptSetsGroupedProperty, value)
    End Set
  End Property

  ''' <summary>
  ''' The groups the user has added, in order. Adding appends to the end and removing takes from the
  ''' end, so positions always line up with OptGroups by index.
  ''' </summary>
  Public Shared ReadOnly OptSetGroupsProperty As DependencyProperty = DependencyProperty.Register("OptSetGroups", GetType(ObservableCollection(Of OptGroup)), GetType(SolveOptionSets))
  Public Property OptSetGroups() As ObservableCollection(Of OptGroup)
    Get
      Return GetValue(OptSetGroupsProperty)
    End Get
    Set(ByVal value As ObservableCollection(Of OptGroup))
      SetValue(OptSetGroupsProperty, value)
    End Set
  End Property

  Public Shared ReadOnly ProjectFilesProperty As DependencyProperty = DependencyProperty.Register("ProjectFiles", GetType(FolderModel), GetType(SolveOptionSets))
  Public Property ProjectFiles() As FolderModel
    Get
      Return GetValue(ProjectFilesProperty)
    End Get
    Set(ByVal value As FolderModel)
      SetValue(ProjectFilesProperty, value)
    End Set
  End Property

  ''' <summary>
  ''' Replaced as a whole by RefreshSolveIndex. Assigning through the dependency property notifies
  ''' the bound tree of the new instance.
  ''' </summary>
  Public Shared ReadOnly UsedProjectFilesProperty As DependencyProperty = DependencyProperty.Register("UsedProjectFiles", GetType(FolderModel), GetType(SolveOptionSets))
  Public Property UsedProjectFiles() As FolderModel
    Get
      Return GetValue(UsedProjectFilesProperty)
    End Get
    Set(ByVal value As FolderModel)
      SetValue(UsedProjectFilesProperty, value)
    End Set
  End Property

  ''' <summary>
  ''' Gates the high and low priority commands. While it is False, both checkboxes are forced off
  ''' and JobPriority falls back to Normal.
  ''' </summary>
  Public Shared ReadOnly SolveOnServerProperty As DependencyProperty = DependencyProperty.Register("SolveOnServer", GetType(Boolean), GetType(SolveOptionSets))
  Public Property SolveOnServer() As Boolean
    Get
      Return GetValue(SolveOnServerProperty)
    End Get
    Set(ByVal value As Boolean)
      SetValue(SolveOnServerProperty, value)
    End Set
  End Property

  ''' <summary>
  ''' Folder path from settings. SolveOnServerCommand is enabled only while it names an existing
  ''' directory.
  ''' </summary>
  Public Shared ReadOnly DispatchQueueProperty As DependencyProperty = DependencyProperty.Register("DispatchQueue", GetType(String), GetType(SolveOptionSets))
  Public Property DispatchQueue() As String
    Get
      Return GetValue(DispatchQueueProperty)
    End Get
    Set(value As String)
      SetValue(DispatchQueueProperty, value)
    End Set
  End Property

  ''' <summary>
  ''' Normal unless exactly one of PriorityHigh or PriorityLow is checked. The check commands keep
  ''' High and Low mutually exclusive.
  ''' </summary>
  Public Shared JobPriorityProperty As DependencyProperty = DependencyProperty.Register("JobPriority", GetType(JobPriority), GetType(SolveOptionSets))
  Public Property JobPriority As JobPriority
    Get
      Return GetValue(JobPriorityProperty)
    End Get
    Set(value As JobPriority)
      SetValue(JobPriorityProperty, value)
    End Set
  End Property

  Public Shared PriorityHighProperty As DependencyProperty = DependencyProperty.Register("PriorityHigh", GetType(Boolean), GetType(SolveOptionSets))
  Public Property PriorityHigh As Boolean
    Get
      Return GetValue(PriorityHighProperty)
    End Get
    Set(value As Boolean)
      SetValue(PriorityHighProperty, value)
    End Set
  End Property

  Public Shared PriorityLowProperty As DependencyProperty = DependencyProperty.Register("PriorityLow", GetType(Boolean), GetType(SolveOptionSets))
  Public Property PriorityLow As Boolean
    Get
      Return GetValue(PriorityLowProperty)
    End Get
    Set(value As Boolean)
      SetValue(PriorityLowProperty, value)
    End Set
  End Property
#End Region

#Region "Methods/Commands"
  ''' <summary>
  ''' Rebuilds the grouped option-set tree from the current OptSets and OptSetGroups.
  ''' </summary>
  Private Sub ReloadOptSets()
    LogService._logger.LogInformation($"{NameOf(SolveOptionSets)}.{NameOf(ReloadOptSets)} START", Nothing)
    OptSetsGrouped.BuildOptSetTree(OptSets.ToList, OptSetGroups.ToList, False)
    LogService._logger.LogInformation($"{NameOf(SolveOptionSets)}.{NameOf(ReloadOptSets)} END", Nothing)
  End Sub

  ''' <summary>
  ''' The Using block disposes the WaitCursor even if the refresh throws. Passing False forces a
  ''' fresh scan of the sheets instead of a database read.
  ''' </summary>
  Private Sub RefreshUsedProjectFiles_Click(sender As Object, e As RoutedEventArgs)
    LogService._logger.LogInformation($"{NameOf(SolveOptionSets)}.{NameOf(RefreshUsedProjectFiles_Click)} START", Nothing)
    Using New WaitCursor
      RefreshSolveIndex(False)
    End Using
    LogService._logger.LogInformation($"{NameOf(SolveOptionSets)}.{NameOf(RefreshUsedProjectFiles_Click)} END", Nothing)
  End Sub

  ''' <summary>
  ''' With FromDB True, it reads the stored index for lspecFile. With False, it rescans all sheets
  ''' and saves that index back to the database. Either way, each item then gets its solve date from
  ''' the log, and the used-files tree is rebuilt around the items, fully deselected and expanded.
  ''' </summary>
  Public Sub RefreshSolveIndex(FromDB As Boolean)
    LogService._logger.LogInformation($"{NameOf(SolveOptionSets)}.{NameOf(RefreshSolveIndex)} START", Nothing)
    ' The database lives beside the current project file. For example, a project at folder\Job.apj
    ' gives folder\garberen.s3db.
    Dim dirInfo = New FileInfo(ProjectBaseServices.Service.ProjectManager.CurrentProjectFileName.Path)
    Dim projDBfile = dirInfo.DirectoryName & "\garberen.s3db"

    'Retrieve solve Index
    Dim solveIndex As List(Of SolveItem)
    If FromDB Then
      solveIndex = GarbeRenSQL.GetSolveIndex(projDBfile, Me.lspecFile)
    Else
      solveIndex = ProjectTools.GetAllSheetSolveItems()
      GarbeRenSQL.SaveSolveIndex(projDBfile, solveIndex)
    End If

    ' Issues one database lookup per solve item, filling DateSolved from the solve log.
    For Each si In solveIndex
      si.DateSolved = GarbeRenSQL.GetSolveLogDate(projDBfile, si)
    Next
    ' dirInfo.FullName is the full path of the project file itself. A new FolderModel replaces the
    ' old one, so any earlier selection in this tree is discarded.
    UsedProjectFiles = ProjectTools.GetProjectFiles(lspecFile, dirInfo.FullName, True, True, Nothing)
    UsedProjectFiles.AddSolveItems(solveIndex)
    ' Clearing every selection and expanding every node gives the user an empty starting choice
    ' with all files visible.
    UsedProjectFiles.SelAllFiles(False)
    UsedProjectFiles.ExpandAllFiles(True)
    LogService._logger.LogInformation($"{NameOf(SolveOptionSets)}.{NameOf(RefreshSolveIndex)} END", Nothing)
  End Sub

  ''' <summary>
  ''' Each read of this property builds a new RelayCommand. CanExecute is always True.
  ''' </summary>
  Public ReadOnly Property OkCommand As ICommand
    Get
      Dim command = New RelayCommand(Sub(a) OkCommand_Execute(a), Function(a) OkCommand_CanExecute(a))
      Return command
    End Get
  End Property

  Private Function OkCommand_CanExecute(ByVal obj As Object) As Boolean
    Return True
  End Function

  Private Sub OkCommand_Execute(ByVal obj As Object)
    ' Setting DialogResult works only on a window shown with ShowDialog, and it closes such a
    ' window. Close is also called after it.
    DialogResult = True
    Close()
  End Sub

  Public ReadOnly Property OkUsedCommand As ICommand
    Get
      Dim command = New RelayCommand(Sub(a) OkUsedCommand_Execute(a), Function(a) OkUsedCommand_CanExecute(a))
      Return command
    End Get
  End Property

  Private Function OkUsedCommand_CanExecute(ByVal obj As Object) As Boolean
    Return True
  End Function

  ''' <summary>
  ''' Same as OK, but it first flags SolveUsed so the caller can distinguish this path.
  ''' </summary>
  Private Sub OkUsedCommand_Execute(ByVal obj As Object)
    SolveUsed = True
    DialogResult = True
    Close()
  End Sub

  Public ReadOnly Property CancelCommand As ICommand
    Get
      Dim command = New RelayCommand(Sub(a) CancelCommand_Execute(a), Function(a) CancelCommand_CanExecute(a))
      Return command
    End Get
  End Property

  Private Function CancelCommand_CanExecute(ByVal obj As Object) As Boolean
    Return True
  End Function

  ''' <summary>
  ''' Closes without setting DialogResult, so ShowDialog reports False and SolveUsed stays False.
  ''' </summary>
  Private Sub CancelCommand_Execute(ByVal po As PolyOpt)
    Close()
  End Sub


  Public ReadOnly Property SolveOnServerCommand As ICommand
    Get
      Dim command = New RelayCommand(Sub(a) SolveOnServerCommand_Execute(a), Function(a) SolveOnServerCommand_CanExecute(a))
      Return command
    End Get
  End Property

  ''' <summary>
  ''' Enabled only when DispatchQueue names an existing folder. A null or malformed path makes the
  ''' DirectoryInfo constructor throw; that is logged and the command stays disabled.
  ''' </summary>
  Private Function SolveOnServerCommand_CanExecute(ByVal obj As Object) As Boolean
    Try
      Dim dispatchDir As New DirectoryInfo(Me.DispatchQueue)
      If dispatchDir.Exists Then Return True
    Catch ex As Exception
      LogService._logger.LogWarning($"Error Details: {ex.Message} | StackTrace: {ex.StackTrace}", Nothing)
    End Try
    Return False
  End Function

  Private Sub SolveOnServerCommand_Execute(ByVal obj As Object)

  End Sub

  Public ReadOnly Property AddOptSetGroupCommand As ICommand
    Get
      Dim command = New RelayCommand(Sub(a) AddOptSetGroupCommand_Execute(a), Function(a) AddOptSetGroupCommand_CanExecute(a))
      Return command
    End Get
  End Property

  ''' <summary>
  ''' Allowed only while a name is left in OptGroups. For example, with 3 OptGroups and 2 groups
  ''' added, adding is allowed, but after the third it is disabled. An empty OptGroups always
  ''' disables it.
  ''' </summary>
  Private Function AddOptSetGroupCommand_CanExecute(ByVal obj As Object) As Boolean
    If OptGroups.Count < 1 Then Return False
    If OptSetGroups.Count >= OptGroups.Count Then Return False
    Return True
  End Function

  ''' <summary>
  ''' The new group is named after OptGroups at the index equal to the current group count. With 2
  ''' groups already added, it takes OptGroups(2).Name, the third name.
  ''' </summary>
  Private Sub AddOptSetGroupCommand_Execute(ByVal obj As Object)
    LogService._logger.LogInformation($"{NameOf(SolveOptionSets)}.{NameOf(AddOptSetGroupCommand_Execute)} START", Nothing)
    Dim grp As New OptGroup(False)

    ' If that index is out of range, for instance when Execute is called with the pool exhausted,
    ' the exception is logged and the group is still added, unnamed.
    Try : grp.Name = OptGroups(OptSetGroups.Count).Name : Catch ex As Exception
      LogService._logger.LogWarning($"Error Details: {ex.Message} | StackTrace: {ex.StackTrace}", Nothing)
    End Try
    OptSetGroups.Add(grp)
    LogService._logger.LogInformation($"{NameOf(SolveOptionSets)}.{NameOf(AddOptSetGroupCommand_Execute)} END", Nothing)
  End Sub

  Public ReadOnly Property RemoveOptSetGroupCommand As ICommand
    Get
      Dim command = New RelayCommand(Sub(a) RemoveOptSetGroupCommand_Execute(a), Function(a) RemoveOptSetGroupCommand_CanExecute(a))
      Return command
    End Get
  End Property

  Private Function RemoveOptSetGroupCommand_CanExecute(ByVal obj As Object) As Boolean
    If OptSetGroups.Count > 0 Then Return True
    Return False
  End Function

  ''' <summary>
  ''' Removes the most recently added group, then rebuilds the option-set tree so it matches the
  ''' shorter group list.
  ''' </summary>
  Private Sub RemoveOptSetGroupCommand_Execute(ByVal obj As Object)
    LogService._logger.LogInformation($"{NameOf(SolveOptionSets)}.{NameOf(RemoveOptSetGroupCommand_Execute)} START", Nothing)
    ' Repeats the CanExecute guard so a direct call on an empty list is a no-op rather than a
    ' RemoveAt(-1) exception.
    If OptSetGroups.Count > 0 Then
      OptSetGroups.RemoveAt(OptSetGroups.Count - 1)
      ReloadOptSets()
    End If
    LogService._logger.LogInformation($"{NameOf(SolveOptionSets)}.{NameOf(RemoveOptSetGroupCommand_Execute)} END", Nothing)
  End Sub

  Public ReadOnly Property OptSetGroupClickCommand As ICommand
    Get
      Dim command = New RelayCommand(Sub(a) OptSetGroupClickCommand_Execute(a), Function(a) OptSetGroupClickCommand_CanExecute(a))
      Return command
    End Get
  End Property

  Private Function OptSetGroupClickCommand_CanExecute(ByVal obj As Object) As Boolean
    Return True
  End Function

  ''' <summary>
  ''' The parameter is converted from Object to OptSetGroup, so anything else throws
  ''' InvalidCastException. It copies the group's own IsSelected state onto all of its sets.
  ''' </summary>
  Private Sub OptSetGroupClickCommand_Execute(ByVal osg As OptSetGroup)
    LogService._logger.LogInformation($"{NameOf(SolveOptionSets)}.{NameOf(OptSetGroupClickCommand_Execute)} START", Nothing)
    If osg.IsSelected = True Then
      osg.SelAllSets(True)
    Else
      osg.SelAllSets(False)
    End If
    LogService._logger.LogInformation($"{NameOf(SolveOptionSets)}.{NameOf(OptSetGroupClickCommand_Execute)} END", Nothing)
  End Sub

  Public ReadOnly Property CheckAllCommand As ICommand
    Get
      Dim command = New RelayCommand(Sub(a) CheckAllCommand_Execute(a), Function(a) CheckAllCommand_CanExecute(a))
      Return command
    End Get
  End Property

  Private Function CheckAllCommand_CanExecute(ByVal obj As Object) As Boolean
    Return True
  End Function

  Private Sub CheckAllCommand_Execute(ByVal obj As Object)
    LogService._logger.LogInformation($"{NameOf(SolveOptionSets)}.{NameOf(CheckAllCommand_Execute)} START", Nothing)
    ' One command serves both trees by checking the parameter type. Any other parameter, including
    ' Nothing, does nothing.
    If TypeOf (obj) Is OptSetGroup Then
      Dim osg As OptSetGroup = obj
      osg.SelAllSets(True)
    ElseIf TypeOf (obj) Is FolderModel Then
      Dim fm As FolderModel = obj
      fm.SelAllFiles(True)
    End If
    LogService._logger.LogInformation($"{NameOf(SolveOptionSets)}.{NameOf(CheckAllCommand_Execute)} END", Nothing)
  End Sub

  Public ReadOnly Property CheckOutOfDateCommand As ICommand
    Get
      Dim command = New RelayCommand(Sub(a) CheckOutOfDateCommand_Execute(a), Function(a) CheckOutOfDateCommand_CanExecute(a))
      Return command
    End Get
  End Property

  Private Function CheckOutOfDateCommand_CanExecute(ByVal obj As Object) As Boolean
    Return True
  End Function

  Private Sub CheckOutOfDateCommand_Execute(ByVal obj As Object)
    ' Ignores the parameter and always acts on UsedProjectFiles. Which items count as out of date
    ' is decided inside FolderModel.
    UsedProjectFiles.SelOutOfDateSolveItems()
  End Sub

  Public ReadOnly Property UncheckAllCommand As ICommand
    Get
      Dim command = New RelayCommand(Sub(a) UncheckAllCommand_Execute(a), Function(a) UncheckAllCommand_CanExecute(a))
      Return command
    End Get
  End Property

  Private Function UncheckAllCommand_CanExecute(ByVal obj As Object) As Boolean
    Return True
  End Function

  Private Sub UncheckAllCommand_Execute(ByVal obj As Object)
    LogService._logger.LogInformation($"{NameOf(SolveOptionSets)}.{NameOf(UncheckAllCommand_Execute)} START", Nothing)
    If TypeOf (obj) Is OptSetGroup Then
      Dim osg As OptSetGroup = obj
      osg.SelAllSets(False)
    ElseIf TypeOf (obj) Is FolderModel Then
      Dim fm As FolderModel = obj
      fm.SelAllFiles(False)
    End If
    LogService._logger.LogInformation($"{NameOf(SolveOptionSets)}.{NameOf(UncheckAllCommand_Execute)} END", Nothing)
  End Sub

  Public ReadOnly Property ExpandAllCommand As ICommand
    Get
      Dim command = New RelayCommand(Sub(a) ExpandAllCommand_Execute(a), Function(a) ExpandAllCommand_CanExecute(a))
      Return command
    End Get
  End Property

  Private Function ExpandAllCommand_CanExecute(ByVal obj As Object) As Boolean
    Return True
  End Function

  Private Sub ExpandAllCommand_Execute(ByVal obj As Object)
    LogService._logger.LogInformation($"{NameOf(SolveOptionSets)}.{NameOf(ExpandAllCommand_Execute)} START", Nothing)
    ' ExpandAllSets(True) and ExpandAllFiles(True) open every node below the given root.
    ' CollapseAll uses the same calls with False.
    If TypeOf (obj) Is OptSetGroup Then
      Dim osg As OptSetGroup = obj
      osg.ExpandAllSets(True)
    ElseIf TypeOf (obj) Is FolderModel Then
      Dim fm As FolderModel = obj
      fm.ExpandAllFiles(True)
    End If
    LogService._logger.LogInformation($"{NameOf(SolveOptionSets)}.{NameOf(ExpandAllCommand_Execute)} END", Nothing)
  End Sub

  Public ReadOnly Property CollapseAllCommand As ICommand
    Get
      Dim command = New RelayCommand(Sub(a) CollapseAllCommand_Execute(a), Function(a) CollapseAllCommand_CanExecute(a))
      Return command
    End Get
  End Property

  Private Function CollapseAllCommand_CanExecute(ByVal obj As Object) As Boolean
    Return True
  End Function

  Private Sub CollapseAllCommand_Execute(ByVal obj As Object)
    LogService._logger.LogInformation($"{NameOf(SolveOptionSets)}.{NameOf(CollapseAllCommand_Execute)} START", Nothing)
    If TypeOf (obj) Is OptSetGroup Then
      Dim osg As OptSetGroup = obj
      osg.ExpandAllSets(False)
    ElseIf TypeOf (obj) Is FolderModel Then
      Dim fm As FolderModel = obj
      fm.ExpandAllFiles(False)
    End If
    LogService._logger.LogInformation($"{NameOf(SolveOptionSets)}.{NameOf(CollapseAllCommand_Execute)} END", Nothing)
  End Sub

  Public ReadOnly Property FolderClickCommand As ICommand
    Get
      Dim command = New RelayCommand(Sub(a) FolderClickCommand_Execute(a), Function(a) FolderClickCommand_CanExecute(a))
      Return command
    End Get
  End Property

  Private Function FolderClickCommand_CanExecute(ByVal obj As Object) As Boolean
    Return True
  End Function

  ''' <summary>
  ''' Copies the folder's IsSelected state to all files below it. A parameter that is not a
  ''' FolderModel fails the conversion.
  ''' </summary>
  Private Sub FolderClickCommand_Execute(ByVal fm As FolderModel)
    LogService._logger.LogInformation($"{NameOf(SolveOptionSets)}.{NameOf(FolderClickCommand_Execute)} START", Nothing)
    If fm.IsSelected = True Then
      fm.SelAllFiles(True)
    Else
      fm.SelAllFiles(False)
    End If
    LogService._logger.LogInformation($"{NameOf(SolveOptionSets)}.{NameOf(FolderClickCommand_Execute)} END", Nothing)
  End Sub

  Public ReadOnly Property FileClickCommand As ICommand
    Get
      Dim command = New RelayCommand(Sub(a) FileClickCommand_Execute(a), Function(a) FileClickCommand_CanExecute(a))
      Return command
    End Get
  End Property

  Private Function FileClickCommand_CanExecute(ByVal obj As Object) As Boolean
    Return True
  End Function

  ''' <summary>
  ''' Copies the file's IsSelected state to all of its solve items.
  ''' </summary>
  Private Sub FileClickCommand_Execute(ByVal f As FileModel)
    LogService._logger.LogInformation($"{NameOf(SolveOptionSets)}.{NameOf(FileClickCommand_Execute)} START", Nothing)
    If f.IsSelected = True Then
      f.SelAllSolveItems(True)
    Else
      f.SelAllSolveItems(False)
    End If
    LogService._logger.LogInformation($"{NameOf(SolveOptionSets)}.{NameOf(FileClickCommand_Execute)} END", Nothing)
  End Sub

  Public ReadOnly Property CheckHighCommand As ICommand
    Get
      Dim command = New RelayCommand(Sub(a) CheckHighCommand_Execute(a), Function(a) CheckHighCommand_CanExecute(a))
      Return command
    End Get
  End Property

  ''' <summary>
  ''' Enabled only while SolveOnServer is True. The DirectoryInfo is built first, so a DispatchQueue
  ''' that makes it throw also takes the disabled path. When disabled, the method unchecks
  ''' PriorityHigh and resets JobPriority to Normal each time WPF requeries it.
  ''' </summary>
  Private Function CheckHighCommand_CanExecute(ByVal obj As Object) As Boolean
    Try
      Dim dispatchDir As New DirectoryInfo(Me.DispatchQueue)
      If SolveOnServer Then Return True
    Catch ex As Exception
      LogService._logger.LogWarning($"Error Details: {ex.Message} | StackTrace: {ex.StackTrace}", Nothing)
    End Try
    PriorityHigh = False
    JobPriority = JobPriority.Normal
    Return False
  End Function

  Private Sub CheckHighCommand_Execute(ByVal obj As Object)
    LogService._logger.LogInformation($"{NameOf(SolveOptionSets)}.{NameOf(CheckHighCommand_Execute)} START", Nothing)
    ' The parameter must be this window, passed as the command parameter, or the conversion fails.
    ' Checking High sets JobPriority to High and unchecks Low; unchecking it sets JobPriority back
    ' to Normal.
    Dim solveOptionSet As SolveOptionSets = obj
    If solveOptionSet.PriorityHigh = True Then
      solveOptionSet.JobPriority = JobPriority.High
      solveOptionSet.PriorityLow = False
    ElseIf solveOptionSet.PriorityHigh = False Then
      solveOptionSet.JobPriority = JobPriority.Normal
    End If
    LogService._logger.LogInformation($"{NameOf(SolveOptionSets)}.{NameOf(CheckHighCommand_Execute)} END", Nothing)
  End Sub

  Public ReadOnly Property CheckLowCommand As ICommand
    Get
      Dim command = New RelayCommand(Sub(a) CheckLowCommand_Execute(a), Function(a) CheckLowCommand_CanExecute(a))
      Return command
    End Get
  End Property

  ''' <summary>
  ''' Mirror of CheckHighCommand_CanExecute, clearing PriorityLow instead of PriorityHigh.
  ''' </summary>
  Private Function CheckLowCommand_CanExecute(ByVal obj As Object) As Boolean
    Try
      Dim dispatchDir As New DirectoryInfo(Me.DispatchQueue)
      If SolveOnServer Then Return True
    Catch ex As Exception
      LogService._logger.LogWarning($"Error Details: {ex.Message} | StackTrace: {ex.StackTrace}", Nothing)
    End Try
    PriorityLow = False
    JobPriority = JobPriority.Normal
    Return False
  End Function

  ''' <summary>
  ''' Checking Low sets JobPriority to Low and unchecks High, so whichever box was checked last
  ''' wins. Unchecking it returns JobPriority to Normal.
  ''' </summary>
  Private Sub CheckLowCommand_Execute(ByVal obj As Object)
    LogService._logger.LogInformation($"{NameOf(SolveOptionSets)}.{NameOf(CheckLowCommand_Execute)} START", Nothing)
    Dim solveOptionSet As SolveOptionSets = obj
    If solveOptionSet.PriorityLow = True Then
      solveOptionSet.JobPriority = JobPriority.Low
      solveOptionSet.PriorityHigh = False
    ElseIf solveOptionSet.PriorityLow = False Then
      solveOptionSet.JobPriority = JobPriority.Normal
    End If
    LogService._logger.LogInformation($"{NameOf(SolveOptionSets)}.{NameOf(CheckLowCommand_Execute)} END", Nothing)
  End Sub

#End Region

#Region "Constructor"
  Public Sub New()

    ' This call is required by the designer.
    InitializeComponent()

    ' Add any initialization after the InitializeComponent() call.
    OptGroups = New ObservableCollection(Of OptGroup)
    ' Every collection and tree root is created before DataContext is set and before Window_Loaded
    ' runs. The commands and the load handler index into them without null checks.
    OptSets = New ObservableCollection(Of OptSet)
    OptSetGroups = New ObservableCollection(Of OptGroup)
    OptSetsGrouped = New OptSetGroup
    ProjectFiles = New FolderModel
    UsedProjectFiles = New FolderModel
    ' If the setting does not give a usable, existing folder, SolveOnServerCommand stays disabled.
    DispatchQueue = GarbeRenDefaults.GetAcadSetting(GarbeRenDefaults.ServerSectionName, GarbeRenDefaults.DispatchQueueFolderSettingName)
    JobPriority = JobPriority.Normal


    ' Binding the window to itself lets the XAML reach these dependency properties and command
    ' properties directly.
    DataContext = Me
  End Sub

  ''' <summary>
  ''' Runs after the caller has had the chance to set lspecFile and fill OptGroups. It starts with
  ''' one group named after OptGroups(0); an empty OptGroups is logged and yields an unnamed group.
  ''' The solve index is loaded from the database, not rescanned, until the refresh button is used.
  ''' </summary>
  Private Sub Window_Loaded(sender As Object, e As RoutedEventArgs)
    OptSetsGrouped.lspecFile = Me.lspecFile
    Dim grp As New OptGroup(False)
    Try : grp.Name = OptGroups(OptSetGroups.Count).Name : Catch ex As Exception
      LogService._logger.LogWarning($"Error Details: {ex.Message} | StackTrace: {ex.StackTrace}", Nothing)
    End Try
    OptSetGroups.Add(grp)
    RefreshSolveIndex(True)
  End Sub

#End Region
End Class

End Namespace
