' Lets the user choose option groups to import through OptGroups, with the window as its own
' DataContext. Group checkboxes carry their OptGroup in Tag and pass the box state to SelAllOpts.
' Check-all and uncheck-all call SelAllOpts on each group with IsUserCheck lowered, so the
' checkbox handler ignores events raised during the loop. OK is enabled once any group, or any of
' its OptSels, is selected and closes with DialogResult True; Cancel just closes.
Option Explicit On
Option Strict On

Imports System.Windows
Imports System.Windows.Input
Imports System.Windows.Controls.Primitives
Imports System.Windows.Controls
Imports GarbeRen.Common.Models
Imports System.ComponentModel
Imports System.Collections.ObjectModel

Namespace Views
Public Class ImportOptions

  ''' <summary>
  ''' False only while the bulk commands run, which makes OptGroup_Checked return early.
  ''' </summary>
  Dim IsUserCheck As Boolean = True

  Public Shared ReadOnly lspecFileProperty As DependencyProperty = DependencyProperty.Register("lspecFile", GetType(String), GetType(ImportOptions))
  Property lspecFile() As String
    Get
      Return CStr(GetValue(lspecFileProperty))
    End Get
    Set(ByVal value As String)
      SetValue(lspecFileProperty, value)
    End Set
  End Property

  Public Shared ReadOnly OptGroupsProperty As DependencyProperty = DependencyProperty.Register("OptGroups", GetType(ObservableCollection(Of OptGroup)), GetType(ImportOptions))
  Public Property OptGroups() As ObservableCollection(Of OptGroup)
    Get
      Return CType(GetValue(OptGroupsProperty), ObservableCollection(Of OptGroup))
    End Get
    Set(ByVal value As ObservableCollection(Of OptGroup))
      SetValue(OptGroupsProperty, value)
    End Set
  End Property


  ''' <summary>
  ''' Passes IsChecked.Value to SelAllOpts, so one handler serves both states. A failed cast or an
  ''' indeterminate box throws inside the Try, and the exception is swallowed without changing
  ''' anything.
  ''' </summary>
  Private Sub OptGroup_Checked(sender As Object, e As RoutedEventArgs)
    If Not IsUserCheck Then Exit Sub
    Try
      Dim cb = DirectCast(sender, CheckBox)
      Dim optg = DirectCast(cb.Tag, OptGroup)
      optg.SelAllOpts(cb.IsChecked.Value)
    Catch ex As Exception
    End Try
  End Sub

  Public ReadOnly Property CheckAllCommand() As ICommand
    Get
      Return New Helpers.RelayCommand(AddressOf CheckAllCommand_Execute, AddressOf CheckAllCommand_CanExecute)
    End Get
  End Property
  Private Function CheckAllCommand_CanExecute(obj As Object) As Boolean
    Return True
  End Function
  Private Sub CheckAllCommand_Execute(obj As Object)
    IsUserCheck = False
    For Each optg In OptGroups
      optg.SelAllOpts(True)
    Next optg
    IsUserCheck = True
  End Sub

  Public ReadOnly Property UncheckAllCommand() As ICommand
    Get
      Return New Helpers.RelayCommand(AddressOf UncheckAllCommand_Execute, AddressOf UncheckAllCommand_CanExecute)
    End Get
  End Property
  Private Function UncheckAllCommand_CanExecute(obj As Object) As Boolean
    Return True
  End Function
  Private Sub UncheckAllCommand_Execute(obj As Object)
    IsUserCheck = False
    For Each optg In OptGroups
      optg.SelAllOpts(False)
    Next optg
    IsUserCheck = True
  End Sub


  Public ReadOnly Property OkCommand() As ICommand
    Get
      Return New Helpers.RelayCommand(AddressOf OkCommand_Execute, AddressOf OkCommand_CanExecute)
    End Get
  End Property
  ''' <summary>
  ''' Returns at the first group that is selected itself or has a selected OptSel. For example, take
  ''' group A, unselected with no selected OptSels, then group B, unselected with one selected
  ''' OptSel: the method returns True at B. No groups, or none that qualify, gives False.
  ''' </summary>
  Private Function OkCommand_CanExecute(obj As Object) As Boolean
    For Each optg In OptGroups
      Dim chosenOptSels = From os In optg.OptSels Where os.IsSelected
      If optg.IsSelected OrElse chosenOptSels.Count() > 0 Then Return True
    Next
    Return False
  End Function
  Private Sub OkCommand_Execute(obj As Object)
    Me.DialogResult = True
    Me.Close()
  End Sub


  Public ReadOnly Property CancelCommand() As ICommand
    Get
      Return New Helpers.RelayCommand(AddressOf CancelCommand_Execute, AddressOf CancelCommand_CanExecute)
    End Get
  End Property
  Private Function CancelCommand_CanExecute(obj As Object) As Boolean
    Return True
  End Function
  Private Sub CancelCommand_Execute(obj As Object)
    Me.Close()
  End Sub


  Sub New()
    InitializeComponent()
    Me.DataContext = Me
  End Sub

End Class
End Namespace
