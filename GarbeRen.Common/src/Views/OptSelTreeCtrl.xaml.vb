' Keeps a set of option groups mutually exclusive in a WPF user control. Clicking a group or an
' option runs a command that selects or clears options and disables or re-enables the other
' groups. Because the control is its own DataContext, its XAML binds to OptGroups and both
' commands directly.
Imports System.Collections.ObjectModel
Imports System.Windows
Imports GarbeRen.Common.Models
#Region " Option Selection - WPF Usercontrol "
Namespace Views
Public Class OptSelTreeCtrl
  Inherits System.Windows.Controls.UserControl
  ''' <summary>
  ''' Registered without default metadata, so OptGroups is Nothing until a binding or caller sets
  ''' it.
  ''' </summary>
  Public Shared ReadOnly OptGroupsProperty As DependencyProperty = DependencyProperty.Register("OptGroups", GetType(ObservableCollection(Of OptGroup)), GetType(OptSelTreeCtrl))
  Public Property OptGroups As ObservableCollection(Of OptGroup)
    Get
      Return GetValue(OptGroupsProperty)
    End Get
    Set(value As ObservableCollection(Of OptGroup))
      SetValue(OptGroupsProperty, value)
    End Set
  End Property

#Region " Command Binding "
  Public ReadOnly Property GroupClickCommand As System.Windows.Input.ICommand = New GarbeRen.Common.Helpers.RelayCommand(AddressOf GroupClickCommand_Execute, AddressOf GroupClickCommand_CanExecute)
  Private Function GroupClickCommand_CanExecute(obj As Object) As Boolean
    Return True
  End Function
  ''' <summary>
  ''' Selecting a group selects all its options and disables every other group. Clearing it
  ''' re-enables only the other groups whose RequireSel is false.
  ''' </summary>
  Private Sub GroupClickCommand_Execute(og As OptGroup)
    If og.IsSelected Then
      og.SelAllOpts(True)
      For Each g In OptGroups
        If Not g Is og Then g.IsEnabled = False
      Next
    Else
      og.SelAllOpts(False)
      For Each g In OptGroups
        If Not g.RequireSel AndAlso Not g Is og Then g.IsEnabled = True
      Next
    End If
  End Sub
  Public ReadOnly Property OptClickCommand As System.Windows.Input.ICommand = New GarbeRen.Common.Helpers.RelayCommand(AddressOf OptClickCommand_Execute, AddressOf OptClickCommand_CanExecute)
  Private Function OptClickCommand_CanExecute(obj As Object) As Boolean
    Return True
  End Function
  ''' <summary>
  ''' Only a selected option has an effect: it marks its owning group selected and disables the
  ''' other groups.
  ''' </summary>
  Private Sub OptClickCommand_Execute(os As OptSel)
    If os.IsSelected Then
      os.OptGroup.IsSelected = True
      For Each g In OptGroups
        If Not g Is os.OptGroup Then g.IsEnabled = False
      Next
    End If
  End Sub
#End Region

  Sub New()
    ' This call is required by the designer.
    InitializeComponent()
    ' Add any initialization after the InitializeComponent() call.
    Me.DataContext = Me
  End Sub

End Class
End Namespace
#End Region
