' Dialog window that lets the user pick one OptSel to find and one to replace it with, and hands
' the choice back through its own properties. The window is its own DataContext, so its XAML binds
' straight to the dependency properties and commands below. The caller fills FindOptSels and
' ReplaceOptSels before showing it, the picks land in SelFindOptSel and SelReplaceOptSel, and OK
' stays disabled until both picks are set. OK closes with DialogResult True and Cancel closes
' without setting it, so the selections mean something only when ShowDialog returns True.
Imports System.Collections.ObjectModel
Imports System.Windows
Imports System.Windows.Input
Imports GarbeRen.Acad.SSM.Helpers
Imports GarbeRen.Common.Models

Namespace Views
Public Class BatchFindReplaceSheetOptSel

    Public lspecFile As String

#Region "Dependency Properties"
    ''' <summary>
    ''' Each registration passes no metadata, so every property starts as Nothing; the registered
    ''' name has to match the wrapper property name for XAML bindings to resolve it.
    ''' </summary>
    Public Shared ReadOnly ErrorMessageProperty As DependencyProperty = DependencyProperty.Register(
                                                                            "ErrorMessage",
                                                                            GetType(String),
                                                                            GetType(BatchFindReplaceSheetOptSel))
    ''' <summary>
    ''' Source list for the find picker; it stays Nothing until the caller assigns it, because the
    ''' dialog never fills it itself.
    ''' </summary>
    Public Shared ReadOnly FindOptSelsProperty As DependencyProperty = DependencyProperty.Register(
                                                                                       "FindOptSels",
                                                                                       GetType(ObservableCollection(Of OptSel)),
                                                                                       GetType(BatchFindReplaceSheetOptSel))
    Public Shared ReadOnly ReplaceOptSelsProperty As DependencyProperty = DependencyProperty.Register(
                                                                               "ReplaceOptSels",
                                                                               GetType(ObservableCollection(Of OptSel)),
                                                                               GetType(BatchFindReplaceSheetOptSel))
    ''' <summary>
    ''' Holds the chosen find item; OkCommand_CanExecute tests it, and it is the value to read once
    ''' the dialog closes with True.
    ''' </summary>
    Public Shared ReadOnly SelFindOptSelProperty As DependencyProperty = DependencyProperty.Register(
                                                                               "SelFindOptSel",
                                                                               GetType(OptSel),
                                                                               GetType(BatchFindReplaceSheetOptSel))
    Public Shared ReadOnly SelReplaceOptSelProperty As DependencyProperty = DependencyProperty.Register(
                                                                               "SelReplaceOptSel",
                                                                               GetType(OptSel),
                                                                               GetType(BatchFindReplaceSheetOptSel))
#End Region

#Region "Dependency Property Wrappers"
    Public Property ErrorMessage As String
        Get
            ' GetValue returns Object, so this relies on implicit conversion to String and yields
            ' Nothing while the property is unset.
            Return GetValue(ErrorMessageProperty)
        End Get
        Set(ByVal value As String)
            SetValue(ErrorMessageProperty, value)
        End Set
    End Property
    Public Property FindOptSels As ObservableCollection(Of OptSel)
        Get
            Return GetValue(FindOptSelsProperty)
        End Get
        Set(ByVal value As ObservableCollection(Of OptSel))
            SetValue(FindOptSelsProperty, value)
        End Set
    End Property
    Public Property ReplaceOptSels As ObservableCollection(Of OptSel)
        Get
            Return GetValue(ReplaceOptSelsProperty)
        End Get
        Set(ByVal value As ObservableCollection(Of OptSel))
            SetValue(ReplaceOptSelsProperty, value)
        End Set
    End Property
    Public Property SelFindOptSel As OptSel
        Get
            Return GetValue(SelFindOptSelProperty)
        End Get
        Set(ByVal value As OptSel)
            SetValue(SelFindOptSelProperty, value)
        End Set
    End Property
    Public Property SelReplaceOptSel As OptSel
        Get
            Return GetValue(SelReplaceOptSelProperty)
        End Get
        Set(ByVal value As OptSel)
            SetValue(SelReplaceOptSelProperty, value)
        End Set
    End Property
#End Region


#Region "Command Declarations"
    ''' <summary>
    ''' Each read of this property builds a new RelayCommand, so every binding that reads it gets
    ''' its own instance rather than a shared one.
    ''' </summary>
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
        ' Both picks must be non-Nothing; choosing only a find item, for example, leaves OK
        ' disabled, and no ErrorMessage is written here.
        If SelFindOptSel IsNot Nothing AndAlso SelReplaceOptSel IsNot Nothing Then
            Return True
        Else
            Return False
        End If
    End Function
    ''' <summary>
    ''' Normally would use this Window_Execute event to run the OK logic.  However if we want to make sure we know which variables have been changed in this dialog box, the OK logic will be handled back in the project view model, by setting a property on of this view's viewmodel properties
    ''' </summary>
    ''' <param name="obj"></param>
    Private Sub OkCommand_Execute(ByVal obj As Object)
        ' Setting DialogResult to True is what makes ShowDialog return True; WPF accepts this only
        ' on a window opened with ShowDialog.
        Me.DialogResult = True
        Me.Close()
    End Sub
    Private Function CancelCommand_CanExecute(ByVal obj As Object) As Boolean
        Return True
    End Function
    Private Sub CancelCommand_Execute(ByVal obj As Object)
        ' Closing without setting DialogResult makes ShowDialog return False, which is how the
        ' caller tells Cancel apart from OK.
        Me.Close()
    End Sub
#End Region


    ''' <summary>
    ''' Setting DataContext to the window itself makes every binding in the XAML resolve against
    ''' these dependency properties and commands.
    ''' </summary>
    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

        Me.DataContext = Me

    End Sub

End Class
End Namespace
