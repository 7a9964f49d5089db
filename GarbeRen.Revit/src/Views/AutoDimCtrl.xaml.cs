/*
 * Code-behind for a WPF control whose DataContext must be an AutoDimSpacing, covering the front,
 * back, left and right sides. Each hide-overall click handler empties that side's rule text when
 * its flag is false after the click. Each rule-builder button opens a RuleBuilder dialog seeded
 * with the side's current rule, writes the result back into the same property, then focuses that
 * side's rule text box. Text boxes select all their text on focus and, under imperial display
 * units, block typed text that is not an integer.
 */
using System;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using static GarbeRen.Common.GarbeRenXml;
using GarbeRen.Common.Models;
using GarbeRen.Common.Views;
using static GarbeRen.Revit.Models.AutoDimSpacing;
using GarbeRen.Revit.Models;
using GarbeRen.Common.ViewModels;

namespace GarbeRen.Revit.Views;

public partial class AutoDimCtrl
{
    public AutoDimCtrl() => InitializeComponent();
    private void TextBox_GotFocus(object sender, RoutedEventArgs e)
    {
        Logger.LogDebug($"{nameof(AutoDimCtrl)}.{nameof(TextBox_GotFocus)}");
        // The direct cast throws if this handler is attached to anything other than a TextBox.
        var txtbox = (TextBox)sender;
        //... just have to put this here, but it works for all textboxes on this page
        txtbox.SelectAll();
    }
    private void HideFrontOverall_Click(object sender, RoutedEventArgs e)
    {
        Logger.LogDebug($"{nameof(AutoDimCtrl)}.{nameof(HideFrontOverall_Click)}");
        var spacing = (AutoDimSpacing)this.DataContext;
        // The flag is read after the click has toggled it, so only a cleared flag empties the
        // rule; setting the flag leaves the existing rule untouched.
        if(!spacing.HideFrontOverall) spacing.HideFrontOverallRule = "";
    }
    private void HideBackOverall_Click(object sender, RoutedEventArgs e)
    {
        Logger.LogDebug($"{nameof(AutoDimCtrl)}.{nameof(HideBackOverall_Click)}");
        var spacing = (AutoDimSpacing)this.DataContext;
        if(!spacing.HideBackOverall) spacing.HideBackOverallRule = "";
    }
    private void HideLeftOverall_Click(object sender, RoutedEventArgs e)
    {
        Logger.LogDebug($"{nameof(AutoDimCtrl)}.{nameof(HideLeftOverall_Click)}");
        var spacing = (AutoDimSpacing)this.DataContext;
        if(!spacing.HideLeftOverall) spacing.HideLeftOverallRule = "";
    }
    private void HideRightOverall_Click(object sender, RoutedEventArgs e)
    {
        Logger.LogDebug($"{nameof(AutoDimCtrl)}.{nameof(HideRightOverall_Click)}");
        var spacing = (AutoDimSpacing)this.DataContext;
        if(!spacing.HideRightOverall) spacing.HideRightOverallRule = "";
    }
    private void HideFrontOverallRuleBuilder_Click(object sender, RoutedEventArgs e)
    {
        Logger.LogDebug($"{nameof(AutoDimCtrl)}.{nameof(HideFrontOverallRuleBuilder_Click)}");
        var spacing = (AutoDimSpacing)this.DataContext;
        // The dialog edits the current rule; on cancel the same string is returned, so the
        // property keeps its value.
        spacing.HideFrontOverallRule = RuleBuilder(spacing.lspecfile, spacing.HideFrontOverallRule);
        tbHideFrontOverallRule.Focus();
    }
    private void HideBackOverallRuleBuilder_Click(object sender, RoutedEventArgs e)
    {
        Logger.LogDebug($"{nameof(AutoDimCtrl)}.{nameof(HideBackOverallRuleBuilder_Click)}");
        var spacing = (AutoDimSpacing)this.DataContext;
        spacing.HideBackOverallRule = RuleBuilder(spacing.lspecfile, spacing.HideBackOverallRule);
        tbHideBackOverallRule.Focus();
    }
    private void HideLeftOverallRuleBuilder_Click(object sender, RoutedEventArgs e)
    {
        Logger.LogDebug($"{nameof(AutoDimCtrl)}.{nameof(HideLeftOverallRuleBuilder_Click)}");
        var spacing = (AutoDimSpacing)this.DataContext;
        spacing.HideLeftOverallRule = RuleBuilder(spacing.lspecfile, spacing.HideLeftOverallRule);
        tbHideLeftOverallRule.Focus();
    }
    private void HideRightOverallRuleBuilder_Click(object sender, RoutedEventArgs e)
    {
        Logger.LogDebug($"{nameof(AutoDimCtrl)}.{nameof(HideRightOverallRuleBuilder_Click)}");
        var spacing = (AutoDimSpacing)this.DataContext;
        spacing.HideRightOverallRule = RuleBuilder(spacing.lspecfile, spacing.HideRightOverallRule);
        tbHideRightOverallRule.Focus();
    }
    private string RuleBuilder(string lspecfile, string rule)
    {
        Logger.LogDebug($"{nameof(AutoDimCtrl)}.{nameof(RuleBuilder)}");
        // Data access is initialized for the spec file before OptRule and GetOptGroups, which both
        // read that same file.
        garbeRenXmlStateService.InitializeGarbeRenXmlDataAccess(lspecfile);
        try
        {
            //... create RuleBuilder
            var dlg = new RuleBuilder(lspecfile);
            dlg.Rule = new OptRule(lspecfile, rule);
            //... get the options for the dialog
            dlg.OptGroups = GetOptGroups(lspecfile, null, null, true);
            string ruleReturn = "";
            // ShowDialog returns a nullable bool, so only an explicit true takes the dialog's
            // rule; false or null falls through to the original rule.
            if (dlg.ShowDialog() == true) ruleReturn = dlg.Rule.GetRuleString();
            else
            {
                ruleReturn = rule;
            }
            return ruleReturn;
        }
        catch (Exception ex)
        {
            throw;
        }
    }
    private void TextBox_PreviewTextInput(object sender, TextCompositionEventArgs e)
    {
        AutoDimSpacing spacing = this.DataContext as AutoDimSpacing;
        if(spacing == null) return;
        // The unit system is always read from FrontOffset's document, whichever text box raised
        // the event; other unit systems accept any input.
        if (spacing.FrontOffset.doc.DisplayUnitSystem == Autodesk.Revit.DB.DisplayUnit.IMPERIAL)
        {
            int i;
            // Setting Handled rejects the typed text, so "5" is accepted while "." or "-" is
            // blocked, since int.TryParse fails on those alone.
            e.Handled = !int.TryParse(e.Text, out i);
        }
    }
}
