' Lets the user edit a TextOptCond bound as the DataContext. Turning on replace-text pre-fills the
' condition's Text, but only when every entity in its TextOpt carries the same text. The rule
' builder command opens a RuleBuilder dialog with the spec file of the enclosing EditTextOpt
' window, and it writes the rule string back only when the dialog is accepted.
Option Explicit On
Option Infer On

Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports Autodesk.AutoCAD.DatabaseServices
Imports GarbeRen.Acad.Common.Helpers
Imports GarbeRen.Acad.Common.Models
Imports GarbeRen.Common
Imports GarbeRen.Common.Models
Imports GarbeRen.Common.Views
Imports GarbeRen.Logging

Namespace Views

Public Class TextOptCtrl
    Inherits UserControl

    ''' <summary>
    ''' The text is seeded only when Text is still empty, so text the user already typed is kept;
    ''' turning replace-text off always clears Text.
    ''' </summary>
    Private Sub ReplaceText_Checked(sender As Object, e As RoutedEventArgs)
        If DataContext Is Nothing Then Return
        Dim cond As TextOptCond = DataContext
        If cond.ReplaceText = True Then
            'replace text checked
            'check if this is the first time activating
            If String.IsNullOrEmpty(cond.Text) = True Then
                'must populate with text from text
                Dim ent As Entity = cond.TextOpt.Ents(0)
                Dim strSample As String = ""
                ' DBText gives TextString, MText gives Contents, and an MLeader gives the Contents
                ' of its MText; any other entity counts as an empty string.
                If TypeOf (ent) Is DBText Then
                    strSample = CType(ent, DBText).TextString
                ElseIf TypeOf (ent) Is MText Then
                    strSample = CType(ent, MText).Contents
                ElseIf TypeOf (ent) Is MLeader Then
                    strSample = CType(ent, MLeader).MText.Contents
                Else
                    strSample = ""
                End If
                'make sure that all text is same and only then apply
                For Each textEnt As Entity In cond.TextOpt.Ents
                    Dim strTextEnt As String = ""
                    If TypeOf (textEnt) Is DBText Then
                        strTextEnt = CType(textEnt, DBText).TextString
                    ElseIf TypeOf (textEnt) Is MText Then
                        strTextEnt = CType(textEnt, MText).Contents
                    ElseIf TypeOf (textEnt) Is MLeader Then
                        strTextEnt = CType(textEnt, MLeader).MText.Contents
                    Else
                        strTextEnt = ""
                    End If
                    If strTextEnt <> strSample Then
                        cond.Text = ""
                        Return
                    End If
                Next
                cond.Text = strSample
            End If
        Else
            cond.Text = ""
        End If
    End Sub


    Public ReadOnly Property RuleBuilderCommand() As ICommand
        Get
            Return New RelayCommand(AddressOf RuleBuilderCommand_Execute, AddressOf RuleBuilderCommand_CanExecute)
        End Get
    End Property

    ''' <summary>
    ''' The parameter is ignored, so the command is always enabled.
    ''' </summary>
    Private Function RuleBuilderCommand_CanExecute(obj As Object) As Boolean
        Return True
    End Function

    Private Sub RuleBuilderCommand_Execute(cond As TextOptCond)
        Dim methodName As String = NameOf(RuleBuilderCommand_Execute)
        LogService._logger.LogInformation($"{NameOf(TextOptCtrl)}.{methodName} START", Nothing)
        ' The spec file path comes from the EditTextOpt window that hosts this control.
        Dim lspecFile As String = (TryCast(Window.GetWindow(Me), EditTextOpt)).lspecFile
        Dim exp As New RuleBuilder(lspecFile)
        ' The dialog starts from the condition's current rule and the option groups read from the
        ' same spec file.
        exp.Rule = New OptRule(lspecFile, cond.Rule)
        exp.OptGroups = GarbeRenXml.GetOptGroups(lspecFile, Nothing, Nothing, True)
        Dim res As Boolean? = exp.ShowDialog()
        ' ShowDialog returns Nothing or False when the dialog is cancelled, and then the rule is
        ' left as it was.
        If res = True Then
            cond.Rule = exp.Rule.GetRuleString()
        End If
        ' Focus goes back to the rule text box after the dialog closes.
        tbRule.Focus()
        LogService._logger.LogInformation($"{NameOf(TextOptCtrl)}.{methodName} END", Nothing)
    End Sub

    Public Sub New()
        InitializeComponent()
    End Sub

End Class

End Namespace
