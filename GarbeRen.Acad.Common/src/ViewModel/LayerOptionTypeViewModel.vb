' Shows the layer of the option browser's selected tool and offers commands to edit and remove it.
' The constructor copies the tool's layer into Layer and wraps it in a one-item Layers list for
' display, while SelLayer tracks the row the user picks. SelLayer only gates the commands: the
' edit and remove calls pass Layer itself, together with the browser view model, to
' OptionBrowserTool. Removal is confirmed with a Yes/No prompt first.
Imports System.Collections.ObjectModel
Imports System.Windows
Imports System.Windows.Input
Imports GarbeRen.Acad.Common.Helpers
Imports GarbeRen.Acad.Common.Models
Imports GarbeRen.Common.Models
Imports GarbeRen.Logging

Namespace ViewModel
Public Class LayerOptionTypeViewModel
    Inherits BaseViewModel

#Region "Properties"

    Public Shared OptionBrowserVmProperty As DependencyProperty = DependencyProperty.Register(
       "OptionBrowserVm", GetType(OptionBrowserViewModel), GetType(LayerOptionTypeViewModel))

    Public Property OptionBrowserVm As OptionBrowserViewModel
        Get
            Return CType(GetValue(OptionBrowserVmProperty), OptionBrowserViewModel)
        End Get
        Set(ByVal value As OptionBrowserViewModel)
            SetValue(OptionBrowserVmProperty, value)
        End Set
    End Property

    Public Shared ReadOnly SelOptionToolProperty As DependencyProperty = DependencyProperty.Register(
       "SelOptionTool", GetType(OptionTool), GetType(LayerOptionTypeViewModel))
    Public Property SelOptionTool As OptionTool
        Get
            Return CType(GetValue(SelOptionToolProperty), OptionTool)
        End Get
        Set(value As OptionTool)
            SetValue(SelOptionToolProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' This display list holds only Layer; nothing in this class adds further entries.
    ''' </summary>
    Public Shared LayersProperty As DependencyProperty = DependencyProperty.Register(
       "Layers", GetType(ObservableCollection(Of LayerModel)), GetType(LayerOptionTypeViewModel))
    Public Property Layers As ObservableCollection(Of LayerModel)
        Get
            Return CType(GetValue(LayersProperty), ObservableCollection(Of LayerModel))
        End Get
        Set(value As ObservableCollection(Of LayerModel))
            SetValue(LayersProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' This is the layer that both commands act on, taken from the selected tool at construction.
    ''' </summary>
    Public Shared LayerProperty As DependencyProperty = DependencyProperty.Register(
       "Layer", GetType(LayerModel), GetType(LayerOptionTypeViewModel))
    Public Property Layer As LayerModel
        Get
            Return CType(GetValue(LayerProperty), LayerModel)
        End Get
        Set(value As LayerModel)
            SetValue(LayerProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Only whether this is null matters here, since a non-null selection from a one-item list can
    ''' only be Layer.
    ''' </summary>
    Public Shared SelLayerProperty As DependencyProperty =
       DependencyProperty.Register("SelLayer", GetType(LayerModel), GetType(LayerOptionTypeViewModel))

    Public Property SelLayer As LayerModel
        Get
            Return CType(GetValue(SelLayerProperty), LayerModel)
        End Get
        Set(value As LayerModel)
            SetValue(SelLayerProperty, value)
        End Set
    End Property

#End Region

#Region "Constuctors"

    ''' <summary>
    ''' Layer must be assigned before Layers.Add, otherwise the list would receive Nothing. The
    ''' constructor throws NullReferenceException if optionBrowserVm, its Options or SelOptionTool
    ''' is null.
    ''' </summary>
    Public Sub New(optionBrowserVm As OptionBrowserViewModel)
        Me.OptionBrowserVm = optionBrowserVm
        Me.Layer = optionBrowserVm.Options.SelOptionTool.Layer
        ' It is captured once, so later changes to the browser's selection do not reach this
        ' property.
        Me.SelOptionTool = optionBrowserVm.Options.SelOptionTool
        Me.Layers = New ObservableCollection(Of LayerModel)
        Me.Layers.Add(Me.Layer)

    End Sub

#End Region

#Region "Commands"

    Public ReadOnly Property EditOptionToolSelElemsCommand As ICommand
        Get
            Return New RelayCommand(AddressOf EditOptionToolSelElemsCommand_Execute,
                                    AddressOf EditOptionToolSelElemsCommand_CanExecute)
        End Get
    End Property

    Private Function EditOptionToolSelElemsCommand_CanExecute(ByVal obj As Object) As Boolean

        If Me.SelLayer Is Nothing Then Return False
        Return True

    End Function

    Private Sub EditOptionToolSelElemsCommand_Execute(ByVal obj As Object)

        LogService._logger.LogInformation($"{NameOf(LayerOptionTypeViewModel)}.{NameOf(EditOptionToolSelElemsCommand_Execute)} START")

        ' This passes Layer rather than SelLayer; the two match as long as Layers keeps its single
        ' item.
        Call OptionBrowserTool.EditLayerOptionInSettingDialog(OptionBrowserVm, Layer)

        LogService._logger.LogInformation($"{NameOf(LayerOptionTypeViewModel)}.{NameOf(EditOptionToolSelElemsCommand_Execute)} END")


    End Sub

    Public ReadOnly Property RemoveOptionToolSelElemsCommand As ICommand
        Get
            Return New RelayCommand(AddressOf RemoveOptionToolSelElemsCommand_Execute,
                                    AddressOf RemoveOptionToolSelElemsCommand_CanExecute)
        End Get
    End Property

    Private Function RemoveOptionToolSelElemsCommand_CanExecute(ByVal obj As Object) As Boolean

        If Me.SelLayer Is Nothing Then Return False
        Return True

    End Function

    Private Sub RemoveOptionToolSelElemsCommand_Execute(ByVal obj As Object)

        LogService._logger.LogInformation($"{NameOf(LayerOptionTypeViewModel)}.{NameOf(RemoveOptionToolSelElemsCommand_Execute)} START")

        Dim displaySting As String = ""

        ' With a TypeDisplay of "X" the prompt is "Remove X from (1) selected objects?", matching
        ' the one layer shown.
        displaySting = "Remove " & SelOptionTool.TypeDisplay & " from (1) selected objects?"

        Dim result = MessageBox.Show(displaySting, "GarbeRen", MessageBoxButton.YesNo, MessageBoxImage.Question)

        If result = MessageBoxResult.Yes Then
            ' Unlike the prompt, which uses the tool captured at construction, this reads the
            ' browser's current selected tool, so the two differ if the browser's selection
            ' changed in between.
            Call OptionBrowserTool.RemoveLayerOptionInSettingDialog(OptionBrowserVm, OptionBrowserVm.Options.SelOptionTool, Layer)
        End If

        ' This is logged for both answers, but skipped if the removal call throws.
        LogService._logger.LogInformation($"{NameOf(LayerOptionTypeViewModel)}.{NameOf(RemoveOptionToolSelElemsCommand_Execute)} END")

    End Sub

#End Region

End Class
End Namespace
