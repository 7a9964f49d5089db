' Backs a find-and-replace dialog whose search text, replacement text and error text are
' dependency properties bound to the window itself. The OK command's availability check validates
' both fields and writes its verdict into ErrorMessage. OK closes with DialogResult True, while
' Cancel only closes, so ShowDialog returns False.
Option Explicit On

Imports System.Windows
Imports System.Windows.Input
Imports System.Windows.Controls.Primitives
Imports System.Windows.Controls
Imports GarbeRen.Common.Models
Imports System.ComponentModel

Namespace Views
Public Class FindAndReplace

  ''' <summary>
  ''' Holds the text produced by OkCommand_CanExecute; an empty string means the input passed.
  ''' </summary>
  Public Shared ReadOnly ErrorMessageProperty As DependencyProperty = DependencyProperty.Register("ErrorMessage", GetType(String), GetType(FindAndReplace))
  Property ErrorMessage() As String
    Get
      Return CStr(GetValue(ErrorMessageProperty))
    End Get
    Set(ByVal value As String)
      SetValue(ErrorMessageProperty, value)
    End Set
  End Property

  Public Shared ReadOnly FindWhatProperty As DependencyProperty = DependencyProperty.Register("FindWhat", GetType(String), GetType(FindAndReplace))
  Property FindWhat() As String
    Get
      Return CStr(GetValue(FindWhatProperty))
    End Get
    Set(ByVal value As String)
      SetValue(FindWhatProperty, value)
    End Set
  End Property

  Public Shared ReadOnly ReplaceWithProperty As DependencyProperty = DependencyProperty.Register("ReplaceWith", GetType(String), GetType(FindAndReplace))
  Property ReplaceWith() As String
    Get
      Return CStr(GetValue(ReplaceWithProperty))
    End Get
    Set(ByVal value As String)
      SetValue(ReplaceWithProperty, value)
    End Set
  End Property


  Public ReadOnly Property OkCommand() As ICommand
    Get
      Return New Helpers.RelayCommand(AddressOf OkCommand_Execute, AddressOf OkCommand_CanExecute)
    End Get
  End Property
  ''' <summary>
  ''' Runs whenever the command's availability is queried, so it refreshes ErrorMessage as a side
  ''' effect as well as enabling OK. An empty FindWhat is checked first and its message wins over
  ''' the spacing one.
  ''' </summary>
  Private Function OkCommand_CanExecute(obj As Object) As Boolean
    If String.IsNullOrEmpty(FindWhat) Then
      ErrorMessage = "'Find what' cannot be empty."
      Return False
    End If
    ' A value equals its Trim() only if it has no leading or trailing whitespace, so " abc" trims
    ' to "abc", differs, and keeps OK disabled; an empty ReplaceWith passes.
    If FindWhat.Trim() <> FindWhat OrElse ReplaceWith.Trim() <> ReplaceWith Then
      ErrorMessage = "'Find what' and 'Repalce with' " & vbCrLf & "cannot contain leading or trailing spaces."
      Return False
    End If
    ErrorMessage = ""
    Return True
  End Function
  Private Sub OkCommand_Execute(grp As OptGroup)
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
  Private Sub CancelCommand_Execute(grp As OptGroup)
    Me.Close()
  End Sub
  Sub New()
    InitializeComponent()
    ' Starting from empty strings gives the first check the empty-search message and gives
    ' ReplaceWith a string for the Trim() comparison.
    FindWhat = ""
    ReplaceWith = ""
    ErrorMessage = ""
    Me.DataContext = Me
  End Sub

End Class

End Namespace
