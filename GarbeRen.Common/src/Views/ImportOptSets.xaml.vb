' Lets the user pick which option sets to import from the OptSets list, with the window as its own
' DataContext. Each checkbox carries its OptSet in Tag, and the checkbox handler copies the box
' state into IsSelected. Check-all and uncheck-all set IsSelected directly and lower IsUserCheck
' for the loop, so the handler ignores events raised meanwhile. OK is available only while at
' least one set is selected and closes with DialogResult True; Cancel just closes.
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
Public Class ImportOptSets

  ''' <summary>
  ''' False only while the bulk commands loop. While it is False, OptSet_Checked returns at once.
  ''' </summary>
  Dim IsUserCheck As Boolean = True

  Public Shared ReadOnly OptSetsProperty As DependencyProperty = DependencyProperty.Register("OptSets", GetType(ObservableCollection(Of OptSet)), GetType(ImportOptSets))
  Public Property OptSets() As ObservableCollection(Of OptSet)
    Get
      Return CType(GetValue(OptSetsProperty), ObservableCollection(Of OptSet))
    End Get
    Set(ByVal value As ObservableCollection(Of OptSet))
      SetValue(OptSetsProperty, value)
    End Set
  End Property

  Public Shared ReadOnly lspecFileProperty As DependencyProperty = DependencyProperty.Register("lspecFile", GetType(String), GetType(ImportOptSets))
  Property lspecFile() As String
    Get
      Return CStr(GetValue(lspecFileProperty))
    End Get
    Set(ByVal value As String)
      SetValue(lspecFileProperty, value)
    End Set
  End Property

  ''' <summary>
  ''' Reads IsChecked.Value, so one handler serves both checking and unchecking. If the sender is
  ''' not a CheckBox, the Tag is not an OptSet or the box is indeterminate, an exception is raised
  ''' and caught, and the selection stays as it was.
  ''' </summary>
  Private Sub OptSet_Checked(sender As Object, e As RoutedEventArgs)
    If Not IsUserCheck Then Exit Sub
    Try
      Dim cb = DirectCast(sender, CheckBox)
      Dim oset = DirectCast(cb.Tag, OptSet)
      oset.IsSelected = cb.IsChecked.Value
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
    For Each oset In OptSets
      ' Disabled sets are skipped here, whereas UncheckAll clears every set.
      If oset.IsEnabled Then oset.IsSelected = True
    Next oset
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
    For Each oset In OptSets
      oset.IsSelected = False
    Next oset
    IsUserCheck = True
  End Sub


  Public ReadOnly Property OkCommand() As ICommand
    Get
      Return New Helpers.RelayCommand(AddressOf OkCommand_Execute, AddressOf OkCommand_CanExecute)
    End Get
  End Property
  ''' <summary>
  ''' Scans the whole list. With sets A and B where only B is selected, the result is True; an empty
  ''' list gives False.
  ''' </summary>
  Private Function OkCommand_CanExecute(obj As Object) As Boolean
    Dim theresChoice As Boolean = False
    For Each oset In OptSets
      If oset.IsSelected Then theresChoice = True
    Next oset
    Return theresChoice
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
