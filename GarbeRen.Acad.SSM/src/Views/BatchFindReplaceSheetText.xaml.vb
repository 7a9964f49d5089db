Imports System.Windows
Imports System.Windows.Input
Imports GarbeRen.Acad.SSM.Helpers

Namespace Views
''' <summary>
''' Modal dialog that collects the find and replace strings for a batch edit of sheet text. The
''' caller shows it with ShowDialog and reads FindTxt and ReplaceTxt only when that returns True.
''' </summary>
Public Class BatchFindReplaceSheetText

    Public lspecFile As String

#Region "Dependency Properties"
    Public Shared ReadOnly ErrorMessageProperty As DependencyProperty = DependencyProperty.Register(
                                                                            "ErrorMessage",
                                                                            GetType(String),
                                                                            GetType(BatchFindReplaceSheetText))
    Public Shared ReadOnly FindTextProperty As DependencyProperty = DependencyProperty.Register(
                                                                                       "FindTxt",
                                                                                       GetType(String),
                                                                                       GetType(BatchFindReplaceSheetText))
    Public Shared ReadOnly ReplaceTextProperty As DependencyProperty = DependencyProperty.Register(
                                                                               "ReplaceTxt",
                                                                               GetType(String),
                                                                               GetType(BatchFindReplaceSheetText))
#End Region

#Region "Dependency Property Wrappers"
    Public Property ErrorMessage As String
        Get
            Return GetValue(ErrorMessageProperty)
        End Get
        Set(ByVal value As String)
            SetValue(ErrorMessageProperty, value)
        End Set
    End Property
    Public Property FindTxt As String
        Get
            Return GetValue(FindTextProperty)
        End Get
        Set(ByVal value As String)
            SetValue(FindTextProperty, value)
        End Set
    End Property
    Public Property ReplaceTxt As String
        Get
            Return GetValue(ReplaceTextProperty)
        End Get
        Set(ByVal value As String)
            SetValue(ReplaceTextProperty, value)
        End Set
    End Property
#End Region


#Region "Command Declarations"
    Public ReadOnly Property OkCommand As ICommand
        Get
            Return New RelayCommand(AddressOf OkCommand_Execute, AddressOf OkCommand_CanExecute)
        End Get
    End Property
    Public ReadOnly Property CancelCommand As ICommand
        Get
            Return New RelayCommand(AddressOf CancelCommand_Execute, AddressOf CancelCommand_CanExecute)
        End Get
    End Property
#End Region


#Region "Command Definitions"
    ''' <summary>
    ''' Checks for validation before executing the ok command
    ''' </summary>
    ''' <param name="obj"></param>
    ''' <returns></returns>
    Private Function OkCommand_CanExecute(ByVal obj As Object) As Boolean
        ' Null (never set) and "" both block OK, but whitespace-only text passes. ReplaceTxt is
        ' not checked, so replacing with an empty string is allowed.
        If Not String.IsNullOrEmpty(FindTxt) Then
            ' The error text is set as a side effect of the check. It shows as soon as the button
            ' first queries the command with no find text, and clears the next time the check runs
            ' with text present.
            ErrorMessage = ""
            Return True
        Else
            ErrorMessage = "'Find Text' cannot be empty."
            Return False
        End If
    End Function
    ''' <summary>
    ''' Normally would use this Window_Execute event to run the OK logic.  However if we want to make sure we know which variables have been changed in this dialog box, the OK logic will be handled back in the project view model, by setting a property on of this view's viewmodel properties
    ''' </summary>
    ''' <param name="obj"></param>
    Private Sub OkCommand_Execute(ByVal obj As Object)
        ' Setting DialogResult throws InvalidOperationException unless the window was opened with
        ' ShowDialog.
        Me.DialogResult = True
        Me.Close()
    End Sub
    Private Function CancelCommand_CanExecute(ByVal obj As Object) As Boolean
        Return True
    End Function
    Private Sub CancelCommand_Execute(ByVal obj As Object)
        ' Closing without setting DialogResult makes ShowDialog return False.
        Me.Close()
    End Sub
#End Region


    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

        Me.DataContext = Me

    End Sub


End Class
End Namespace
