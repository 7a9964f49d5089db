' Shows the lot sheet of the option browser's selected tool and lets the user edit or remove it.
' The constructor wraps the tool's LotSheet in a one-item list and records the browser view model
' and the selected tool. Both commands are enabled only once SelLotSheet is non-null. They pass
' the browser view model and that sheet to OptionBrowserTool, which performs the work, and removal
' asks for Yes/No confirmation first.
Imports System.Collections.ObjectModel
Imports System.Windows
Imports System.Windows.Input
Imports GarbeRen.Acad.Common.Helpers
Imports GarbeRen.Acad.Common.Models
Imports GarbeRen.Common.Models
Imports GarbeRen.Logging

Namespace ViewModel
Public Class LotJobOptionTypeViewModel
    Inherits BaseViewModel

#Region "Properties"

    Public Shared OptionBrowserVmProperty As DependencyProperty = DependencyProperty.Register(
       "OptionBrowserVm", GetType(OptionBrowserViewModel), GetType(LotJobOptionTypeViewModel))

    Public Property OptionBrowserVm As OptionBrowserViewModel
        Get
            Return CType(GetValue(OptionBrowserVmProperty), OptionBrowserViewModel)
        End Get
        Set(ByVal value As OptionBrowserViewModel)
            SetValue(OptionBrowserVmProperty, value)
        End Set
    End Property

    Public Shared ReadOnly SelOptionToolProperty As DependencyProperty = DependencyProperty.Register(
       "SelOptionTool", GetType(OptionTool), GetType(LotJobOptionTypeViewModel))
    Public Property SelOptionTool As OptionTool
        Get
            Return CType(GetValue(SelOptionToolProperty), OptionTool)
        End Get
        Set(value As OptionTool)
            SetValue(SelOptionToolProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' It holds only the sheet added in the constructor; that entry is Nothing if the tool's
    ''' LotSheet is Nothing, and it still counts as an item.
    ''' </summary>
    Public Shared LotSheetsProperty As DependencyProperty = DependencyProperty.Register(
       "LotSheets", GetType(ObservableCollection(Of LotSheet)), GetType(LotJobOptionTypeViewModel))
    Public Property LotSheets As ObservableCollection(Of LotSheet)
        Get
            Return CType(GetValue(LotSheetsProperty), ObservableCollection(Of LotSheet))
        End Get
        Set(value As ObservableCollection(Of LotSheet))
            SetValue(LotSheetsProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Both commands act on this selected sheet directly rather than on a stored field.
    ''' </summary>
    Public Shared SelLotSheetProperty As DependencyProperty =
       DependencyProperty.Register("SelLotSheet", GetType(LotSheet), GetType(LotJobOptionTypeViewModel))

    Public Property SelLotSheet As LotSheet
        Get
            Return CType(GetValue(SelLotSheetProperty), LotSheet)
        End Get
        Set(value As LotSheet)
            SetValue(SelLotSheetProperty, value)
        End Set
    End Property

#End Region

#Region "Constuctors"

    ''' <summary>
    ''' optionBrowserVm and its Options.SelOptionTool must be non-null, or the constructor throws
    ''' NullReferenceException. SelOptionTool is captured once and does not follow later selection
    ''' changes in the browser.
    ''' </summary>
    Public Sub New(optionBrowserVm As OptionBrowserViewModel)

        Me.OptionBrowserVm = optionBrowserVm
        Me.LotSheets = New ObservableCollection(Of LotSheet)()
        Me.LotSheets.Add(optionBrowserVm.Options.SelOptionTool.LotSheet)
        Me.SelOptionTool = optionBrowserVm.Options.SelOptionTool

    End Sub

#End Region

#Region "Commands"

    Public ReadOnly Property EditOptionToolSelElemsCommand As ICommand
        Get
            Return New RelayCommand(AddressOf EditOptionToolSelElemsCommand_Execute,
                                    AddressOf EditOptionToolSelElemsCommand_CanExecute)
        End Get
    End Property

    ''' <summary>
    ''' It returns False only when nothing is selected; the selected sheet is then handed unchanged
    ''' to OptionBrowserTool.
    ''' </summary>
    Private Function EditOptionToolSelElemsCommand_CanExecute(ByVal obj As Object) As Boolean

        If SelLotSheet Is Nothing Then Return False
        Return True

    End Function

    Private Sub EditOptionToolSelElemsCommand_Execute(ByVal obj As Object)

        ' START and END bracket the call, and an exception in it leaves START unmatched.
        LogService._logger.LogInformation($"{NameOf(LotJobOptionTypeViewModel)}.{NameOf(EditOptionToolSelElemsCommand_Execute)} START")

        Call OptionBrowserTool.EditLotJobOptionInSettingDialog(OptionBrowserVm, SelLotSheet)

        LogService._logger.LogInformation($"{NameOf(LotJobOptionTypeViewModel)}.{NameOf(EditOptionToolSelElemsCommand_Execute)} END")

    End Sub

    ''' <summary>
    ''' A new RelayCommand is built on each read, wrapping the execute and can-execute methods
    ''' below.
    ''' </summary>
    Public ReadOnly Property RemoveOptionToolSelElemsCommand As ICommand
        Get
            Return New RelayCommand(AddressOf RemoveOptionToolSelElemsCommand_Execute,
                                    AddressOf RemoveOptionToolSelElemsCommand_CanExecute)
        End Get
    End Property

    Private Function RemoveOptionToolSelElemsCommand_CanExecute(ByVal obj As Object) As Boolean

        If SelLotSheet Is Nothing Then Return False
        Return True

    End Function

    Private Sub RemoveOptionToolSelElemsCommand_Execute(ByVal obj As Object)

        LogService._logger.LogInformation($"{NameOf(LotJobOptionTypeViewModel)}.{NameOf(RemoveOptionToolSelElemsCommand_Execute)} START")

        Dim displaySting As String = ""

        ' The prompt reads TypeDisplay from the tool captured at construction, giving "Remove X
        ' from (1) selected objects?" for a TypeDisplay of "X"; the 1 matches the single-sheet
        ' list.
        displaySting = "Remove " & SelOptionTool.TypeDisplay & " from (1) selected objects?"

        Dim result = MessageBox.Show(displaySting, "GarbeRen", MessageBoxButton.YesNo, MessageBoxImage.Question)

        ' Only Yes removes; No leaves the sheet in place.
        If result = MessageBoxResult.Yes Then
            Call OptionBrowserTool.RemoveLotJobOptionInSettingDialog(OptionBrowserVm, SelLotSheet)
        End If

        LogService._logger.LogInformation($"{NameOf(LotJobOptionTypeViewModel)}.{NameOf(RemoveOptionToolSelElemsCommand_Execute)} END")

    End Sub

#End Region

End Class
End Namespace
