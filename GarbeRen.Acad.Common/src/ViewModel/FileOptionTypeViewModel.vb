' Shows the file option of the option browser's selected tool and lets the user edit or remove it.
' The constructor stores the browser view model and its selected tool, and seeds a one-item list
' with that tool's file option. Both commands stay disabled until SelFileOption holds an item.
' They then pass the browser view model and that item to OptionBrowserTool, which does the actual
' work, and removal first asks for Yes/No confirmation. All state lives in dependency properties,
' so the object is tied to the thread that created it, as with any DependencyObject.
Imports System.Collections.ObjectModel
Imports System.Windows
Imports System.Windows.Input
Imports GarbeRen.Acad.Common.Helpers
Imports GarbeRen.Acad.Common.Models
Imports GarbeRen.Common.Models
Imports GarbeRen.Logging

Namespace ViewModel
Public Class FileOptionTypeViewModel
    Inherits BaseViewModel

#Region "Properties"

    ''' <summary>
    ''' Points back to the browser view model, and every command passes it on to OptionBrowserTool.
    ''' </summary>
    Public Shared OptionBrowserVmProperty As DependencyProperty = DependencyProperty.Register(
       "OptionBrowserVm", GetType(OptionBrowserViewModel), GetType(FileOptionTypeViewModel))

    Public Property OptionBrowserVm As OptionBrowserViewModel
        Get
            Return CType(GetValue(OptionBrowserVmProperty), OptionBrowserViewModel)
        End Get
        Set(ByVal value As OptionBrowserViewModel)
            SetValue(OptionBrowserVmProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Holds the browser's selected tool as it was at construction and does not follow later
    ''' selection changes; here it is only read for the wording of the removal prompt.
    ''' </summary>
    Public Shared ReadOnly SelOptionToolProperty As DependencyProperty = DependencyProperty.Register(
       "SelOptionTool", GetType(OptionTool), GetType(FileOptionTypeViewModel))
    Public Property SelOptionTool As OptionTool
        Get
            Return CType(GetValue(SelOptionToolProperty), OptionTool)
        End Get
        Set(value As OptionTool)
            SetValue(SelOptionToolProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Holds only the one file option added by the constructor; nothing in this class adds or
    ''' removes items.
    ''' </summary>
    Public Shared ReadOnly FileOptionsProperty As DependencyProperty = DependencyProperty.Register(
       "FileOptions", GetType(ObservableCollection(Of FileOpt)), GetType(FileOptionTypeViewModel))
    Public Property FileOptions As ObservableCollection(Of FileOpt)
        Get
            Return CType(GetValue(FileOptionsProperty), ObservableCollection(Of FileOpt))
        End Get
        Set(value As ObservableCollection(Of FileOpt))
            SetValue(FileOptionsProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Holds the selected row; while it is null, both commands stay disabled.
    ''' </summary>
    Public Shared SelFileOptionProperty As DependencyProperty =
       DependencyProperty.Register("SelFileOption", GetType(FileOpt), GetType(FileOptionTypeViewModel))

    Public Property SelFileOption As FileOpt
        Get
            Return CType(GetValue(SelFileOptionProperty), FileOpt)
        End Get
        Set(value As FileOpt)
            SetValue(SelFileOptionProperty, value)
        End Set
    End Property

#End Region

#Region "Constuctors"

    ''' <summary>
    ''' optionBrowserVm, its Options and Options.SelOptionTool must be non-null, otherwise the reads
    ''' below throw NullReferenceException.
    ''' </summary>
    Public Sub New(optionBrowserVm As OptionBrowserViewModel)

        Me.OptionBrowserVm = optionBrowserVm
        Me.FileOptions = New ObservableCollection(Of FileOpt)()
        Me.FileOptions.Add(optionBrowserVm.Options.SelOptionTool.FileOption)
        Me.SelOptionTool = optionBrowserVm.Options.SelOptionTool

    End Sub

#End Region

#Region "Commands"

    ''' <summary>
    ''' Each read of this property builds a new RelayCommand that wraps the two methods below.
    ''' </summary>
    Public ReadOnly Property EditOptionToolSelElemsCommand As ICommand
        Get
            Return New RelayCommand(AddressOf EditOptionToolSelElemsCommand_Execute,
                                    AddressOf EditOptionToolSelElemsCommand_CanExecute)
        End Get
    End Property

    Private Function EditOptionToolSelElemsCommand_CanExecute(ByVal obj As Object) As Boolean

        If SelFileOption Is Nothing Then Return False
        Return True

    End Function

    Private Sub EditOptionToolSelElemsCommand_Execute(ByVal obj As Object)

        ' If the call below throws, the END entry is never written, so an unmatched START entry
        ' marks an edit that failed.
        LogService._logger.LogInformation($"{NameOf(FileOptionTypeViewModel)}.{NameOf(EditOptionToolSelElemsCommand_Execute)} START")

        Call OptionBrowserTool.EditFileOptionInSettingDialog(OptionBrowserVm, SelFileOption)

        LogService._logger.LogInformation($"{NameOf(FileOptionTypeViewModel)}.{NameOf(EditOptionToolSelElemsCommand_Execute)} END")

    End Sub

    Public ReadOnly Property RemoveOptionToolSelElemsCommand As ICommand
        Get
            Return New RelayCommand(AddressOf RemoveOptionToolSelElemsCommand_Execute,
                                    AddressOf RemoveOptionToolSelElemsCommand_CanExecute)
        End Get
    End Property

    Private Function RemoveOptionToolSelElemsCommand_CanExecute(ByVal obj As Object) As Boolean

        If SelFileOption Is Nothing Then Return False
        Return True

    End Function

    Private Sub RemoveOptionToolSelElemsCommand_Execute(ByVal obj As Object)

        LogService._logger.LogInformation($"{NameOf(FileOptionTypeViewModel)}.{NameOf(RemoveOptionToolSelElemsCommand_Execute)} START")

        Dim displaySting As String = ""

        ' With a TypeDisplay of "X" this reads "Remove X from (1) selected objects?"; the count is
        ' fixed at 1 because this view only lists one file option.
        displaySting = "Remove " & SelOptionTool.TypeDisplay & " from (1) selected objects?"

        Dim result = MessageBox.Show(displaySting, "GarbeRen", MessageBoxButton.YesNo, MessageBoxImage.Question)
        ' Any answer other than Yes leaves the option untouched.
        If result = MessageBoxResult.Yes Then
            Call OptionBrowserTool.RemoveFileOptionInSettingDialog(OptionBrowserVm, SelFileOption)
        End If

        LogService._logger.LogInformation($"{NameOf(FileOptionTypeViewModel)}.{NameOf(RemoveOptionToolSelElemsCommand_Execute)} END")

    End Sub

#End Region

End Class
End Namespace
