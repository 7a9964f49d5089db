' Shows a window that checks one option rule against the user's current option selections and
' exposes the outcome as RuleResult. Tree check changes and the Mirror toggle both run the same
' recomputation, which rebuilds the selected-option list from OptGroups and solves the rule's
' string against it. The constructor stores the rule and groups, runs that recomputation once, and
' then binds the window to itself, so RuleResult already holds a value when the bindings first
' read it.
Imports System.Collections.ObjectModel
Imports System.Windows
Imports System.Windows.Controls.Primitives
Imports GarbeRen.Common.Helpers
Imports GarbeRen.Common.Models

Namespace Views
Public Class RuleTester
    Inherits Window

    Public lspecFile As String

    ''' <summary>
    ''' Rule is a dependency property so bindings in the window follow it through DataContext.
    ''' </summary>
    Public Shared ReadOnly RuleProperty As DependencyProperty = _
        DependencyProperty.Register("Rule", _
            GetType(OptRule), GetType(RuleTester))
    Public Property Rule As OptRule
        Get
            Return GetValue(RuleProperty)
        End Get
        Set(ByVal value As OptRule)
            SetValue(RuleProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' RuleResult is a dependency property so bound elements refresh each time tvOptions_Checked
    ''' assigns a new result.
    ''' </summary>
    Public Shared ReadOnly RuleResultProperty As DependencyProperty = _
        DependencyProperty.Register("RuleResult", _
            GetType(Boolean), GetType(RuleTester))
    Public Property RuleResult As Boolean
        Get
            Return GetValue(RuleResultProperty)
        End Get
        Set(ByVal value As Boolean)
            SetValue(RuleResultProperty, value)
        End Set
    End Property

    Public Shared ReadOnly OptGroupsProperty As DependencyProperty = DependencyProperty.Register("OptGroups", 
        GetType(ObservableCollection(Of OptGroup)), GetType(RuleTester))
    Public Property OptGroups As ObservableCollection(Of OptGroup)
        Get
            Return GetValue(OptGroupsProperty)
        End Get
        Set(value As ObservableCollection(Of OptGroup))
            SetValue(OptGroupsProperty, value)
        End Set
    End Property

    Public Shared ReadOnly MirrorProperty As DependencyProperty = DependencyProperty.Register("Mirror",
        GetType(Boolean), GetType(RuleTester))
    Public Property Mirror As Boolean
        Get
            Return GetValue(MirrorProperty)
        End Get
        Set(value As Boolean)
            SetValue(MirrorProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Rebuilds the option list from scratch on every call, so the result depends only on the
    ''' current selections and Mirror.
    ''' </summary>
    Private Sub tvOptions_Checked(ByVal sender As Object, ByVal e As RoutedEventArgs)
        ' Sender is Nothing when the call comes from the constructor or Mirror_Checked.
        Call EvalSelections.EvalOptions(sender, OptGroups, Mirror)

        ' Recompute Rule Result
        Dim ruleopts As New List(Of OptSel)
        For Each og As OptGroup In OptGroups
            ' Collects what each group's GetSelOpts(False) returns, in group order.
            For Each os As OptSel In og.GetSelOpts(False)
                ruleopts.Add(os)
            Next
        Next

        ' If configuration Is Mirror Then add a MIRROR model code
        If Mirror Then ruleopts.Add(New OptSel("MIRROR", "", False))

        ' Add the "ALWAYS" option for rules
        ruleopts.Add(New OptSel("ALWAYS", "", False))

        ' For example, with Mirror on and one selected option A, the rule string is solved against
        ' A, MIRROR and ALWAYS.
        RuleResult = OptionRule.SolveRule(ruleopts, Rule.GetRuleString)

    End Sub

    Private Sub Mirror_Checked(ByVal sender As Object, ByVal e As RoutedEventArgs)
        ' Toggling Mirror adds or drops the MIRROR entry, so the full recomputation runs again.
        Call tvOptions_Checked(Nothing, Nothing)
    End Sub

    ''' <summary>
    ''' Rule and OptGroups must be set before the first recomputation, which loops over OptGroups
    ''' and calls Rule.GetRuleString. A Nothing for either throws there.
    ''' </summary>
    Public Sub New(_lspecfile As String, _rule As OptRule, _groups As ObservableCollection(Of OptGroup))

        InitializeComponent()

        lspecFile = _lspecfile
        Rule = _rule
        OptGroups = _groups

        ' Rule Result
        Call tvOptions_Checked(Nothing, Nothing)

        ' Allow the window to access this object's data-bound properties
        DataContext = Me
    End Sub
End Class
End Namespace
