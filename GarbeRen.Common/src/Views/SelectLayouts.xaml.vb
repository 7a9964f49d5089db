' Shows a dialog for choosing layouts grouped under file models, with commands to check or uncheck
' everything and to confirm or cancel. The window is its own DataContext, so bindings reach
' FileModels and the four command properties directly. A file node's checkbox pushes its state
' down to that file's layouts. OK closes with DialogResult True, and Cancel closes without setting
' it.
Imports System.Collections.ObjectModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports GarbeRen.Common.Models
Imports GarbeRen.Common.Helpers


Namespace Views
Public Class SelectLayouts
    Inherits Window

    Public lspecFile As String

    Public Shared ReadOnly FileModelsProperty As DependencyProperty = _
        DependencyProperty.Register("FileModels", GetType(ObservableCollection(Of FileModel)), GetType(SelectLayouts))
    ''' <summary>
    ''' Starts as an empty collection from the constructor. Because it is observable, entries added
    ''' later appear in bound views.
    ''' </summary>
    Public Property FileModels As ObservableCollection(Of FileModel)
        Get
            Return GetValue(FileModelsProperty)
        End Get
        Set(value As ObservableCollection(Of FileModel))
            SetValue(FileModelsProperty, value)
        End Set
    End Property

    ' Check or uncheck all layouts of a FileModel node
    Private Sub FileModel_Checked(sender As Object, e As RoutedEventArgs)

        ' An exception is swallowed here, so the check event does nothing. This happens when the
        ' sender is not a CheckBox, the Tag is not a FileModel, or a three-state box's IsChecked
        ' is null.
        Try
            Dim cb As CheckBox = sender
            ' The handler finds its node through the checkbox's Tag, so the XAML must put the
            ' FileModel there.
            Dim fm As FileModel = cb.Tag
            For Each lm As LayoutModel In fm.Layouts
                ' State flows only downward: changing layouts here does not update the file's own
                ' IsSelected.
                lm.IsChecked = cb.IsChecked.Value
            Next
        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Every read builds a new RelayCommand whose CanExecute returns True, so the bound control is
    ''' always enabled.
    ''' </summary>
    Public ReadOnly Property CheckAllCommand As ICommand
        Get
            Return New RelayCommand(AddressOf CheckAllCommand_Execute, AddressOf CheckAllCommand_CanExecute)
        End Get
    End Property

    Private Function CheckAllCommand_CanExecute(obj As Object) As Boolean
        Return True
    End Function

    Private Sub CheckAllCommand_Execute(obj As Object)

        ' Check every file and every layout
        For Each f As FileModel In Me.FileModels
            ' Unlike the checkbox handler, this sets the file's IsSelected as well as each layout.
            f.IsSelected = True

            For Each l As LayoutModel In f.Layouts
                l.IsChecked = True
            Next
        Next
    End Sub

    Public ReadOnly Property UncheckAllCommand As ICommand
        Get
            Return New RelayCommand(AddressOf UncheckAllCommand_Execute, AddressOf UncheckAllCommand_CanExecute)
        End Get
    End Property

    Private Function UncheckAllCommand_CanExecute(obj As Object) As Boolean
        Return True
    End Function

    Private Sub UncheckAllCommand_Execute(obj As Object)

        ' Uncheck every file and every layout
        For Each f As FileModel In Me.FileModels
            f.IsSelected = False

            For Each l As LayoutModel In f.Layouts
                l.IsChecked = False
            Next
        Next
    End Sub

    Public ReadOnly Property OkCommand As ICommand
        Get
            Return New RelayCommand(AddressOf OkCommand_Execute, AddressOf OkCommand_CanExecute)
        End Get
    End Property

    Private Function OkCommand_CanExecute(obj As Object) As Boolean
        Return True
    End Function

    Private Sub OkCommand_Execute(obj As Object)
        ' DialogResult True tells a ShowDialog caller that OK was chosen. WPF throws if the window
        ' was opened with Show instead.
        Me.DialogResult = True
        Me.Close()
    End Sub

    Public ReadOnly Property CancelCommand As ICommand
        Get
            Return New RelayCommand(AddressOf CancelCommand_Execute, AddressOf CancelCommand_CanExecute)
        End Get
    End Property

    Private Function CancelCommand_CanExecute(obj As Object) As Boolean
        Return True
    End Function

    Private Sub CancelCommand_Execute(obj As Object)
        ' DialogResult stays unset, so ShowDialog returns False.
        Me.Close()
    End Sub

    Public Sub New()
        InitializeComponent()
        ' The collection is created before DataContext is assigned, so the first bindings see a
        ' non-null collection.
        FileModels = New ObservableCollection(Of FileModel)
        Me.DataContext = Me
    End Sub
End Class
End Namespace
