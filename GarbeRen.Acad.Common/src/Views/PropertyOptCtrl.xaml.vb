' Code-behind for a control bound to a PropertyOptCond. A color button opens the AutoCAD color
' dialog, seeded with the condition's color and limited to the ACI tab. A rule command opens
' RuleBuilder and writes the rule string back only on confirmation, and the current-value text box
' selects its whole text on focus.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports GarbeRen.Acad.Common.Helpers
Imports GarbeRen.Acad.Common.Models
Imports GarbeRen.Common
Imports GarbeRen.Common.Models
Imports GarbeRen.Common.Views
Imports GarbeRen.Logging

Namespace Views
Partial Public Class PropertyOptCtrl

    Private Sub tbRule_LostFocus(sender As Object, e As RoutedEventArgs)
        Try
            Dim oIp As PropertyOptCond = DirectCast(DataContext, PropertyOptCond)
        Catch ex As Exception
            LogService._logger.LogWarning($"Error Details: {ex.Message} | StackTrace: {ex.StackTrace}")
        End Try
    End Sub

    Private Sub Color_Click(sender As Object, e As RoutedEventArgs)
        LogService._logger.LogInformation($"{NameOf(PropertyOptCtrl)}.{NameOf(Color_Click)} START")

        Dim oPoc As PropertyOptCond = DirectCast(DataContext, PropertyOptCond)
        Dim objColorDlg As New Autodesk.AutoCAD.Windows.ColorDialog
        objColorDlg.Color = oPoc.OptValueAsColor
        ' Only the ACI tab is offered, so the choice is limited to indexed colors.
        objColorDlg.SetDialogTabs(Autodesk.AutoCAD.Windows.ColorDialog.ColorTabs.ACITab)
        ' Any result other than OK leaves OptValueAsColor unchanged.
        If objColorDlg.ShowDialog = Forms.DialogResult.OK Then oPoc.OptValueAsColor = objColorDlg.Color

        LogService._logger.LogInformation($"{NameOf(PropertyOptCtrl)}.{NameOf(Color_Click)} END")
    End Sub

#Region "RuleBuilder"
    Public ReadOnly Property RuleBuilderCommand As ICommand
        Get
            Return New RelayCommand(AddressOf RuleBuilderCommand_Execute, AddressOf RuleBuilderCommand_CanExecute)
        End Get
    End Property

    Private Function RuleBuilderCommand_CanExecute(obj As Object) As Boolean
        Return True
    End Function

    ''' <summary>
    ''' The lspec file comes from the hosting EditPropertyOpt window. Option groups are reloaded
    ''' from the XML on each open.
    ''' </summary>
    Private Sub RuleBuilderCommand_Execute(poc As PropertyOptCond)
        LogService._logger.LogInformation($"{NameOf(PropertyOptCtrl)}.{NameOf(RuleBuilderCommand_Execute)} START")

        Dim strFile As String = TryCast(Window.GetWindow(Me), EditPropertyOpt).lspecFile

        Dim rb As New RuleBuilder(strFile)
        rb.Rule = New OptRule(strFile, poc.Rule)
        rb.OptGroups = GarbeRenXml.GetOptGroups(GarbeRenDefaults.GetGarbeRenXML)
        ' Only a True result writes back; cancelling or closing keeps poc.Rule.
        If Autodesk.AutoCAD.ApplicationServices.Core.Application.ShowModalWindow(rb) Then
            poc.Rule = rb.Rule.GetRuleString()
        End If

        LogService._logger.LogInformation($"{NameOf(PropertyOptCtrl)}.{NameOf(RuleBuilderCommand_Execute)} END")
    End Sub
#End Region

    Private Sub CurrentValue_GotFocus(sender As Object, e As RoutedEventArgs)
        Dim tb As TextBox = DirectCast(sender, TextBox)
        ' Selecting everything on focus means typing replaces the current value instead of
        ' inserting into it.
        tb.SelectAll()
    End Sub
End Class

End Namespace
