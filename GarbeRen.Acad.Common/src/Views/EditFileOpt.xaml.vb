' WPF dialog for editing a FileOpt: the file it applies to, a main rule, and a list of conditions
' that each pair a 'Rename If' rule with an optional file name. The window is its own DataContext,
' so the XAML binds directly to Files, FileOpt, SelCond, ErrorMessage and the command properties.
' Rule text is edited in a modal RuleBuilder and parsed and validated by OptRule against the spec
' file in lspecFile. On OK the rule text is rewritten to OptRule's string form before the dialog
' closes with DialogResult True.
Imports System.ComponentModel
Imports System.Collections.ObjectModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports Autodesk.AutoCAD.ApplicationServices.Core
Imports GarbeRen.Acad.Common.Models
Imports GarbeRen.Common.Models
Imports GarbeRen.Common.Views
Imports GarbeRen.Logging


Namespace Views
    Public Class EditFileOpt
        Inherits System.Windows.Window


#Region "DEPENDENCY PROPERTIES"
        Public Shared ReadOnly ErrorMessageProperty As DependencyProperty =
              DependencyProperty.Register("ErrorMessage", GetType(String), GetType(EditFileOpt))
        Public Property ErrorMessage() As String
            Get
                Return GetValue(ErrorMessageProperty)
            End Get
            Set(ByVal Value As String)
                SetValue(ErrorMessageProperty, Value)
            End Set
        End Property

        Public Shared ReadOnly FilesProperty As DependencyProperty =
            DependencyProperty.Register("Files", GetType(ObservableCollection(Of GarbeRen.Common.Models.FileModel)), GetType(EditFileOpt))
        Public Property Files() As ObservableCollection(Of GarbeRen.Common.Models.FileModel)
            Get
                Return GetValue(FilesProperty)
            End Get
            Set(ByVal Value As ObservableCollection(Of GarbeRen.Common.Models.FileModel))
                SetValue(FilesProperty, Value)
            End Set
        End Property

        Public Shared ReadOnly FileOptProperty As DependencyProperty =
            DependencyProperty.Register("FileOpt", GetType(FileOpt), GetType(EditFileOpt))
        Public Property FileOpt() As FileOpt
            Get
                Return GetValue(FileOptProperty)
            End Get
            Set(ByVal Value As FileOpt)
                SetValue(FileOptProperty, Value)
            End Set
        End Property

        ''' <summary>
        ''' AddCondCommand points this at each newly added condition.
        ''' </summary>
        Public Shared ReadOnly SelCondProperty As DependencyProperty =
            DependencyProperty.Register("SelCond", GetType(FileOptCond), GetType(EditFileOpt))
        Public Property SelCond() As FileOptCond
            Get
                Return GetValue(SelCondProperty)
            End Get
            Set(ByVal Value As FileOptCond)
                SetValue(SelCondProperty, Value)
            End Set
        End Property

#End Region
        ''' <summary>
        ''' This spec file path is passed to every OptRule, RuleBuilder and GetOptGroups call here,
        ''' so it must be set before rules are built or validated.
        ''' </summary>
        Public lspecFile As String
        ''' <summary>
        ''' Opens a modal RuleBuilder preloaded with rl parsed as an OptRule and with the option
        ''' groups read from lspecFile. It returns the builder's rule string if the user accepts,
        ''' and rl unchanged otherwise, so cancelling never clears an existing rule.
        ''' </summary>
        Private Function BuildRule(rl As String) As String
            'Show RuleBuilder
            Dim rb As New RuleBuilder(lspecFile)
            rb.Rule = New OptRule(Me.lspecFile, rl)
            rb.OptGroups = GarbeRen.Common.GarbeRenXml.GetOptGroups(Me.lspecFile,,, True)
            ' ShowModalWindow returns a nullable Boolean; both Nothing and False take the Else
            ' branch.
            If Autodesk.AutoCAD.ApplicationServices.Core.Application.ShowModalWindow(rb) Then
                Return rb.Rule.GetRuleString

            Else
                Return rl

            End If

        End Function
        Private Sub RuleBuilder_Click(sender As Object, e As RoutedEventArgs)
            LogService._logger.LogInformation($"{ NameOf(EditFileOpt)}.{ NameOf(RuleBuilder_Click)} START")
            FileOpt.Rule = BuildRule(FileOpt.Rule)
            LogService._logger.LogInformation($"{ NameOf(EditFileOpt)}.{ NameOf(RuleBuilder_Click)} END")

        End Sub
        Public ReadOnly Property AddCondCommand As ICommand
            Get
                Return New GarbeRen.Acad.Common.Helpers.RelayCommand(AddressOf AddCondCommand_Execute, AddressOf AddCondCommand_CanExecute)
            End Get
        End Property

        Private Function AddCondCommand_CanExecute(obj As Object) As Boolean

            Return True
        End Function

        ''' <summary>
        ''' A new condition starts with an empty rule and name. The OK check skips conditions where
        ''' both are empty, so an unused added row blocks OK only when it is the first condition and
        ''' the main rule is empty.
        ''' </summary>
        Private Sub AddCondCommand_Execute()
            LogService._logger.LogInformation($"{ NameOf(EditFileOpt)}.{ NameOf(AddCondCommand_Execute)} START")
            'add a condition
            Dim cond As New FileOptCond(FileOpt, "", "")
            FileOpt.Conditions.Add(cond)
            SelCond = cond
            LogService._logger.LogInformation($"{ NameOf(EditFileOpt)}.{ NameOf(AddCondCommand_Execute)} END")
        End Sub

        Public ReadOnly Property DelCondCommand As ICommand
            Get
                Return New GarbeRen.Acad.Common.Helpers.RelayCommand(AddressOf DelCondCommand_Execute, AddressOf DelCondCommand_CanExecute)
            End Get
        End Property

        ''' <summary>
        ''' Delete is enabled only while at least one condition exists; the condition to remove
        ''' arrives as the command parameter.
        ''' </summary>
        Private Function DelCondCommand_CanExecute(obj As Object) As Boolean
            If FileOpt.Conditions.Count > 0 Then
                Return True
            Else
                Return False
            End If

        End Function

        Private Sub DelCondCommand_Execute(foc As FileOptCond)
            LogService._logger.LogInformation($"{ NameOf(EditFileOpt)}.{ NameOf(DelCondCommand_Execute)} START")
            FileOpt.Conditions.Remove(foc)
            LogService._logger.LogInformation($"{ NameOf(EditFileOpt)}.{ NameOf(DelCondCommand_Execute)} END")
        End Sub

        Public ReadOnly Property OkCommand As ICommand
            Get
                Return New GarbeRen.Acad.Common.Helpers.RelayCommand(AddressOf OkCommand_Execute, AddressOf OkCommand_CanExecute)
            End Get
        End Property

        ''' <summary>
        ''' Validation runs in a fixed order and stops at the first failure, leaving its message in
        ''' ErrorMessage. First a file must be chosen. With no main rule, the first condition must
        ''' carry both a rule and a name. Then the main rule must parse, and each partly filled
        ''' condition needs a valid rule and a name.
        ''' </summary>
        Private Function OkCommand_CanExecute() As Boolean
            If FileOpt.FileModel Is Nothing Then
                ErrorMessage = "Please select a file."
                Return False
            End If
            If String.IsNullOrEmpty(FileOpt.Rule) Then
                ' OrElse short-circuits, so Conditions(0) is read only when at least one condition
                ' exists. For example, an empty main rule with one condition whose rule is set but
                ' whose name is empty gives "Please specify File Option instruction."
                If (FileOpt.Conditions.Count < 1 OrElse String.IsNullOrEmpty(FileOpt.Conditions(0).Rule)) OrElse
                    String.IsNullOrEmpty(FileOpt.Conditions(0).Name) Then
                    ErrorMessage = "Please specify File Option instruction."
                    Return False

                End If
            End If

            'validate rules
            Dim orf As New OptRule(lspecFile, FileOpt.Rule)
            ' A non-Nothing RulePart marks where the rule failed, and its DisplayText is quoted in
            ' the message.
            Dim ps As RulePart = orf.ValidRule(Me.lspecFile)
            If Not ps Is Nothing Then
                ErrorMessage = "Rule error near ' " & ps.DisplayText & " '"
                Return False
            End If

            For Each fc In FileOpt.Conditions
                ' Conditions with both rule and name empty are ignored; any other condition must
                ' be complete. For example, name "A" with an empty rule gives "Please specify
                ' 'Rename If' rule."
                If Not String.IsNullOrEmpty(fc.Rule) OrElse Not String.IsNullOrEmpty(fc.Name) Then
                    If String.IsNullOrEmpty(fc.Rule) Then
                        ErrorMessage = "Please specify 'Rename If' rule."
                        Return False
                    End If
                    Dim rf As New OptRule(lspecFile, fc.Rule)
                    Dim psr As RulePart = rf.ValidRule(Me.lspecFile)
                    If Not psr Is Nothing Then
                        ErrorMessage = "Rule error near ' " & psr.DisplayText & " '"
                        Return False
                    End If
                    If String.IsNullOrEmpty(fc.Name) Then
                        ErrorMessage = "Please specify optional file name."
                        Return False
                    End If
                End If
            Next

            ' The message is cleared only when every check passes, so a stale message disappears
            ' once the input is fixed.
            ErrorMessage = ""
            Return True
        End Function

        Private Sub OkCommand_Execute()
            LogService._logger.LogInformation($"{ NameOf(EditFileOpt)}.{ NameOf(OkCommand_Execute)} START")
            'Sets the DialogResult to true
            'build rule text
            Dim rl As New OptRule(lspecFile, FileOpt.Rule)
            FileOpt.Rule = rl.GetRuleString

            For Each c In FileOpt.Conditions
                Dim cl As New OptRule(lspecFile, c.Rule)
                c.Rule = cl.GetRuleString

            Next
            Me.DialogResult = True
            Me.Close()
            LogService._logger.LogInformation($"{ NameOf(EditFileOpt)}.{ NameOf(OkCommand_Execute)} END")
        End Sub

        Public ReadOnly Property CancelCommand As ICommand
            Get
                Return New GarbeRen.Acad.Common.Helpers.RelayCommand(AddressOf CancelCommand_Execute, AddressOf CancelCommand_CanExecute)
            End Get
        End Property

        Private Function CancelCommand_CanExecute() As Boolean

            Return True
        End Function

        ''' <summary>
        ''' Closes without setting DialogResult, so ShowDialog returns False; nothing here reverts
        ''' changes made to FileOpt.
        ''' </summary>
        Private Sub CancelCommand_Execute()
            Me.Close()
        End Sub

        Public Sub New()

            ' This call is required by the designer.
            InitializeComponent()

            ' Add any initialization after the InitializeComponent() call.
            Files = New ObservableCollection(Of GarbeRen.Common.Models.FileModel)
            ' Files starts empty and FileOpt starts as a FileOpt built from Nothing, so bindings
            ' and the OK check have objects to read until these are replaced.
            FileOpt = New FileOpt(Nothing)
            Me.DataContext = Me
        End Sub

    End Class
End Namespace
