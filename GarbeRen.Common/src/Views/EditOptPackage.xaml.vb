' Dialog logic for creating or editing an option package, that is a named set of option selections
' with a package group and an optional color. The window is its own data context, and its option
' and package group collections start out empty. Checkbox changes in the options tree are passed
' to EvalSelections. OkCommand's can-execute check requires a package group and a unique name. Ok
' gathers the selected options of every group into tmpOptPackage.OptSels and closes with a true
' DialogResult, while Cancel closes without collecting them.
Imports System.Collections.ObjectModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports GarbeRen.Common.Models


Namespace Views
Public Class EditOptPackage

    ''' <summary>
    ''' Spec file path used for the package-name uniqueness lookup.
    ''' </summary>
    Public lspecFile As String

    Public Shared ReadOnly ErrorMessageProperty As DependencyProperty =
        DependencyProperty.Register("ErrorMessage", GetType(String), GetType(EditOptPackage))
    Public Property ErrorMessage() As String
        Get
            Return Me.GetValue(ErrorMessageProperty)
        End Get
        Set(ByVal value As String)
            Me.SetValue(ErrorMessageProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Package as it was before editing; an empty Name marks a new package, which is always checked
    ''' for a duplicate name.
    ''' </summary>
    Public Shared ReadOnly OriginalOptPackageProperty As DependencyProperty =
        DependencyProperty.Register("OriginalOptPackage", GetType(OptPackage), GetType(EditOptPackage))
    Public Property OriginalOptPackage() As OptPackage
        Get
            Return CType(Me.GetValue(OriginalOptPackageProperty), OptPackage)
        End Get
        Set(ByVal value As OptPackage)
            Me.SetValue(OriginalOptPackageProperty, value)
        End Set
    End Property

    Public Shared ReadOnly tmpOptPackageProperty As DependencyProperty =
        DependencyProperty.Register("tmpOptPackage", GetType(OptPackage), GetType(EditOptPackage))
    Public Property tmpOptPackage() As OptPackage
        Get
            Return CType(Me.GetValue(tmpOptPackageProperty), OptPackage)
        End Get
        Set(ByVal value As OptPackage)
            Me.SetValue(tmpOptPackageProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Package groups offered for selection; starts empty.
    ''' </summary>
    Public Shared ReadOnly OptPackageGroupsProperty As DependencyProperty =
        DependencyProperty.Register("OptPackageGroups", GetType(ObservableCollection(Of OptPackageGroup)), GetType(EditOptPackage))
    Public Property OptPackageGroups() As ObservableCollection(Of OptPackageGroup)
        Get
            Return CType(Me.GetValue(OptPackageGroupsProperty), ObservableCollection(Of OptPackageGroup))
        End Get
        Set(ByVal value As ObservableCollection(Of OptPackageGroup))
            Me.SetValue(OptPackageGroupsProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Option groups whose selected options become the package contents in Ok.
    ''' </summary>
    Public Shared ReadOnly OptGroupsProperty As DependencyProperty =
        DependencyProperty.Register("OptGroups", GetType(ObservableCollection(Of OptGroup)), GetType(EditOptPackage))
    Public Property OptGroups() As ObservableCollection(Of OptGroup)
        Get
            Return CType(Me.GetValue(OptGroupsProperty), ObservableCollection(Of OptGroup))
        End Get
        Set(ByVal value As ObservableCollection(Of OptGroup))
            Me.SetValue(OptGroupsProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Color choices, filled from Tools.GetAllColors in the constructor.
    ''' </summary>
    Public Shared ColorsProperty As DependencyProperty =
        DependencyProperty.Register("Brushes", GetType(ObservableCollection(Of SolidColorBrushModel)), GetType(EditOptPackage))
    Public Property Colors() As ObservableCollection(Of SolidColorBrushModel)
        Get
            Return CType(Me.GetValue(ColorsProperty), ObservableCollection(Of SolidColorBrushModel))
        End Get
        Set(ByVal value As ObservableCollection(Of SolidColorBrushModel))
            Me.SetValue(ColorsProperty, value)
        End Set
    End Property

    Public Shared EnableColorProperty As DependencyProperty =
        DependencyProperty.Register("EnableColor", GetType(Boolean), GetType(EditOptPackage))
    Public Property EnableColor() As Boolean
        Get
            Return CType(Me.GetValue(EnableColorProperty), Boolean)
        End Get
        Set(ByVal value As Boolean)
            Me.SetValue(EnableColorProperty, value)
        End Set
    End Property

    Private Sub Ok()
        ' Collect the selected options of all groups into the package
        Dim optSels = New ObservableCollection(Of OptSel)()
        ' The list is rebuilt from scratch, so options deselected while editing drop out. Entries
        ' are grouped in the order of OptGroups.
        For Each grp In Me.OptGroups
            For Each opt In grp.GetSelOpts(False)
                optSels.Add(opt)
            Next
        Next
        ' The package's collection is replaced as a whole rather than edited in place.
        Me.tmpOptPackage.OptSels = optSels
        Me.DialogResult = True
        Me.Close()
    End Sub

    Private Sub tvOptions_Checked(sender As Object, e As RoutedEventArgs)
        ' The checkbox's Tag must hold the OptSel it stands for; a Nothing sender is ignored.
        If sender IsNot Nothing Then
            Dim cb As CheckBox = sender
            Dim opt As OptSel = cb.Tag
            EvalSelections.EvalMultiSel(opt)
        End If
    End Sub

    Private Sub cbColor_Click(sender As Object, e As RoutedEventArgs)
        Dim cb As CheckBox = sender
        ' Unchecking the color box drops the chosen color, so the package keeps Color Nothing;
        ' checking the box sets no color by itself.
        If cb.IsChecked = False Then
            Me.tmpOptPackage.Color = Nothing
        End If
    End Sub

    ' Ok command to add the option
    Public ReadOnly Property OkCommand() As ICommand
        Get
            Return New Helpers.RelayCommand(AddressOf OkCommand_Execute, AddressOf OkCommand_CanExecute)
        End Get
    End Property
    ''' <summary>
    ''' Checks run in order: package group chosen, name not empty, then name unique. A parameter
    ''' that is not an OptPackage disables OK without changing ErrorMessage.
    ''' </summary>
    Private Function OkCommand_CanExecute(obj As Object) As Boolean
        If TypeOf obj Is OptPackage Then
            If tmpOptPackage.OptPackageGroup Is Nothing Then
                ErrorMessage = "Please select an Option Group."
                Return False
            End If
            If tmpOptPackage.Name.Length < 1 Then
                ErrorMessage = "'Name' cannot be empty."
                Return False
            End If
            ' AndAlso binds tighter than OrElse, so the file is searched only for a new package or
            ' a name changed beyond case. Example: "Basic" to "basic" is not searched.
            If OriginalOptPackage.Name.Length > 0 AndAlso OriginalOptPackage.Name.ToLower() <> tmpOptPackage.Name.ToLower() OrElse
                OriginalOptPackage.Name.Length < 1 Then
                If garbeRenXml.GetOptPackageByName(lspecFile, tmpOptPackage) IsNot Nothing Then
                    ErrorMessage = "Name '" & tmpOptPackage.Name & "' already exists."
                    Return False
                End If
            End If
        Else
            Return False
        End If
        ' Reached only when every check passed, so any earlier message is cleared.
        ErrorMessage = ""
        Return True
    End Function
    Private Sub OkCommand_Execute(sel As OptPackage)
        Ok()
    End Sub

    ' Cancel command to cancel the changes
    Public ReadOnly Property CancelCommand() As ICommand
        Get
            Return New Helpers.RelayCommand(AddressOf CancelCommand_Execute, AddressOf CancelCommand_CanExecute)
        End Get
    End Property
    Private Function CancelCommand_CanExecute(obj As Object) As Boolean
        Return True
    End Function
    ''' <summary>
    ''' Closes without setting DialogResult or collecting selections.
    ''' </summary>
    Private Sub CancelCommand_Execute(sel As OptPackage)
        Me.Close()
    End Sub

    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        OptPackageGroups = New ObservableCollection(Of OptPackageGroup)()
        ' Collections are created before DataContext is set, so bindings see empty collections
        ' rather than Nothing.
        OptGroups = New ObservableCollection(Of OptGroup)()

        Colors = New ObservableCollection(Of SolidColorBrushModel)(Tools.GetAllColors())
        Me.DataContext = Me

    End Sub

End Class
End Namespace
