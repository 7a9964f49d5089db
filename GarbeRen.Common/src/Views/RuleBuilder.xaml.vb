Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Collections.ObjectModel
Imports GarbeRen.Common.Models

Namespace Views
    ''' <summary>
    ''' Edits an option rule as text: option codes (double-click one in the tree), AND, OR, NOT,
    ''' parentheses and ALWAYS. OK keeps the dialog open while OptRule.ValidRule reports a part.
    ''' Callers set Rule and OptGroups, show the dialog and read Rule back.
    ''' </summary>
    Partial Public Class RuleBuilder
        Inherits Window

        Private ReadOnly lspecFile As String

        Public Property Rule As OptRule

        Public Shared ReadOnly OptGroupsProperty As DependencyProperty = DependencyProperty.Register("OptGroups", GetType(ObservableCollection(Of OptGroup)), GetType(RuleBuilder))
        Public Property OptGroups As ObservableCollection(Of OptGroup)
            Get
                Return GetValue(OptGroupsProperty)
            End Get
            Set(value As ObservableCollection(Of OptGroup))
                SetValue(OptGroupsProperty, value)
            End Set
        End Property

        Public Sub New(_lspecFile As String)
            InitializeComponent()
            lspecFile = _lspecFile
        End Sub

        Private Sub Window_Loaded(sender As Object, e As RoutedEventArgs)
            If Rule IsNot Nothing Then tbRule.Text = Rule.GetRuleString()
        End Sub

        Private Sub Append(token As String)
            tbRule.Text = (tbRule.Text.TrimEnd() & " " & token).Trim()
        End Sub

        Private Sub Token_Click(sender As Object, e As RoutedEventArgs)
            Append(CStr(DirectCast(sender, FrameworkElement).Tag))
        End Sub

        Private Sub Clear_Click(sender As Object, e As RoutedEventArgs)
            tbRule.Text = ""
        End Sub

        Private Sub tvOptions_MouseDoubleClick(sender As Object, e As MouseButtonEventArgs)
            Dim os = TryCast(tvOptions.SelectedItem, OptSel)
            If os IsNot Nothing Then Append(os.Code)
        End Sub

        Private Sub Ok_Click(sender As Object, e As RoutedEventArgs)
            Dim newRule = New OptRule(lspecFile, tbRule.Text.Trim())
            Dim badPart = newRule.ValidRule(lspecFile)
            If badPart IsNot Nothing Then
                tbError.Text = "The rule is not valid at '" & badPart.DisplayText & "'."
                Return
            End If
            Rule = newRule
            DialogResult = True
        End Sub
    End Class
End Namespace
