' Backs a panel that shows the solve routine of the option tool currently selected in the option
' browser and lets the user edit or remove it. The constructor copies that tool and its routine
' out of the browser view model's Options, so the panel reflects the selection as it was at
' construction time. Both commands stay disabled until the view sets SelSolveRoutine. They then
' hand the browser view model and the chosen routine to OptionBrowserTool, which makes the actual
' change. State lives in dependency properties so the view can bind to it directly.
Imports GarbeRen.Common.Models
Imports GarbeRen.Acad.Common.Interfaces
Imports GarbeRen.Acad.Common.Models
Imports System.Collections.ObjectModel
Imports System.Windows
Imports System.Windows.Input
Imports GarbeRen.Acad.Common.Helpers
Imports GarbeRen.Common
Imports GarbeRen.Logging

Namespace ViewModel
''' <summary>
''' Every property is a dependency property read and written through GetValue and SetValue, so
''' BaseViewModel must derive from DependencyObject. None registers metadata, so each reads Nothing
''' until it is assigned.
''' </summary>
Public Class SolveRoutinesOptionTypeViewModel
    Inherits BaseViewModel

    Public Shared OptionBrowserVmProperty As DependencyProperty = DependencyProperty.Register("OptionBrowserVm", GetType(OptionBrowserViewModel), GetType(SolveRoutinesOptionTypeViewModel))
    Public Property OptionBrowserVm As OptionBrowserViewModel
        Get
            Return GetValue(OptionBrowserVmProperty)
        End Get
        Set(value As OptionBrowserViewModel)
            SetValue(OptionBrowserVmProperty, value)
        End Set
    End Property


    ''' <summary>
    ''' Set once in the constructor from the browser's selected tool. Its TypeDisplay text is shown
    ''' in the remove confirmation.
    ''' </summary>
    Public Shared ReadOnly SelOptionToolProperty As DependencyProperty = DependencyProperty.Register("SelOptionTool", GetType(OptionTool), GetType(SolveRoutinesOptionTypeViewModel))
    Public Property SelOptionTool As OptionTool
        Get
            Return GetValue(SelOptionToolProperty)
        End Get
        Set(value As OptionTool)
            SetValue(SelOptionToolProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' After construction this holds exactly one routine, the selected tool's AcadSolveRoutine,
    ''' which the view lists for the user to pick.
    ''' </summary>
    Public Shared SolveRoutinesProperty As DependencyProperty = DependencyProperty.Register("SolveRoutines", GetType(ObservableCollection(Of AcadSolveRoutine)), GetType(SolveRoutinesOptionTypeViewModel))
    Public Property SolveRoutines As ObservableCollection(Of AcadSolveRoutine)
        Get
            Return CType(GetValue(SolveRoutinesProperty), ObservableCollection(Of AcadSolveRoutine))
        End Get
        Set(value As ObservableCollection(Of AcadSolveRoutine))
            SetValue(SolveRoutinesProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Stays Nothing until the view selects an item from SolveRoutines. The CanExecute test of both
    ''' commands checks only this value.
    ''' </summary>
    Public Shared SelSolveRoutineProperty As DependencyProperty = DependencyProperty.Register("SelSolveRoutine", GetType(AcadSolveRoutine), GetType(SolveRoutinesOptionTypeViewModel))
    Public Property SelSolveRoutine As AcadSolveRoutine
        Get
            Return CType(GetValue(SelSolveRoutineProperty), AcadSolveRoutine)
        End Get
        Set(value As AcadSolveRoutine)
            SetValue(SelSolveRoutineProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' optionBrowserVm.Options.SelOptionTool must be non-null here, or reading its AcadSolveRoutine
    ''' throws and the view model is never built. SelSolveRoutine is not preselected, so both
    ''' commands begin disabled.
    ''' </summary>
    Public Sub New(optionBrowserVm As OptionBrowserViewModel)
        Me.OptionBrowserVm = optionBrowserVm
        SolveRoutines = New ObservableCollection(Of AcadSolveRoutine)
        SolveRoutines.Add(optionBrowserVm.Options.SelOptionTool.AcadSolveRoutine)
        SelOptionTool = optionBrowserVm.Options.SelOptionTool
    End Sub

    ''' <summary>
    ''' Each read builds a new RelayCommand over the same two handlers. Those handlers keep no state
    ''' of their own, so every instance behaves alike.
    ''' </summary>
    Public ReadOnly Property EditOptionToolSelElemsCommand() As ICommand
        Get
            Return New RelayCommand(New Action(Of Object)(AddressOf EditOptionToolSelElemsCommand_Execute), New Predicate(Of Object)(AddressOf EditOptionToolSelElemsCommand_CanExecute))
        End Get
    End Property
    Private Function EditOptionToolSelElemsCommand_CanExecute(obj As Object) As Boolean
        If SelSolveRoutine Is Nothing Then Return False
        Return True
    End Function
    ''' <summary>
    ''' START and END log entries bracket the delegated edit. If the edit throws, the END entry is
    ''' not written.
    ''' </summary>
    Private Sub EditOptionToolSelElemsCommand_Execute(obj As Object)
        LogService._logger.LogInformation($"{NameOf(SolveRoutinesOptionTypeViewModel)}.{NameOf(EditOptionToolSelElemsCommand_Execute)} START", Nothing)

        OptionBrowserTool.EditSolveRoutinesOptionInSettingDialog(OptionBrowserVm, SelSolveRoutine)

        LogService._logger.LogInformation($"{NameOf(SolveRoutinesOptionTypeViewModel)}.{NameOf(EditOptionToolSelElemsCommand_Execute)} END", Nothing)
    End Sub

    Public ReadOnly Property RemoveOptionToolSelElemsCommand() As ICommand
        Get
            Return New RelayCommand(New Action(Of Object)(AddressOf RemoveOptionToolSelElemsCommand_Execute), New Predicate(Of Object)(AddressOf RemoveOptionToolSelElemsCommand_CanExecute))
        End Get
    End Property
    Private Function RemoveOptionToolSelElemsCommand_CanExecute(obj As Object) As Boolean
        If SelSolveRoutine Is Nothing Then Return False
        Return True
    End Function
    ''' <summary>
    ''' The prompt names the tool's type. Only a Yes answer reaches OptionBrowserTool; any other
    ''' answer leaves everything unchanged and still logs END.
    ''' </summary>
    Private Sub RemoveOptionToolSelElemsCommand_Execute(obj As Object)
        LogService._logger.LogInformation($"{NameOf(SolveRoutinesOptionTypeViewModel)}.{NameOf(RemoveOptionToolSelElemsCommand_Execute)} START", Nothing)

        Dim msg As String = ""
        msg = "Remove " & SelOptionTool.TypeDisplay & " from (1) selected objects?"
        If MessageBox.Show(msg, "GarbeRen", MessageBoxButton.YesNo, MessageBoxImage.Question) = MessageBoxResult.Yes Then
            OptionBrowserTool.RemoveSolveRoutinesOptionInSettingDialog(OptionBrowserVm, SelSolveRoutine)
        End If
        LogService._logger.LogInformation($"{NameOf(SolveRoutinesOptionTypeViewModel)}.{NameOf(RemoveOptionToolSelElemsCommand_Execute)} END", Nothing)
    End Sub

End Class
End Namespace
