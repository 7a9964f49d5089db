Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Input
Imports GarbeRen.Acad.Common.Helpers
Imports GarbeRen.Acad.Common.Models
Imports GarbeRen.Common.Models
Imports GarbeRen.Logging

Namespace Views
''' <summary>
''' Dialog window that is its own data context. The caller reads FindWhat, ReplaceWith and
''' ProjectFiles after ShowDialog returns True.
''' </summary>
Public Class BatchFindReplaceOptRule


    Public lspecFile As String

    ''' <summary>
    ''' DependencyProperty for the ErrorMessage property.
    ''' </summary>
    Public Shared ReadOnly ErrorMessageProperty As DependencyProperty =
            DependencyProperty.Register("ErrorMessage",
            GetType(String), GetType(BatchFindReplaceOptRule))


    ''' <summary>
    ''' Bindable property: ErrorMessage
    ''' </summary>
    Public Property ErrorMessage As String
        Get
            Return GetValue(ErrorMessageProperty)
        End Get
        Set(ByVal value As String)
            SetValue(ErrorMessageProperty, value)
        End Set
    End Property

    Public Shared ReadOnly FindWhatProperty As DependencyProperty =
        DependencyProperty.Register("FindWhat",
        GetType(String), GetType(BatchFindReplaceOptRule))

    Public Property FindWhat As String
        Get
            Return GetValue(FindWhatProperty)
        End Get
        Set(ByVal value As String)
            SetValue(FindWhatProperty, value)
        End Set
    End Property

    Public Shared ReadOnly ReplaceWithProperty As DependencyProperty =
        DependencyProperty.Register("ReplaceWith",
        GetType(String), GetType(BatchFindReplaceOptRule))

    Public Property ReplaceWith As String
        Get
            Return GetValue(ReplaceWithProperty)
        End Get
        Set(ByVal value As String)
            SetValue(ReplaceWithProperty, value)
        End Set
    End Property

    Public Shared ReadOnly ProjectFilesProperty As DependencyProperty =
        DependencyProperty.Register("ProjectFiles",
        GetType(FolderModel), GetType(BatchFindReplaceOptRule))

    Public Property ProjectFiles As FolderModel
        Get
            Return GetValue(ProjectFilesProperty)
        End Get
        Set(ByVal value As FolderModel)
            SetValue(ProjectFilesProperty, value)
        End Set
    End Property

    Public Shared ReadOnly IsUneditableProperty As DependencyProperty =
        DependencyProperty.Register("IsUneditable",
        GetType(Boolean), GetType(BatchFindReplaceOptRule))

    ''' <summary>
    ''' When True, the find box is read-only, so a preset find text reaches OK unchanged.
    ''' </summary>
    Public Property IsUneditable As Boolean
        Get
            Return GetValue(IsUneditableProperty)
        End Get
        Set(ByVal value As Boolean)
            SetValue(IsUneditableProperty, value)
        End Set
    End Property
    Public Shared ReadOnly IsMultipleFindProperty As DependencyProperty =
        DependencyProperty.Register("IsMultipleFind",
        GetType(Boolean), GetType(BatchFindReplaceOptRule))

    ''' <summary>
    ''' When True, an empty 'Find what' passes validation.
    ''' </summary>
    Public Property IsMultipleFind As Boolean
        Get
            Return GetValue(IsMultipleFindProperty)
        End Get
        Set(ByVal value As Boolean)
            SetValue(IsMultipleFindProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Gets the OK command.
    ''' </summary>
    Public ReadOnly Property OkCommand() As ICommand
        Get
            ' Each read of this property builds a new RelayCommand. The OK button binds no
            ' CommandParameter, so the handler receives Nothing.
            Return New RelayCommand(New Action(Of Object)(AddressOf OkCommand_Execute), AddressOf OkCommand_CanExecute)
        End Get
    End Property

    ''' <summary>
    ''' Determines whether the OK command can execute.
    ''' </summary>
    ''' <param name="obj">The object.</param>
    ''' <returns>True if this command can be executed; otherwise, false.</returns>
    Private Function OkCommand_CanExecute(ByVal obj As Object) As Boolean

        ' The checks run in order and stop at the first failure, so only one message shows at a
        ' time. The red message is set as a side effect of this CanExecute query.
        If String.IsNullOrEmpty(FindWhat) AndAlso IsMultipleFind = False Then
            ErrorMessage = "'Find what' cannot be empty."
            Return False
        ElseIf FindWhat.Trim() <> FindWhat OrElse ReplaceWith.Trim() <> ReplaceWith Then
            ErrorMessage = "'Find what' and 'Replace with' " & vbNewLine & "cannot contain leading or trailing spaces."
            Return False
        ElseIf ProjectFiles.GetSelectedFiles().Count = 0 Then
            ErrorMessage = "Please select a file."
            Return False
        End If

        ' Clearing the message here removes the red text once the input becomes valid.
        ErrorMessage = ""
        Return True

    End Function

    ''' <summary>
    ''' Executes the OK command.
    ''' </summary>
    ''' <param name="grp">The group.</param>
    Private Sub OkCommand_Execute(ByVal grp As OptGroup)

        ' Setting DialogResult works only on a window opened with ShowDialog. WPF throws
        ' InvalidOperationException for one opened with Show.
        Me.DialogResult = True
        Me.Close()

    End Sub

    ''' <summary>
    ''' Gets the cancel command.
    ''' </summary>
    Public ReadOnly Property CancelCommand() As ICommand
        Get
            Return New RelayCommand(New Action(Of Object)(AddressOf CancelCommand_Execute), AddressOf CancelCommand_CanExecute)
        End Get
    End Property

    ''' <summary>
    ''' Determines whether the Cancel command can execute.
    ''' </summary>
    ''' <param name="obj">The object.</param>
    ''' <returns>True if this command can be executed; otherwise, false.</returns>
    Private Function CancelCommand_CanExecute(ByVal obj As Object) As Boolean
        Return True
    End Function

    ''' <summary>
    ''' Executes the Cancel command.
    ''' </summary>
    ''' <param name="grp">The group.</param>
    Private Sub CancelCommand_Execute(ByVal grp As OptGroup)
        ' DialogResult is left unset, so ShowDialog returns False.
        Me.Close()
    End Sub

    ''' <summary>
    ''' Gets the check all command.
    ''' </summary>
    Public ReadOnly Property CheckAllCommand() As ICommand
        Get
            Return New RelayCommand(AddressOf CheckAllCommand_Execute, AddressOf CheckAllCommand_CanExecute)
        End Get
    End Property

    ''' <summary>
    ''' Determines whether the check-all command can execute.
    ''' </summary>
    ''' <param name="obj">The object.</param>
    ''' <returns>True if this command can be executed; otherwise, false.</returns>
    Private Function CheckAllCommand_CanExecute(ByVal obj As Object) As Boolean
        Return True
    End Function

    ''' <summary>
    ''' Executes the check-all command.
    ''' </summary>
    ''' <param name="obj">The object.</param>
    Private Sub CheckAllCommand_Execute(ByVal obj As Object)

        LogService._logger.LogInformation($"{NameOf(BatchFindReplaceOptRule)}.{NameOf(CheckAllCommand_Execute)} START")

        ' Accepts either an OptSetGroup or a FolderModel. Any other argument, including Nothing,
        ' does nothing. This view passes ProjectFiles.
        If TypeOf obj Is OptSetGroup Then
            Dim osg As OptSetGroup = obj
            osg.SelAllSets(True)
        ElseIf TypeOf obj Is FolderModel Then
            Dim fldr As FolderModel = obj
            fldr.SelAllFiles(True)
        End If

        LogService._logger.LogInformation($"{NameOf(BatchFindReplaceOptRule)}.{NameOf(CheckAllCommand_Execute)} END")

    End Sub

    ''' <summary>
    ''' Gets the uncheck all command.
    ''' </summary>
    Public ReadOnly Property UncheckAllCommand() As ICommand
        Get
            Return New RelayCommand(AddressOf UncheckAllCommand_Execute, AddressOf UncheckAllCommand_CanExecute)
        End Get
    End Property

    ''' <summary>
    ''' Determines whether the uncheck-all command can execute.
    ''' </summary>
    ''' <param name="obj">The object.</param>
    ''' <returns>True if this command can be executed; otherwise, false.</returns>
    Private Function UncheckAllCommand_CanExecute(ByVal obj As Object) As Boolean
        Return True
    End Function

    ''' <summary>
    ''' Executes the uncheck-all command.
    ''' </summary>
    ''' <param name="obj">The object.</param>
    Private Sub UncheckAllCommand_Execute(ByVal obj As Object)

        LogService._logger.LogInformation($"{NameOf(BatchFindReplaceOptRule)}.{NameOf(UncheckAllCommand_Execute)} START")

        ' Same dispatch as check-all. False clears every selection.
        If TypeOf obj Is OptSetGroup Then
            Dim osg As OptSetGroup = obj
            osg.SelAllSets(False)
        ElseIf TypeOf obj Is FolderModel Then
            Dim fldr As FolderModel = obj
            fldr.SelAllFiles(False)
        End If

        LogService._logger.LogInformation($"{NameOf(BatchFindReplaceOptRule)}.{NameOf(UncheckAllCommand_Execute)} END")

    End Sub

    ''' <summary>
    ''' Gets the expand all command.
    ''' </summary>
    Public ReadOnly Property ExpandAllCommand() As ICommand
        Get
            Return New RelayCommand(AddressOf ExpandAllCommand_Execute, AddressOf ExpandAllCommand_CanExecute)
        End Get
    End Property

    ''' <summary>
    ''' Determines whether the expand-all command can execute.
    ''' </summary>
    ''' <param name="obj">The object.</param>
    ''' <returns>True if this command can be executed; otherwise, false.</returns>
    Private Function ExpandAllCommand_CanExecute(ByVal obj As Object) As Boolean
        Return True
    End Function

    ''' <summary>
    ''' Executes the expand-all command.
    ''' </summary>
    ''' <param name="obj">The object.</param>
    Private Sub ExpandAllCommand_Execute(ByVal obj As Object)

        LogService._logger.LogInformation($"{NameOf(BatchFindReplaceOptRule)}.{NameOf(ExpandAllCommand_Execute)} START")

        ' Same dispatch as check-all. It opens every node rather than selecting anything.
        If TypeOf obj Is OptSetGroup Then
            Dim osg As OptSetGroup = obj
            osg.ExpandAllSets(True)
        ElseIf TypeOf obj Is FolderModel Then
            Dim fldr As FolderModel = obj
            fldr.ExpandAllFiles(True)
        End If

        LogService._logger.LogInformation($"{NameOf(BatchFindReplaceOptRule)}.{NameOf(ExpandAllCommand_Execute)} END")

    End Sub

    ''' <summary>
    ''' Gets the collapse all command.
    ''' </summary>
    Public ReadOnly Property CollapseAllCommand() As ICommand
        Get
            Return New RelayCommand(AddressOf CollapseAllCommand_Execute, AddressOf CollapseAllCommand_CanExecute)
        End Get
    End Property


    ''' <summary>
    ''' Determines whether the collapse all command can execute.
    ''' </summary>
    ''' <param name="obj">The object.</param>
    ''' <returns>True if this command can be executed; otherwise, false.</returns>
    Private Function CollapseAllCommand_CanExecute(ByVal obj As Object) As Boolean
        Return True
    End Function

    ''' <summary>
    ''' Executes the collapse all command.
    ''' </summary>
    ''' <param name="obj">The object.</param>
    Private Sub CollapseAllCommand_Execute(ByVal obj As Object)

        LogService._logger.LogInformation($"{NameOf(BatchFindReplaceOptRule)}.{NameOf(CollapseAllCommand_Execute)} START")

        ' Same dispatch as expand-all. False closes every node.
        If TypeOf obj Is OptSetGroup Then
            Dim osg As OptSetGroup = obj
            osg.ExpandAllSets(False)
        ElseIf TypeOf obj Is FolderModel Then
            Dim fldr As FolderModel = obj
            fldr.ExpandAllFiles(False)
        End If

        LogService._logger.LogInformation($"{NameOf(BatchFindReplaceOptRule)}.{NameOf(CollapseAllCommand_Execute)} END")

    End Sub

    Public ReadOnly Property FolderClickCommand() As ICommand
        Get
            Return New RelayCommand(New Action(Of Object)(AddressOf FolderClickCommand_Execute), AddressOf FolderClickCommand_CanExecute)
        End Get
    End Property

    Private Function FolderClickCommand_CanExecute(ByVal obj As Object) As Boolean
        Return True
    End Function

    Private Sub FolderClickCommand_Execute(ByVal fm As FolderModel)
        LogService._logger.LogInformation($"{NameOf(BatchFindReplaceOptRule)}.{NameOf(FolderClickCommand_Execute)} START")

        ' The checkbox binding has already toggled IsSelected when its Command runs. This reads
        ' the new state and copies it to every file in the folder.
        If fm.IsSelected = True Then
            fm.SelAllFiles(True)
        Else
            fm.SelAllFiles(False)
        End If

        LogService._logger.LogInformation($"{NameOf(BatchFindReplaceOptRule)}.{NameOf(FolderClickCommand_Execute)} END")
    End Sub

    Public ReadOnly Property FileClickCommand() As ICommand
        Get
            Return New RelayCommand(New Action(Of Object)(AddressOf FileClickCommand_Execute), AddressOf FileClickCommand_CanExecute)
        End Get
    End Property

    Private Function FileClickCommand_CanExecute(ByVal obj As Object) As Boolean
        Return True
    End Function

    Private Sub FileClickCommand_Execute(ByVal f As FileModel)
        LogService._logger.LogInformation($"{NameOf(BatchFindReplaceOptRule)}.{NameOf(FileClickCommand_Execute)} START")

        ' Same ordering as the folder checkbox. The file's new state is copied to all of its solve
        ' items.
        If (f.IsSelected = True) Then
            f.SelAllSolveItems(True)
        Else
            f.SelAllSolveItems(False)
        End If

        LogService._logger.LogInformation($"{NameOf(BatchFindReplaceOptRule)}.{NameOf(FileClickCommand_Execute)} END")
    End Sub

    ''' <summary>
    ''' The defaults give an empty, editable, single-find dialog.
    ''' </summary>
    Public Sub New(Optional _findWhat As String = "",
                   Optional _replaceWith As String = "",
                   Optional _isMultipleFind As Boolean = False)

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        FindWhat = _findWhat
        ReplaceWith = _replaceWith
        IsMultipleFind = _isMultipleFind

        ' Starts as an empty folder that the caller fills. Until a file is selected, OK fails
        ' validation.
        ProjectFiles = New FolderModel()
        ErrorMessage = ""

        ' Bind the window to the view model so that it's controls can use it
        ' as a datacontext.
        Me.DataContext = Me

    End Sub

End Class
End Namespace
