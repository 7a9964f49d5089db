' Code-behind for a WPF dialog that edits an option package group, bound to itself, with
' dependency properties holding the stored group, a working copy, the error text and the color
' choices. The OK command's CanExecute checks the working copy's name against the file named by
' lspecFile and puts the first failure reason in ErrorMessage. Execute then closes the dialog with
' DialogResult True. The caller must set lspecFile, OriginalOptPackageGroup and tmpOptPackageGroup
' before the command is queried, because CanExecute reads all three without null checks. Cancel
' closes without setting DialogResult.
Imports GarbeRen.Common.Helpers
Imports GarbeRen.Common.Models
Imports System.Collections.ObjectModel
Imports System.Windows
Imports System.Windows.Controls

Namespace Views

Public Class EditOptPackageGroup

    ''' <summary>
    ''' Path of the file that the uniqueness lookup searches; set by the caller before the dialog is
    ''' shown.
    ''' </summary>
    Public lspecFile As String

    Public Shared ReadOnly ErrorMessageProperty As DependencyProperty = DependencyProperty.Register _
    ("ErrorMessage", GetType(String), GetType(EditOptPackageGroup))

    Public Property ErrorMessage() As String
        Get
            Return GetValue(ErrorMessageProperty)
        End Get
        Set(ByVal value As String)
            SetValue(ErrorMessageProperty, value)
        End Set
    End Property

    Public Shared ReadOnly OriginalOptPackageGroupProperty As DependencyProperty = DependencyProperty.Register _
    ("OriginalOptPackageGroup", GetType(OptPackageGroup), GetType(EditOptPackageGroup))

    ''' <summary>
    ''' The group as it was before editing; its name decides whether the duplicate-name lookup runs.
    ''' </summary>
    Public Property OriginalOptPackageGroup() As OptPackageGroup
        Get
            Return GetValue(OriginalOptPackageGroupProperty)
        End Get
        Set(ByVal value As OptPackageGroup)
            SetValue(OriginalOptPackageGroupProperty, value)
        End Set
    End Property

    Public Shared ReadOnly tmpOptPackageGroupProperty As DependencyProperty = DependencyProperty.Register _
    ("tmpOptPackageGroup", GetType(OptPackageGroup), GetType(EditOptPackageGroup))

    ''' <summary>
    ''' Working copy that the controls edit and that CanExecute validates.
    ''' </summary>
    Public Property tmpOptPackageGroup() As OptPackageGroup
        Get
            Return GetValue(tmpOptPackageGroupProperty)
        End Get
        Set(ByVal value As OptPackageGroup)
            SetValue(tmpOptPackageGroupProperty, value)
        End Set
    End Property

    Public Shared ColorsProperty As DependencyProperty = DependencyProperty.Register _
    ("Brushes", GetType(ObservableCollection(Of SolidColorBrushModel)), GetType(EditOptPackageGroup))

    Public Property Colors() As ObservableCollection(Of SolidColorBrushModel)
        Get
            Return GetValue(ColorsProperty)
        End Get
        Set(ByVal value As ObservableCollection(Of SolidColorBrushModel))
            SetValue(ColorsProperty, value)
        End Set
    End Property

    Public Shared EnableColorProperty As DependencyProperty = DependencyProperty.Register _
    ("EnableColor", GetType(Boolean), GetType(EditOptPackageGroup))

    Public Property EnableColor() As Boolean
        Get
            Return GetValue(EnableColorProperty)
        End Get
        Set(ByVal value As Boolean)
            SetValue(EnableColorProperty, value)
        End Set
    End Property


    ''' <summary>
    ''' Dropping the selection requirement also clears the working copy's default package.
    ''' </summary>
    Private Sub RequireSel_Unchecked(sender As Object, e As RoutedEventArgs)
        tmpOptPackageGroup.DefaultPackage = Nothing
    End Sub


    Private Sub RuleBuilder_Click(sender As Object, e As RoutedEventArgs)
    End Sub

    Private Sub Ok()
        'Close the window.
        DialogResult = True
        Close()
    End Sub

    Private Sub cbColor_Click(sender As Object, e As RoutedEventArgs)
        Dim c = CType(sender, CheckBox)
        ' IsChecked is nullable, so an indeterminate box gives Nothing here, which counts as
        ' False; only an explicit False clears the color, and checking the box keeps whatever
        ' color is set.
        If Not c.IsChecked Then
            tmpOptPackageGroup.Color = Nothing
        End If
    End Sub

#Region "OK Command"

    Public ReadOnly Property OkCommand() As System.Windows.Input.ICommand
        Get
            ' Each read of the property builds a new RelayCommand over the same two handlers.
            Dim s As New RelayCommand(AddressOf OkCommand_Execute, AddressOf OkCommand_CanExecute)
            Return s
        End Get
    End Property

    Private Function OkCommand_CanExecute(ByVal obj As Object) As Boolean
        ' Returns False unless the command parameter is an OptPackageGroup.
        If TypeOf obj IsNot OptPackageGroup Then
            Return False
        End If

        'Put checks to prevent usage here.

        'Check that Name is not empty
        If tmpOptPackageGroup.Name.Length < 1 Then
            ErrorMessage = "'Name' cannot be empty."
            Return False
        End If

        'Check that Name does not exist .
        If (OriginalOptPackageGroup.Name.Length > 0 _
        AndAlso OriginalOptPackageGroup.Name.ToLower <> tmpOptPackageGroup.Name.ToLower _
        OrElse OriginalOptPackageGroup.Name.Length < 1) AndAlso GarbeRenXml.GetOptPackageGroup(lspecFile, tmpOptPackageGroup) IsNot Nothing Then
            ErrorMessage = "Name '" & tmpOptPackageGroup.Name & "' already exists."
            Return False
        End If

        ' Clears any earlier message once every check passes.
        ErrorMessage = ""
        Return True

    End Function


    Private Sub OkCommand_Execute(ByVal grp As OptPackageGroup)
        Ok()
    End Sub

#End Region

#Region "CancelCommand"

    Public ReadOnly Property CancelCommand() As System.Windows.Input.ICommand
        Get
            Dim s As New RelayCommand(AddressOf CancelCommand_Execute, AddressOf CancelCommand_CanExecute)
            Return s
        End Get
    End Property

    Private Function CancelCommand_CanExecute(ByVal obj As Object) As Boolean
        Return True
    End Function

    Private Sub CancelCommand_Execute(ByVal grp As OptPackageGroup)
        Me.Close()
    End Sub

#End Region

    Sub New()

        'This call is required by the designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call.
        Colors = New ObservableCollection(Of SolidColorBrushModel)(Tools.GetAllColors())

        ' Set after Colors is filled, so the self-bindings see the populated list on first
        ' evaluation.
        Me.DataContext = Me

    End Sub

End Class

End Namespace
