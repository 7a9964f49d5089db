Imports System.Collections.ObjectModel
Imports GarbeRen.Common
Imports GarbeRen.Common.Models
Imports Xunit

''' <summary>
''' Option rules (OptionRule over Evaluator) and the selection pass that applies them.
''' </summary>
Public Class RuleTests

    Private Shared Function Sels(ParamArray codes As String()) As List(Of OptSel)
        Return codes.Select(Function(c) New OptSel(c)).ToList()
    End Function

    <Theory>
    <InlineData("", True)>
    <InlineData("A", True)>
    <InlineData("a and ! B", True)>
    <InlineData("A AND B", False)>
    <InlineData("B or C", False)>
    <InlineData("( A or B ) and not C", True)>
    <InlineData("not ( A or B )", False)>
    <InlineData("B or A and not C", True)>
    <InlineData("B and C or A", True)>
    <InlineData("B  or A", True)>
    <InlineData("always and ! D", True)>
    <InlineData("A and", False)>
    <InlineData("( A or B", False)>
    <InlineData("A ) or ( B", False)>
    Public Sub SolveRule_WithOnlyASelected(rule As String, expected As Boolean)
        Assert.Equal(expected, OptionRule.SolveRule(Sels("A"), rule))
    End Sub

    Private Shared Function Groups() As ObservableCollection(Of OptGroup)
        Dim ext As New OptGroup("1", "Exterior", "", False, True)
        Dim a As New OptSel("A", "Brick", "", "A", True, ext)
        ext.OptSels.Add(a)
        ext.OptSels.Add(New OptSel("B", "Siding", "", "B", False, ext))
        ext.DefaultSel = a
        Dim gar As New OptGroup("2", "Garage", "B", True, False)
        gar.OptSels.Add(New OptSel("G2", "Two car", "", "G2", False, gar))
        gar.OptSels.Add(New OptSel("G3", "Three car", "MIRROR", "G3", False, gar))
        Return New ObservableCollection(Of OptGroup) From {ext, gar}
    End Function

    <Fact>
    Public Sub EvalOptions_AppliesDefaultsSingleChoiceAndRules()
        Dim ogs = Groups()
        EvalSelections.EvalOptions(Nothing, ogs, False)
        ' The required group gets its default; the garage group needs B.
        Assert.True(ogs(0).OptSels(0).IsSelected)
        Assert.False(ogs(1).IsEnabled)

        ' Choosing B clears A (one choice) and enables the garage group.
        ogs(0).OptSels(1).IsSelected = True
        EvalSelections.EvalOptions(ogs(0).OptSels(1), ogs, False)
        Assert.False(ogs(0).OptSels(0).IsSelected)
        Assert.True(ogs(1).IsEnabled)
        Assert.True(ogs(1).OptSels(0).IsEnabled)
        Assert.False(ogs(1).OptSels(1).IsEnabled)

        ' Several choices stay in a multi-select group; mirroring enables G3.
        ogs(1).OptSels(0).IsSelected = True
        ogs(1).OptSels(1).IsSelected = True
        EvalSelections.EvalOptions(ogs(1).OptSels(1), ogs, True)
        Assert.True(ogs(1).OptSels.All(Function(o) o.IsSelected))

        ' Back to A: the garage group turns off and loses its selections, A is the default again.
        ogs(0).OptSels(1).IsSelected = False
        EvalSelections.EvalOptions(Nothing, ogs, False)
        Assert.False(ogs(1).IsEnabled)
        Assert.False(ogs(1).OptSels.Any(Function(o) o.IsSelected))
        Assert.True(ogs(0).OptSels(0).IsSelected)
    End Sub

    <Fact>
    Public Sub ValidRule_ReportsACloseParenBeforeItsOpenParen()
        Dim spec = NewSpec(NewDir())
        Dim rule As New OptRule(spec, "A ) or ( B")
        Assert.Same(rule.Parts(1), rule.ValidRule(spec))
    End Sub

End Class
