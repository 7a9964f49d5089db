/*
 * Code-behind for a control that edits conditions of an exterior opening auto-dimension setting
 * inside an EditExtOpeningAutoDim window, which supplies lspecFile and the modal flag. A
 * condition's rule is edited in a RuleBuilder dialog, and label refreshes go through the
 * condition's ExtOpeningAutoDim external event, but only when that window is modeless.
 */
#region

using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using GarbeRen.Common;
using GarbeRen.Common.Models;
using GarbeRen.Common.Views;
using GarbeRen.Revit.Helpers;
using GarbeRen.Revit.Models;

#endregion

namespace GarbeRen.Revit.Views;

/// <summary>
///     Interaction logic for ExtOpeningAutoDimCtrl.xaml
/// </summary>
public partial class ExtOpeningAutoDimCtrl
{
    private void tbRule_LostFocus(object sender, RoutedEventArgs e)
    {
        Logger.LogDebug($"{nameof(ExtOpeningAutoDimCtrl)}.{nameof(tbRule_LostFocus)}");
    }

    private void RefreshLabels(ExtOpeningAutoDimCond cond)
    {
        Logger.LogDebug($"{nameof(ExtOpeningAutoDimCtrl)}.{nameof(RefreshLabels)}");
        // Only a modeless host window sends the refresh request through the external event.
        if (!(Window.GetWindow(this) as EditExtOpeningAutoDim).IsModalDialog)
        {
            cond.ExtOpeningAutoDim.m_Handler.cond = null;
            cond.ExtOpeningAutoDim.m_Handler.request = EditExtOpeningAutoDimRequest.RefreshLabels;
            cond.ExtOpeningAutoDim.m_ExEvent.Raise();
        }
    }

    public ICommand RuleBuilderCommand => new RelayCommand(obj => RuleBuilderCommand_Execute((ExtOpeningAutoDimCond)obj),
        RuleBuilderCommand_CanExecute);

    private bool RuleBuilderCommand_CanExecute(object obj)
    {
        return true;
    }

    private void RuleBuilderCommand_Execute(ExtOpeningAutoDimCond cond)
    {
        Logger.LogDebug($"{nameof(ExtOpeningAutoDimCtrl)}.{nameof(RuleBuilderCommand_Execute)}");
        var lspecFile = (Window.GetWindow(this) as EditExtOpeningAutoDim).lspecFile;
        var dlgRuleBuilder = new RuleBuilder(lspecFile);
        // The builder starts from the condition's current rule, parsed with the host window's
        // lspecFile.
        dlgRuleBuilder.Rule = new OptRule(lspecFile, cond.Rule);
        dlgRuleBuilder.OptGroups = GarbeRenXml.GetOptGroups(lspecFile, null, null, true);
        var result = dlgRuleBuilder.ShowDialog();
        // The rule is replaced only when the dialog is confirmed; cancelling keeps the old text.
        if (result.GetValueOrDefault()) cond.Rule = dlgRuleBuilder.Rule.GetRuleString();

        // Returns focus to the rule text box after the dialog closes.
        tbRule.Focus();
    }

    public ExtOpeningAutoDimCtrl()
    {
        InitializeComponent();
    }
}
