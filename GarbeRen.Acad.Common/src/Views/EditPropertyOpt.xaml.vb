' Dialog code-behind for editing the conditions of one PropertyOpt. The window is its own data
' source, and the user can add or remove conditions. It accepts only when every condition
' validates. Validation runs inside the OK command's CanExecute, which writes the first problem it
' finds to ErrorMessage for the view to show. On OK, each condition's rule is re-parsed through
' OptRule and rewritten in that class's generated form before DialogResult is set. Every OptRule
' is built against lspecFile, so the caller must assign it before the commands run.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports GarbeRen.Acad.Common.Models
Imports GarbeRen.Common
Imports GarbeRen.Common.BlockSpec
Imports GarbeRen.Common.Models
Imports GarbeRen.Common.Solve
Imports GarbeRen.Logging
Imports Microsoft.Extensions.Configuration
Namespace Views
Public Class EditPropertyOpt

    ''' <summary>
    ''' Spec file path passed to every OptRule built here; the constructor leaves it unset, so the
    ''' caller must assign it.
    ''' </summary>
    Public lspecFile As String
    ''' <summary>
    ''' Holds the current validation message: OkCommand_CanExecute sets it to the first failure, or
    ''' to an empty string when all conditions pass.
    ''' </summary>
    Public Shared ReadOnly ErrorMessageProperty As DependencyProperty = DependencyProperty.Register("ErrorMessage", GetType(String), GetType(EditPropertyOpt))
    Public Property ErrorMessage As String
        Get
            Return GetValue(ErrorMessageProperty)
        End Get
        Set(value As String)
            SetValue(ErrorMessageProperty, value)
        End Set
    End Property
    Public Shared ReadOnly PropertyOptProperty As DependencyProperty = DependencyProperty.Register("PropertyOpt", GetType(PropertyOpt), GetType(EditPropertyOpt))
    Public Property PropertyOpt As PropertyOpt
        Get
            Return GetValue(PropertyOptProperty)
        End Get
        Set(value As PropertyOpt)
            SetValue(PropertyOptProperty, value)
        End Set
    End Property
    ''' <summary>
    ''' The selected condition; AddCondCommand_Execute points it at each newly added condition.
    ''' </summary>
    Public Shared ReadOnly SelCondProperty As DependencyProperty = DependencyProperty.Register("SelCond", GetType(PropertyOptCond), GetType(EditPropertyOpt))
    Public Property SelCond As PropertyOptCond
        Get
            Return GetValue(SelCondProperty)
        End Get
        Set(value As PropertyOptCond)
            SetValue(SelCondProperty, value)
        End Set
    End Property
    Public Shared ReadOnly SelEntCountProperty As DependencyProperty = DependencyProperty.Register("SelEntCount", GetType(Integer), GetType(EditPropertyOpt))
    Public Property SelEntCount As Integer
        Get
            Return GetValue(SelEntCountProperty)
        End Get
        Set(value As Integer)
            SetValue(SelEntCountProperty, value)
        End Set
    End Property
    Public ReadOnly Property AddCondCommand As ICommand
        Get
            Return New Helpers.RelayCommand(AddressOf AddCondCommand_Execute, AddressOf AddCondCommand_CanExecute)
        End Get
    End Property
    Private Function AddCondCommand_CanExecute(obj As Object) As Boolean
        Return True
    End Function
    ''' <summary>
    ''' Adds a condition with an empty rule and selects it; until the rule is filled in, OK stays
    ''' disabled with "'Rule' cannot be empty."
    ''' </summary>
    Private Sub AddCondCommand_Execute()
        LogService._logger.LogInformation($"{NameOf(EditPropertyOpt)}.{NameOf(AddCondCommand_Execute)} START")
        Dim poc As New PropertyOptCond(PropertyOpt, "")
        PropertyOpt.Conditions.Add(poc)
        SelCond = poc
        LogService._logger.LogInformation($"{NameOf(EditPropertyOpt)}.{NameOf(AddCondCommand_Execute)} END")
    End Sub
    Public ReadOnly Property DelCondCommand As ICommand
        Get
            Return New Helpers.RelayCommand(AddressOf DelCondCommand_Execute, AddressOf DelCondCommand_CanExecute)
        End Get
    End Property
    Private Function DelCondCommand_CanExecute(obj As Object) As Boolean
        If PropertyOpt.Conditions.Count > 0 Then Return True
        Return False
    End Function
    ''' <summary>
    ''' Removes the given condition from the list; SelCond is not changed here.
    ''' </summary>
    Private Sub DelCondCommand_Execute(poc As PropertyOptCond)
        LogService._logger.LogInformation($"{NameOf(EditPropertyOpt)}.{NameOf(DelCondCommand_Execute)} START")
        PropertyOpt.Conditions.Remove(poc)
        LogService._logger.LogInformation($"{NameOf(EditPropertyOpt)}.{NameOf(DelCondCommand_Execute)} END")
    End Sub

    Public ReadOnly Property OkCommand As ICommand
        Get
            Return New Helpers.RelayCommand(AddressOf OkCommand_Execute, AddressOf OkCommand_CanExecute)
        End Get
    End Property
    ''' <summary>
    ''' Walks the conditions in list order and returns at the first failure, so only one message
    ''' shows at a time. For each condition the checks run in this order: rule present, rule valid,
    ''' property chosen, then a value of the property's kind. An empty list passes and clears
    ''' ErrorMessage.
    ''' </summary>
    Private Function OkCommand_CanExecute() As Boolean
        For Each poc In PropertyOpt.Conditions
            If String.IsNullOrEmpty(poc.Rule) Then
                ErrorMessage = "'Rule' cannot be empty."
                Return False
            End If
            ' The rule is parsed against lspecFile. ValidRule returns Nothing when the rule is
            ' valid; otherwise it returns the part near the error, whose DisplayText goes into the
            ' message.
            Dim rule = New OptRule(lspecFile, poc.Rule)
            Dim ruleError = rule.ValidRule(lspecFile)
            If ruleError IsNot Nothing Then
                ErrorMessage = "Rule error near ' " & ruleError.DisplayText & " '"
                Return False
            End If
            If poc.SelProperty Is Nothing Then
                ErrorMessage = "Property must be selected for all conditions."
                Return False
            End If
            ' Object-id and color properties are checked through their typed values; every other
            ' property is checked as text in OptValue.
            If poc.SelProperty.IsObjectId Then
                If poc.OptValueAsObjectIdModel Is Nothing Then
                    ErrorMessage = "Specify optional value for " & poc.SelProperty.Name & "."
                    Return False
                End If
            ElseIf poc.SelProperty.IsColor Then
                If poc.OptValueAsColor Is Nothing Then
                    ErrorMessage = "Specify optional value for " & poc.SelProperty.Name & "."
                    Return False
                End If
            Else
                If poc.OptValue Is Nothing OrElse String.IsNullOrEmpty(poc.OptValue) Then
                    ErrorMessage = "Specify optional value for " & poc.SelProperty.Name & "."
                    Return False
                End If
                ' A lone "@" counts as no value, because "@" only prefixes a relative value.
                If poc.OptValue IsNot Nothing AndAlso poc.OptValue.Length = 1 AndAlso poc.OptValue.Substring(0) = "@" Then
                    ErrorMessage = "Specify optional value for " & poc.SelProperty.Name & "."
                    Return False
                End If
                ' Any "@" after the first character is rejected. "@5" passes, while "5@" and "@5@"
                ' fail because Substring(1) still contains "@".
                If poc.OptValue IsNot Nothing AndAlso poc.OptValue.Length > 1 Then
                    If poc.OptValue.Substring(1).Contains("@") Then
                        ErrorMessage = "@ may only be used as first charecter in relative value."
                        Return False
                    End If
                End If
            End If
        Next
        ErrorMessage = ""
        Return True
    End Function
    ''' <summary>
    ''' Replaces each rule with OptRule's regenerated string, so the caller receives rules in that
    ''' form, then sets DialogResult to True before closing.
    ''' </summary>
    Private Sub OkCommand_Execute()
        LogService._logger.LogInformation($"{NameOf(EditPropertyOpt)}.{NameOf(OkCommand_Execute)} START")
        For Each poc In PropertyOpt.Conditions
            Dim rule = New OptRule(lspecFile, poc.Rule)
            poc.Rule = rule.GetRuleString
        Next
        DialogResult = True
        Close()
        LogService._logger.LogInformation($"{NameOf(EditPropertyOpt)}.{NameOf(OkCommand_Execute)} END")
    End Sub
    Public ReadOnly Property CancelCommand As ICommand
        Get
            Return New Helpers.RelayCommand(AddressOf CancelCommand_Execute, AddressOf CancelCommand_CanExecute)
        End Get
    End Property
    Private Function CancelCommand_CanExecute() As Boolean
        Return True
    End Function
    ''' <summary>
    ''' Closes without setting DialogResult, so a modal caller does not get True.
    ''' </summary>
    Private Sub CancelCommand_Execute()
        Close()
    End Sub


    ''' <summary>
    ''' An empty PropertyOpt gives bindings and commands a target until the caller assigns the real
    ''' one. DataContext is the window itself, so the XAML binds to these properties.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
        PropertyOpt = New PropertyOpt(Nothing)
        DataContext = Me
    End Sub
End Class
End Namespace
