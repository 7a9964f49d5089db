' Dialog code-behind for editing one AcadSolveRoutine held in tmpSolveRoutine, with the window as
' its own DataContext. The rule can be built in a separate RuleBuilder window. OK is enabled only
' when an action string exists and the rule validates against lspecFile. Ok then stores the rule
' in OptRule's generated form before closing with DialogResult True.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports GarbeRen.Common
Imports GarbeRen.Common.Models
Imports GarbeRen.Logging
Imports Microsoft.Extensions.Configuration
Namespace Views
Public Class EditSolveRoutine
    ''' <summary>
    ''' Spec file used for parsing, validating and building rules; the constructor leaves it unset.
    ''' </summary>
    Public lspecFile As String
    Public Shared ReadOnly ErrorMessageProperty As DependencyProperty = DependencyProperty.Register("ErrorMessage", GetType(String), GetType(EditSolveRoutine))
    Public Property ErrorMessage As String
        Get
            Return GetValue(ErrorMessageProperty)
        End Get
        Set(value As String)
            SetValue(ErrorMessageProperty, value)
        End Set
    End Property
    Public Shared ReadOnly OriginalSolveRoutineProperty As DependencyProperty = DependencyProperty.Register("OriginalSolveRoutine", GetType(AcadSolveRoutine), GetType(EditSolveRoutine))
    Public Property OriginalSolveRoutine As AcadSolveRoutine
        Get
            Return GetValue(OriginalSolveRoutineProperty)
        End Get
        Set(value As AcadSolveRoutine)
            SetValue(OriginalSolveRoutineProperty, value)
        End Set
    End Property
    ''' <summary>
    ''' The routine whose ActionString and Rule the dialog reads and rewrites.
    ''' </summary>
    Public Shared ReadOnly tmpSolveRoutineProperty As DependencyProperty = DependencyProperty.Register("tmpSolveRoutine", GetType(AcadSolveRoutine), GetType(EditSolveRoutine))
    Public Property tmpSolveRoutine As AcadSolveRoutine
        Get
            Return GetValue(tmpSolveRoutineProperty)
        End Get
        Set(value As AcadSolveRoutine)
            SetValue(tmpSolveRoutineProperty, value)
        End Set
    End Property
    ''' <summary>
    ''' The builder starts from the current rule and all option groups read from lspecFile, and is
    ''' shown through AutoCAD's modal window helper. The rule is written back only when that helper
    ''' returns True, so cancelling keeps the old rule.
    ''' </summary>
    Private Sub RuleBuilder_Click(sender As Object, e As RoutedEventArgs)
        LogService._logger.LogInformation($"{NameOf(EditSolveRoutine)}.{NameOf(RuleBuilder_Click)} START")
        Dim vw = New GarbeRen.Common.Views.RuleBuilder(lspecFile) With {
            .Rule = New OptRule(lspecFile, tmpSolveRoutine.Rule),
            .OptGroups = GarbeRenXml.GetOptGroups(lspecFile, Nothing, Nothing, True)
        }
        If Autodesk.AutoCAD.ApplicationServices.Core.Application.ShowModalWindow(vw) Then
            tmpSolveRoutine.Rule = vw.Rule.GetRuleString
        End If
        LogService._logger.LogInformation($"{NameOf(EditSolveRoutine)}.{NameOf(RuleBuilder_Click)} END")
    End Sub
    ''' <summary>
    ''' Rewrites the rule through OptRule.GetRuleString before closing, the same form
    ''' RuleBuilder_Click writes back.
    ''' </summary>
    Private Sub Ok()
        LogService._logger.LogInformation($"{NameOf(EditSolveRoutine)}.{NameOf(Ok)} START")
        Dim rule = New OptRule(lspecFile, tmpSolveRoutine.Rule)
        tmpSolveRoutine.Rule = rule.GetRuleString
        DialogResult = True
        Close()
        LogService._logger.LogInformation($"{NameOf(EditSolveRoutine)}.{NameOf(Ok)} END")
    End Sub
    Public ReadOnly Property OkCommand As ICommand
        Get
            Return New Helpers.RelayCommand(AddressOf OkCommand_Execute, AddressOf OkCommand_CanExecute)
        End Get
    End Property
    ''' <summary>
    ''' With no routine the command is disabled without changing ErrorMessage. Otherwise the first
    ''' failing check sets the message, and success clears it.
    ''' </summary>
    Private Function OkCommand_CanExecute(obj As Object) As Boolean
        If tmpSolveRoutine Is Nothing Then Return False
        If String.IsNullOrEmpty(tmpSolveRoutine.ActionString) Then
            ErrorMessage = "Action String cannot be empty."
            Return False
        End If
        Dim rule = New OptRule(lspecFile, tmpSolveRoutine.Rule)
        Dim rp = rule.ValidRule(lspecFile)
        If rp IsNot Nothing Then
            ErrorMessage = "Rule error near ' " & rp.DisplayText & " '"
            Return False
        End If
        ErrorMessage = ""
        Return True
    End Function
    Private Sub OkCommand_Execute(ByVal sel As OptSel)
        Ok()
    End Sub
    Public ReadOnly Property CancelCommand As ICommand
        Get
            Return New Helpers.RelayCommand(AddressOf CancelCommand_Execute, AddressOf CancelCommand_CanExecute)
        End Get
    End Property
    Private Function CancelCommand_CanExecute(obj As Object) As Boolean
        Return True
    End Function
    ''' <summary>
    ''' Closes without setting DialogResult, so a modal caller does not get True.
    ''' </summary>
    Private Sub CancelCommand_Execute(ByVal sel As OptSel)
        Close()
    End Sub

    ''' <summary>
    ''' DataContext is the window itself so the XAML binds to its dependency and command properties;
    ''' the caller must set tmpSolveRoutine.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
        DataContext = Me
    End Sub
End Class
End Namespace
