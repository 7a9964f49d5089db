' Lists the elements that carry the option browser's selected tool, with commands to edit, remove,
' locate and copy the identifiers of the user's selection. The constructor reads the tool's Elems,
' the tool itself and the browser's LspecFile once, so these keep their values from creation. Two
' selection properties are read. SelOptionToolElements is the multi-selection that gates every
' command and feeds edit, remove and copy, while SelOptionToolElement is the single item the show
' command locates. Edit and remove are limited to certain tool types by comparing TypeDisplay with
' fixed strings, and OptionBrowserTool does all the real work.
Imports System.Collections.ObjectModel
Imports Autodesk.Aec.DatabaseServices
Imports GarbeRen.Common.Models
Imports System.Windows
Imports System.Windows.Input
Imports GarbeRen.Acad.Common.Helpers
Imports GarbeRen.Acad.Common.Models
Imports GarbeRen.Logging
Imports System.Linq

Namespace ViewModel
Public Class MainOptionTypeViewModel
    Inherits BaseViewModel

#Region "Properties"

    Public Shared OptionBrowserVmProperty As DependencyProperty = DependencyProperty.Register(
       "OptionBrowserVm", GetType(OptionBrowserViewModel), GetType(MainOptionTypeViewModel))

    Public Property OptionBrowserVm As OptionBrowserViewModel
        Get
            Return CType(GetValue(OptionBrowserVmProperty), OptionBrowserViewModel)
        End Get
        Set(ByVal value As OptionBrowserViewModel)
            SetValue(OptionBrowserVmProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Holds whatever collection the tool's Elems returned at construction; nothing in this class
    ''' reassigns it.
    ''' </summary>
    Public Shared ElemsProperty As DependencyProperty = DependencyProperty.Register(
       "Elems", GetType(ObservableCollection(Of ElementModel)), GetType(MainOptionTypeViewModel))
    Public Property Elems As ObservableCollection(Of ElementModel)
        Get
            Return CType(GetValue(ElemsProperty), ObservableCollection(Of ElementModel))
        End Get
        Set(value As ObservableCollection(Of ElementModel))
            SetValue(ElemsProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' This single selected element is used only by the show command; it must be set alongside
    ''' SelOptionToolElements, because the show command's check looks only at the multi-selection.
    ''' </summary>
    Public Shared SelOptionToolElementProperty As DependencyProperty = DependencyProperty.Register(
       "SelOptionToolElement", GetType(ElementModel), GetType(MainOptionTypeViewModel))
    Public Property SelOptionToolElement As ElementModel
        Get
            Return CType(GetValue(SelOptionToolElementProperty), ElementModel)
        End Get
        Set(value As ElementModel)
            SetValue(SelOptionToolElementProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' This is the multi-selection: null and empty both disable every command, and its count drives
    ''' the rules for edit, show and remove.
    ''' </summary>
    Public Shared ReadOnly SelOptionToolElementsProperty As DependencyProperty = DependencyProperty.Register(
       "SelOptionToolElements", GetType(ObservableCollection(Of ElementModel)), GetType(MainOptionTypeViewModel))
    Public Property SelOptionToolElements As ObservableCollection(Of ElementModel)
        Get
            Return CType(GetValue(SelOptionToolElementsProperty), ObservableCollection(Of ElementModel))
        End Get
        Set(value As ObservableCollection(Of ElementModel))
            SetValue(SelOptionToolElementsProperty, value)
        End Set
    End Property

    Public Shared ReadOnly SelOptionToolProperty As DependencyProperty = DependencyProperty.Register(
       "SelOptionTool", GetType(OptionTool), GetType(MainOptionTypeViewModel))
    Public Property SelOptionTool As OptionTool
        Get
            Return CType(GetValue(SelOptionToolProperty), OptionTool)
        End Get
        Set(value As OptionTool)
            SetValue(SelOptionToolProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' It is copied from the browser view model at construction and not read anywhere else in this
    ''' class.
    ''' </summary>
    Public Shared ReadOnly LspecFileProperty As DependencyProperty = DependencyProperty.Register(
       "LspecFile", GetType(String), GetType(MainOptionTypeViewModel))
    Public Property LspecFile As String
        Get
            Return CType(GetValue(LspecFileProperty), String)
        End Get
        Set(value As String)
            SetValue(LspecFileProperty, value)
        End Set
    End Property

#End Region

#Region "Constuctors"

    ''' <summary>
    ''' optionBrowserVm, its Options and Options.SelOptionTool must be non-null, or these reads
    ''' throw NullReferenceException.
    ''' </summary>
    Public Sub New(optionBrowserVm As OptionBrowserViewModel)

        Me.OptionBrowserVm = optionBrowserVm
        Me.Elems = optionBrowserVm.Options.SelOptionTool.Elems
        Me.SelOptionTool = optionBrowserVm.Options.SelOptionTool
        Me.LspecFile = optionBrowserVm.LspecFile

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
    ''' Editing is enabled only for exactly one selected element of an accepted tool type; with two
    ''' or more selected it returns False even for accepted types.
    ''' </summary>
    Private Function EditOptionToolSelElemsCommand_CanExecute(ByVal obj As Object) As Boolean

        If Me.SelOptionToolElements IsNot Nothing AndAlso Me.SelOptionToolElements.Count = 1 Then
            ' The Not undoes the chain of inequalities, so this is True when TypeDisplay equals
            ' "Object Option", "Property Option", "Text Option" or "Location Option", or equals
            ' "Poly Option". For "Poly Option" the chained test gives False and the OrElse branch
            ' gives True; any other text returns False.
            If Not (SelOptionTool.TypeDisplay <> "Object Option" AndAlso
                SelOptionTool.TypeDisplay <> "Property Option" AndAlso
                SelOptionTool.TypeDisplay <> "Text Option" AndAlso
                SelOptionTool.TypeDisplay <> "Location Option") OrElse
                SelOptionTool.TypeDisplay = "Poly Option" Then
                Return True
            Else
                Return False
            End If
        Else
            Return False
        End If

    End Function

    Private Sub EditOptionToolSelElemsCommand_Execute(ByVal obj As Object)

        LogService._logger.LogInformation($"{NameOf(MainOptionTypeViewModel)}.{NameOf(EditOptionToolSelElemsCommand_Execute)} START")

        Call OptionBrowserTool.EditMainOptionTool(OptionBrowserVm, SelOptionToolElements)

        LogService._logger.LogInformation($"{NameOf(MainOptionTypeViewModel)}.{NameOf(EditOptionToolSelElemsCommand_Execute)} END")

    End Sub

    Public ReadOnly Property RemoveOptionToolSelElemsCommand As ICommand
        Get
            Return New RelayCommand(AddressOf RemoveOptionToolSelElemsCommand_Execute,
                                    AddressOf RemoveOptionToolSelElemsCommand_CanExecute)
        End Get
    End Property

    ''' <summary>
    ''' The type rule matches editing, but any non-empty selection qualifies, so several elements
    ''' can be removed at once.
    ''' </summary>
    Private Function RemoveOptionToolSelElemsCommand_CanExecute(ByVal obj As Object) As Boolean

        If Not Me.SelOptionToolElements Is Nothing AndAlso Me.SelOptionToolElements.Count > 0 Then
            If Not (SelOptionTool.TypeDisplay <> "Object Option" AndAlso
                SelOptionTool.TypeDisplay <> "Property Option" AndAlso
                SelOptionTool.TypeDisplay <> "Text Option" AndAlso
                SelOptionTool.TypeDisplay <> "Location Option") OrElse
                SelOptionTool.TypeDisplay = "Poly Option" Then
                Return True
            Else
                Return False
            End If
        Else
            Return False
        End If

    End Function

    Private Sub RemoveOptionToolSelElemsCommand_Execute(ByVal obj As Object)

        LogService._logger.LogInformation($"{NameOf(MainOptionTypeViewModel)}.{NameOf(RemoveOptionToolSelElemsCommand_Execute)} START")

        Dim displaySting As String = ""

        ' For example, three selected elements under a tool whose TypeDisplay is "Poly Option"
        ' give "Remove Poly Option from (3) selected objects?".
        displaySting = "Remove " & SelOptionTool.TypeDisplay & " from (" & SelOptionToolElements.Count & ") selected objects?"

        Dim result = MessageBox.Show(displaySting, "GarbeRen", MessageBoxButton.YesNo, MessageBoxImage.Question)
        If result = MessageBoxResult.Yes Then
            ' This passes the browser's current selected tool, which can differ from the
            ' SelOptionTool captured at construction and used in the prompt above.
            Call OptionBrowserTool.RemoveMainOptionTool(OptionBrowserVm, OptionBrowserVm.Options.SelOptionTool, SelOptionToolElements)
        End If

        LogService._logger.LogInformation($"{NameOf(MainOptionTypeViewModel)}.{NameOf(RemoveOptionToolSelElemsCommand_Execute)} END")

    End Sub

    Public ReadOnly Property ShowOptionToolElementsCommand As ICommand
        Get
            Return New RelayCommand(AddressOf ShowOptionToolElementsCommand_Execute,
                                    AddressOf ShowOptionToolElementsCommand_CanExecute)
        End Get
    End Property

    ''' <summary>
    ''' It requires exactly one element in the multi-selection but does not check
    ''' SelOptionToolElement, which Execute reads.
    ''' </summary>
    Private Function ShowOptionToolElementsCommand_CanExecute(ByVal obj As Object) As Boolean

        If Not Me.SelOptionToolElements Is Nothing AndAlso Me.SelOptionToolElements.Count = 1 Then
            Return True
        Else
            Return False
        End If

    End Function

    Private Sub ShowOptionToolElementsCommand_Execute(ByVal obj As Object)
        LogService._logger.LogInformation($"{NameOf(MainOptionTypeViewModel)}.{NameOf(ShowOptionToolElementsCommand_Execute)} START")

        ' It hands the element, the path of its FileModel and the browser view model to
        ' OptionBrowserTool.FindElement; a null SelOptionToolElement or FileModel throws
        ' NullReferenceException before the call.
        Call OptionBrowserTool.FindElement(Me.SelOptionToolElement, Me.SelOptionToolElement.FileModel.FilePath, Me.OptionBrowserVm)

        LogService._logger.LogInformation($"{NameOf(MainOptionTypeViewModel)}.{NameOf(ShowOptionToolElementsCommand_Execute)} END")

    End Sub


    Public ReadOnly Property CopyIdCommand As ICommand
        Get
            Return New RelayCommand(AddressOf CopyIdCommand_Execute,
                                    AddressOf CopyIdCommand_CanExecute)
        End Get
    End Property

    ''' <summary>
    ''' The TextNote parameter is not used: any non-empty multi-selection enables copying, whatever
    ''' the tool type.
    ''' </summary>
    Private Function CopyIdCommand_CanExecute(textNote As TextNote) As Boolean

        If Not Me.SelOptionToolElements Is Nothing AndAlso Me.SelOptionToolElements.Count > 0 Then
            Return True
        Else
            Return False
        End If

    End Function

    ''' <summary>
    ''' Because this method is Public it can be called directly; a null SelOptionToolElements then
    ''' throws, and an empty one leaves the clipboard untouched because the loop never runs.
    ''' </summary>
    Public Sub CopyIdCommand_Execute(textNote As TextNote)

        LogService._logger.LogInformation($"{NameOf(MainOptionTypeViewModel)}.{NameOf(CopyIdCommand_Execute)} START")

        Dim stringIds = ""
        Dim count = 0

        'Copy Ids to the clipboard
        For Each elem As ElementModel In SelOptionToolElements
            count += 1
            ' Every parenthesis is stripped from the Id's text, so "(1F2)" becomes "1F2".
            Dim stringHandle As String = elem.Id.ToString.Replace("(", "")
            stringHandle = stringHandle.Replace(")", "")
            ' count only keeps a separator off the first id; two elements with "1F2" and "3A4"
            ' yield "1F2;3A4".
            If count = 1 Then
                stringIds += stringHandle
            Else
                stringIds += ";" + stringHandle
            End If
            ' This runs on each pass, so the clipboard is overwritten with the growing list and
            ' holds all ids after the last element.
            Clipboard.SetText(stringIds)
        Next

        LogService._logger.LogInformation($"{NameOf(MainOptionTypeViewModel)}.{NameOf(CopyIdCommand_Execute)} END")

    End Sub

#End Region


End Class
End Namespace
