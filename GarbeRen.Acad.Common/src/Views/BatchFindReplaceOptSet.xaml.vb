' A modal dialog for choosing one option to find and one to replace it with, each from its own
' bindable list of OptSel items. It also holds editable code and name texts for each side. All
' state lives in dependency properties, and the window is its own DataContext, so its XAML binds
' straight to them. When AutoCode or AutoName is on, closing a combo box drop-down rewrites the
' texts from the chosen options' Abbr and Name. Nothing here fills FindOptSels or ReplaceOptSels,
' so they are set from outside, and the results are read back after ShowDialog returns True.
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Input
Imports GarbeRen.Acad.Common.Helpers
Imports GarbeRen.Acad.Common.Models
Imports GarbeRen.Common.Models
Imports GarbeRen.Logging

Namespace Views
Public Class BatchFindReplaceOptSet

    Public lspecFile As String

    ''' <summary>
    ''' Registered without metadata, so its value stays Nothing until something assigns it.
    ''' </summary>
    Public Shared ReadOnly ErrorMessageProperty As DependencyProperty =
            DependencyProperty.Register("ErrorMessage",
            GetType(String), GetType(BatchFindReplaceOptSet))


    ''' <summary>
    ''' Bindable property: ErrorMessage
    ''' </summary>
    Public Property ErrorMessage As String
        Get
            Return GetValue(ErrorMessageProperty)
        End Get
        Set(ByVal value As String)
            SetValue(ErrorMessageProperty, value)
        End Set
    End Property


    ''' <summary>
    ''' Options offered on the find side; the constructor leaves it Nothing.
    ''' </summary>
    Public Shared ReadOnly FindOptSelsProperty As DependencyProperty =
        DependencyProperty.Register("FindOptSels",
        GetType(ObservableCollection(Of OptSel)), GetType(BatchFindReplaceOptSet))

    Public Property FindOptSels As ObservableCollection(Of OptSel)
        Get
            Return GetValue(FindOptSelsProperty)
        End Get
        Set(ByVal value As ObservableCollection(Of OptSel))
            SetValue(FindOptSelsProperty, value)
        End Set
    End Property

    Public Shared ReadOnly ReplaceOptSelsProperty As DependencyProperty =
        DependencyProperty.Register("ReplaceOptSels",
        GetType(ObservableCollection(Of OptSel)), GetType(BatchFindReplaceOptSet))

    Public Property ReplaceOptSels As ObservableCollection(Of OptSel)
        Get
            Return GetValue(ReplaceOptSelsProperty)
        End Get
        Set(ByVal value As ObservableCollection(Of OptSel))
            SetValue(ReplaceOptSelsProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' The option chosen on the find side. The auto handlers read its Abbr and Name and skip this
    ''' side while it is Nothing.
    ''' </summary>
    Public Shared ReadOnly SelFindOptProperty As DependencyProperty =
        DependencyProperty.Register("SelFindOptSel",
        GetType(OptSel), GetType(BatchFindReplaceOptSet))

    Public Property SelFindOpt As OptSel
        Get
            Return GetValue(SelFindOptProperty)
        End Get
        Set(ByVal value As OptSel)
            SetValue(SelFindOptProperty, value)
        End Set
    End Property

    Public Shared ReadOnly SelReplaceOptProperty As DependencyProperty =
        DependencyProperty.Register("SelReplaceOptSel",
        GetType(OptSel), GetType(BatchFindReplaceOptSet))

    Public Property SelReplaceOpt As OptSel
        Get
            Return GetValue(SelReplaceOptProperty)
        End Get
        Set(ByVal value As OptSel)
            SetValue(SelReplaceOptProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' When AutoCode is on, this is derived from SelFindOpt: an Abbr of "A1" gives ".A1". Otherwise
    ''' it keeps its last value.
    ''' </summary>
    Public Shared ReadOnly FindCodeTxtProperty As DependencyProperty =
        DependencyProperty.Register("FindCodeTxt",
        GetType(String), GetType(BatchFindReplaceOptSet))

    Public Property FindCodeTxt As String
        Get
            Return GetValue(FindCodeTxtProperty)
        End Get
        Set(ByVal value As String)
            SetValue(FindCodeTxtProperty, value)
        End Set
    End Property

    Public Shared ReadOnly ReplaceCodeTxtProperty As DependencyProperty =
        DependencyProperty.Register("ReplaceCodeTxt",
        GetType(String), GetType(BatchFindReplaceOptSet))

    Public Property ReplaceCodeTxt As String
        Get
            Return GetValue(ReplaceCodeTxtProperty)
        End Get
        Set(ByVal value As String)
            SetValue(ReplaceCodeTxtProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' When AutoName is on, this is derived from SelFindOpt: a Name of "Door" gives ", Door".
    ''' </summary>
    Public Shared ReadOnly FindNameTxtProperty As DependencyProperty =
        DependencyProperty.Register("FindNameTxt",
        GetType(String), GetType(BatchFindReplaceOptSet))

    Public Property FindNameTxt As String
        Get
            Return GetValue(FindNameTxtProperty)
        End Get
        Set(ByVal value As String)
            SetValue(FindNameTxtProperty, value)
        End Set
    End Property

    Public Shared ReadOnly ReplaceNameTxtProperty As DependencyProperty =
        DependencyProperty.Register("ReplaceNameTxt",
        GetType(String), GetType(BatchFindReplaceOptSet))

    Public Property ReplaceNameTxt As String
        Get
            Return GetValue(ReplaceNameTxtProperty)
        End Get
        Set(ByVal value As String)
            SetValue(ReplaceNameTxtProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Starts True in the constructor; while False, AutoCode_Click leaves both code texts
    ''' untouched.
    ''' </summary>
    Public Shared ReadOnly AutoCodeProperty As DependencyProperty =
        DependencyProperty.Register("AutoCode",
        GetType(Boolean), GetType(BatchFindReplaceOptSet))

    Public Property AutoCode As Boolean
        Get
            Return GetValue(AutoCodeProperty)
        End Get
        Set(ByVal value As Boolean)
            SetValue(AutoCodeProperty, value)
        End Set
    End Property

    Public Shared ReadOnly AutoNameProperty As DependencyProperty =
        DependencyProperty.Register("AutoName",
        GetType(Boolean), GetType(BatchFindReplaceOptSet))

    Public Property AutoName As Boolean
        Get
            Return GetValue(AutoNameProperty)
        End Get
        Set(ByVal value As Boolean)
            SetValue(AutoNameProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Each side is handled on its own, so a side with no selection keeps its text while the other
    ''' is rewritten. Sender and e are never read, which lets ComboBox_DropDownClosed call this with
    ''' Nothing.
    ''' </summary>
    Private Sub AutoCode_Click(sender As Object, e As RoutedEventArgs)
        LogService._logger.LogInformation($"{NameOf(BatchFindReplaceOptSet)}.{NameOf(AutoCode_Click)} START")

        If SelFindOpt IsNot Nothing Then
            If AutoCode = True Then FindCodeTxt = "." & SelFindOpt.Abbr
        End If

        If SelReplaceOpt IsNot Nothing Then
            If AutoCode = True Then ReplaceCodeTxt = "." & SelReplaceOpt.Abbr
        End If

        LogService._logger.LogInformation($"{NameOf(BatchFindReplaceOptSet)}.{NameOf(AutoCode_Click)} END")
    End Sub

    ''' <summary>
    ''' Works like AutoCode_Click but builds the name texts, using a ", " prefix and the option's
    ''' Name.
    ''' </summary>
    Private Sub AutoName_Click(sender As Object, e As RoutedEventArgs)
        LogService._logger.LogInformation($"{NameOf(BatchFindReplaceOptSet)}.{NameOf(AutoName_Click)} START")

        If SelFindOpt IsNot Nothing Then
            If AutoName = True Then FindNameTxt = ", " & SelFindOpt.Name
        End If

        If SelReplaceOpt IsNot Nothing Then
            If AutoName = True Then ReplaceNameTxt = ", " & SelReplaceOpt.Name
        End If
        LogService._logger.LogInformation($"{NameOf(BatchFindReplaceOptSet)}.{NameOf(AutoName_Click)} END")
    End Sub

    ''' <summary>
    ''' Both sides are refreshed whichever combo box closed, so the unchanged side is simply rebuilt
    ''' from its current selection.
    ''' </summary>
    Private Sub ComboBox_DropDownClosed(sender As Object, e As System.EventArgs)
        LogService._logger.LogInformation($"{NameOf(BatchFindReplaceOptSet)}.{NameOf(ComboBox_DropDownClosed)} START")

        AutoCode_Click(Nothing, Nothing)
        AutoName_Click(Nothing, Nothing)

        LogService._logger.LogInformation($"{NameOf(BatchFindReplaceOptSet)}.{NameOf(ComboBox_DropDownClosed)} END")
    End Sub

    ''' <summary>
    ''' Each read returns a new RelayCommand, so every binding gets its own instance.
    ''' </summary>
    Public ReadOnly Property OkCommand() As ICommand
        Get
            Return New RelayCommand(New Action(Of Object)(AddressOf OkCommand_Execute), AddressOf OkCommand_CanExecute)
        End Get
    End Property

    ''' <summary>
    ''' No validation is done here, so OK is always enabled.
    ''' </summary>
    Private Function OkCommand_CanExecute(ByVal obj As Object) As Boolean
        Return True
    End Function

    ''' <summary>
    ''' Setting DialogResult to True makes ShowDialog return True. WPF only allows this on a window
    ''' shown with ShowDialog. The po argument is not used.
    ''' </summary>
    Private Sub OkCommand_Execute(ByVal po As PolyOpt)
        Me.DialogResult = True
        Me.Close()
    End Sub

    Public ReadOnly Property CancelCommand() As ICommand
        Get
            Return New RelayCommand(New Action(Of Object)(AddressOf CancelCommand_Execute), AddressOf CancelCommand_CanExecute)
        End Get
    End Property

    Private Function CancelCommand_CanExecute(ByVal obj As Object) As Boolean
        Return True
    End Function

    ''' <summary>
    ''' DialogResult is left unset, so ShowDialog returns False.
    ''' </summary>
    Private Sub CancelCommand_Execute(ByVal po As PolyOpt)
        Me.Close()
    End Sub

    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Both toggles start on, so the first drop-down close fills the texts from the selections.
        AutoCode = True
        AutoName = True

        Me.DataContext = Me

    End Sub

End Class
End Namespace
