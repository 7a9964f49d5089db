/*
 * A per-condition control hosted in an EditExtOpeningAutoDim window, which supplies lspecFile and
 * IsModalDialog through Window.GetWindow. Its rule builder command edits one condition's rule in a
 * modal RuleBuilder dialog.
 */
using System.Windows;
using System.Windows.Controls;
using GarbeRen.Common;
using GarbeRen.Common.Models;
using GarbeRen.Common.Views;
using GarbeRen.Revit.Helpers;
using GarbeRen.Revit.Models;

namespace GarbeRen.Revit.Views;

[global::Microsoft.VisualBasic.CompilerServices.DesignerGenerated()]
public partial class ExtOpeningAutoDimCtrl : UserControl
{
    private void RefreshLabels(ExtOpeningAutoDimCond cond)
    {
        Logger.LogDebug(@"ExtOpeningAutoDimCtrl.RefreshLabels");

        // The cast assumes the host window is EditExtOpeningAutoDim; the refresh request is raised
        // only for a modeless host.
        if (!(Window.GetWindow(this) as EditExtOpeningAutoDim).IsModalDialog)
        {
            cond.ExtOpeningAutoDim.m_Handler.cond = null;
            cond.ExtOpeningAutoDim.m_Handler.request = EditExtOpeningAutoDimRequest.RefreshLabels;
            cond.ExtOpeningAutoDim.m_ExEvent.Raise();
        }
    }

    public System.Windows.Input.ICommand RuleBuilderCommand => new RelayCommand(c => RuleBuilderCommand_Execute((ExtOpeningAutoDimCond)c), RuleBuilderCommand_CanExecute);

    private bool RuleBuilderCommand_CanExecute(object obj) => true;

    /// <summary>
    /// The rule is written back only when the dialog returns true, in OptRule's string form; focus
    /// then returns to the rule text box either way.
    /// </summary>
    private void RuleBuilderCommand_Execute(ExtOpeningAutoDimCond cond)
    {
        Logger.LogDebug(@"ExtOpeningAutoDimCtrl.RuleBuilderCommand_Execute");

        string lspecFile = (Window.GetWindow(this) as EditExtOpeningAutoDim).lspecFile;
        var win = new RuleBuilder(lspecFile);
        win.Rule = new OptRule(lspecFile, cond.Rule);
        win.OptGroups = GarbeRenXml.GetOptGroups(lspecFile, null, null, true);
        if (win.ShowDialog() == true)
            cond.Rule = win.Rule.GetRuleString();
        tbRule.Focus();
    }

    public ExtOpeningAutoDimCtrl()
    {
        InitializeComponent();
    }

    private void tbRule_LostFocus(object sender, RoutedEventArgs e)
    {
        Logger.LogDebug(@"ExtOpeningAutoDimCtrl.tbRule_LostFocus");
    }
}
