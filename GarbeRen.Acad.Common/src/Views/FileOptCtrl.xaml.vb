' Edits one FileOptCond inside an EditFileOpt window. The rule builder command takes lspecFile
' from that hosting window. It opens a RuleBuilder preloaded with the condition's current rule
' through AutoCAD's modal window call. The condition's rule is written back only when the builder
' returns True.
Imports System.Windows
Imports System.Windows.Input
Imports GarbeRen.Acad.Common.Helpers
Imports GarbeRen.Common
Imports GarbeRen.Common.Views
Imports GarbeRen.Logging
Imports acApp = Autodesk.AutoCAD.ApplicationServices.Core.Application

Namespace Views
Public Class FileOptCtrl
    Private Sub tbRule_LostFocus(ByVal sender As Object, ByVal e As RoutedEventArgs)
        LogService._logger.LogInformation(String.Format("{0}.{1} START", "FileOptCtrl", "tbRule_LostFocus"))

        Try
            ' If the DataContext is of another type, the cast throws; the exception is logged as a
            ' warning instead of being propagated.
            Dim tmp As GarbeRen.Common.Models.FileOptCond = Me.DataContext
        Catch ex As Exception
            LogService._logger.LogWarning($"Error Details: {ex.Message} | StackTrace: {ex.StackTrace}")
        End Try

        LogService._logger.LogInformation(String.Format("{0}.{1} END", "FileOptCtrl", "tbRule_LostFocus"))
    End Sub

    Public ReadOnly Property RuleBuilderCommand() As ICommand
        Get
            Return New RelayCommand(AddressOf RuleBuilderCommand_Execute, AddressOf RuleBuilderCommand_CanExecute)
        End Get
    End Property

    Private Function RuleBuilderCommand_CanExecute(ByVal obj As Object) As Boolean
        Return True
    End Function

    Private Sub RuleBuilderCommand_Execute(ByVal foc As GarbeRen.Common.Models.FileOptCond)
        LogService._logger.LogInformation(String.Format("{0}.{1} START", "FileOptCtrl", "RuleBuilderCommand_Execute"))
        ' This requires the control to be hosted in an EditFileOpt window, because TryCast yields
        ' Nothing for any other window.
        Dim lspecFile As String = (TryCast(Window.GetWindow(Me), EditFileOpt)).lspecFile
        Dim ruleBuild As New RuleBuilder(lspecFile)
        ' Loading the existing rule text lets the builder open on the current rule instead of an
        ' empty one.
        ruleBuild.Rule = New GarbeRen.Common.Models.OptRule(lspecFile, foc.Rule)
        ' The rule builder is offered every option group from the default garberen XML.
        ruleBuild.OptGroups = GarbeRenXml.GetOptGroups(GarbeRenDefaults.GetGarbeRenXML, Nothing, Nothing, True)

        ' The result is a nullable Boolean; in the If below, Nothing counts as False, so a closed
        ' or cancelled builder leaves foc.Rule unchanged.
        Dim res As Boolean? = acApp.ShowModalWindow(ruleBuild)
        If res Then
            foc.Rule = ruleBuild.Rule.GetRuleString
        End If
        LogService._logger.LogInformation(String.Format("{0}.{1} END", "FileOptCtrl", "RuleBuilderCommand_Execute"))
    End Sub

    Public Sub New()
        InitializeComponent()
    End Sub

End Class
End Namespace
