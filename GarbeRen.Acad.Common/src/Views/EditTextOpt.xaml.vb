' Lets the user edit the list of conditions of one TextOpt in a dialog that binds to its own
' properties and commands. Add appends a condition and selects it, and Delete removes the
' condition passed to it. OK is enabled only while every condition passes validation, and that
' check also fills ErrorMessage. OK then rewrites each rule and closes with DialogResult True,
' while Cancel just closes. lspecFile must be set before the dialog is shown, because each rule is
' parsed and checked against it.
Imports System.Windows
Imports System.Windows.Input
Imports GarbeRen.Acad.Common.Helpers
Imports GarbeRen.Acad.Common.Models
Imports GarbeRen.Acad.Common.ViewModel
Imports GarbeRen.Common
Imports GarbeRen.Common.Models
Imports GarbeRen.Common.Views
Imports GarbeRen.Logging

Namespace Views
Public Class EditTextOpt
    ''' <summary>
    ''' Passed to every OptRule built here, both for validation and for rewriting the rule text on
    ''' OK.
    ''' </summary>
    Public lspecFile As String
    Public Shared ReadOnly ErrorMessageProperty As DependencyProperty = DependencyProperty.Register("ErrorMessage", GetType(String), GetType(EditTextOpt))
    Public Shared ReadOnly SelEntCountProperty As DependencyProperty = DependencyProperty.Register("SelEntCount", GetType(Integer), GetType(EditTextOpt))
    ''' <summary>
    ''' Starts as the empty TextOpt created in the constructor; a caller may assign another before
    ''' showing the window.
    ''' </summary>
    Public Shared ReadOnly EditOptProperty As DependencyProperty = DependencyProperty.Register("EditOpt", GetType(TextOpt), GetType(EditTextOpt))
    Public Property ErrorMessage As String
        Get
            Return Me.GetValue(ErrorMessageProperty)
        End Get
        Set(ByVal value As String)
            Me.SetValue(ErrorMessageProperty, value)
        End Set
    End Property
    Public Property SelEntCount As Integer
        Get
            Return Me.GetValue(SelEntCountProperty)
        End Get
        Set(ByVal value As Integer)
            Me.SetValue(SelEntCountProperty, value)
        End Set
    End Property

    Public Property EditOpt As TextOpt
        Get
            Return Me.GetValue(EditOptProperty)
        End Get
        Set(ByVal value As TextOpt)
            Me.SetValue(EditOptProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Each read builds a new RelayCommand, so bindings that read the property again get a fresh
    ''' command object.
    ''' </summary>
    Public ReadOnly Property AddCondCommand() As ICommand
        Get
            Return New RelayCommand(AddressOf AddCondCommand_Execute, AddressOf AddCondCommand_CanExecute)
        End Get
    End Property

    Private Function AddCondCommand_CanExecute(ByVal obj As Object) As Boolean
        Return True
    End Function

    Private Sub AddCondCommand_Execute()
        LogService._logger.LogInformation(String.Format("{0}.{1} START", "EditTextOpt", "AddCondCommand_Execute"))
        ' The new condition receives EditOpt as its constructor argument and is then made the
        ' selected condition, so the editor shows it at once.
        Dim newCond As New TextOptCond(EditOpt)
        EditOpt.Conditions.Add(newCond)
        EditOpt.SelCond = newCond
        LogService._logger.LogInformation(String.Format("{0}.{1} END", "EditTextOpt", "AddCondCommand_Execute"))
    End Sub

    Public ReadOnly Property DelCondCommand() As ICommand
        Get
            Return New RelayCommand(AddressOf DelCondCommand_Execute, AddressOf DelCondCommand_CanExecute)
        End Get
    End Property

    Private Function DelCondCommand_CanExecute(ByVal obj As Object) As Boolean
        ' Delete is enabled only while at least one condition exists; the condition passed to
        ' Execute is not checked here.
        If EditOpt.Conditions.Count > 0 Then Return True
        Return False
    End Function

    Private Sub DelCondCommand_Execute(ByVal cond As TextOptCond)
        LogService._logger.LogInformation(String.Format("{0}.{1} START", "EditTextOpt", "DelCondCommand_Execute"))
        EditOpt.Conditions.Remove(cond)
        LogService._logger.LogInformation(String.Format("{0}.{1} END", "EditTextOpt", "DelCondCommand_Execute"))
    End Sub

    Public ReadOnly Property OkCommand() As ICommand
        Get
            Return New RelayCommand(AddressOf OkCommand_Execute, AddressOf OkCommand_CanExecute)
        End Get
    End Property

    ''' <summary>
    ''' Conditions are checked in list order, and the first failing check sets ErrorMessage and
    ''' disables OK. Because WPF calls this again whenever it re-queries the command, the message
    ''' follows the current state. With no conditions, the message is cleared and OK is enabled.
    ''' </summary>
    Private Function OkCommand_CanExecute() As Boolean
        For Each tpocLst As TextOptCond In EditOpt.Conditions
            If String.IsNullOrEmpty(tpocLst.Rule) Then
                ErrorMessage = "'Rule' cannot be empty."
                Return False
            End If

            ' ValidRule returns the RulePart where parsing failed, or Nothing when the whole rule
            ' is valid.
            Dim docRule As New OptRule(lspecFile, tpocLst.Rule)
            Dim rpError As RulePart = docRule.ValidRule(lspecFile)
            If rpError IsNot Nothing Then
                ErrorMessage = "Rule error near ' " & rpError.DisplayText & " '"
                Return False
            End If
            ' A condition must change the text in some way. For example, Prefix "", Suffix "" and
            ' ReplaceText False is rejected, but a Prefix alone is enough.
            If String.IsNullOrEmpty(tpocLst.Prefix) AndAlso
               String.IsNullOrEmpty(tpocLst.Suffix) AndAlso
               tpocLst.ReplaceText = False Then
                ErrorMessage = "Please specify optional text."
                Return False
            End If
        Next
        ErrorMessage = ""
        Return True
    End Function
    Private Sub OkCommand_Execute()
        LogService._logger.LogInformation(String.Format("{0}.{1} START", "EditTextOpt", "OkCommand_Execute"))
        ' Each stored rule is replaced with the string OptRule regenerates from its parse, so
        ' saved rules take the form GetRuleString produces.
        For Each tpocLst As TextOptCond In EditOpt.Conditions
            Dim docRule As New OptRule(lspecFile, tpocLst.Rule)
            tpocLst.Rule = docRule.GetRuleString()
        Next
        DialogResult = True
        Me.Close()
        LogService._logger.LogInformation(String.Format("{0}.{1} END", "EditTextOpt", "OkCommand_Execute"))
    End Sub

    Public ReadOnly Property CancelCommand() As ICommand
        Get
            Return New RelayCommand(AddressOf CancelCommand_Execute, AddressOf CancelCommand_CanExecute)
        End Get
    End Property
    Private Function CancelCommand_CanExecute() As Boolean
        Return True
    End Function

    ''' <summary>
    ''' DialogResult is left unset, so a caller using ShowDialog receives False.
    ''' </summary>
    Private Sub CancelCommand_Execute()
        Me.Close()
    End Sub

    Public Sub New()
        InitializeComponent()
        EditOpt = New TextOpt(Nothing)
        ' With the window as its own DataContext, the XAML binds directly to EditOpt, ErrorMessage
        ' and the commands above.
        DataContext = Me
    End Sub
End Class
End Namespace
