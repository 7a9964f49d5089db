/*
 * Code-behind for a WPF control whose DataContext is an AutoDimSpacing, letting the user hide
 * overall dimensions on each of four sides under a rule. The hide-flag click handlers empty a
 * side's rule once its flag is off. The rule-builder handlers pass that side's rule and the lspec
 * file to RuleBuilder, write the returned string back into the model, then focus the matching rule
 * text box. Text input is filtered to integers when the document displays imperial units.
 */
using System;
using Autodesk.Revit.DB;
using GarbeRen.Common;
using GarbeRen.Common.Models;
using GarbeRen.Common.Views;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using GarbeRen.Revit.Models;
using TextBox = System.Windows.Controls.TextBox;
namespace GarbeRen.Revit.Views
{
    [global::Microsoft.VisualBasic.CompilerServices.DesignerGenerated()]
    public partial class AutoDimCtrl : UserControl
    {
        public AutoDimCtrl()
        {
            InitializeComponent();
        }

        #region Event Handlers

        private void TextBox_GotFocus(object sender, RoutedEventArgs e)
        {
            Logger.LogDebug($"{nameof(AutoDimCtrl)}.{nameof(TextBox_GotFocus)}");
            // The cast assumes the handler is attached only to TextBox elements; any other sender
            // throws InvalidCastException.
            var tb = (TextBox)sender;
            tb.SelectAll();
        }

        private void HideFrontOverall_Click(object sender, RoutedEventArgs e)
        {
            Logger.LogDebug($"{nameof(AutoDimCtrl)}.{nameof(HideFrontOverall_Click)}");
            var item = (AutoDimSpacing)DataContext;
            // The flag is read from the model, so emptying the rule when it reads false means no
            // rule is kept for a side that is no longer hidden.
            if (!item.HideFrontOverall)
                item.HideFrontOverallRule = "";
        }

        private void HideBackOverall_Click(object sender, RoutedEventArgs e)
        {
            Logger.LogDebug($"{nameof(AutoDimCtrl)}.{nameof(HideBackOverall_Click)}");
            var item = (AutoDimSpacing)DataContext;
            if (!item.HideBackOverall)
                item.HideBackOverallRule = "";
        }

        private void HideLeftOverall_Click(object sender, RoutedEventArgs e)
        {
            Logger.LogDebug($"{nameof(AutoDimCtrl)}.{nameof(HideLeftOverall_Click)}");
            var item = (AutoDimSpacing)DataContext;
            if (!item.HideLeftOverall)
                item.HideLeftOverallRule = "";
        }

        private void HideRightOverall_Click(object sender, RoutedEventArgs e)
        {
            Logger.LogDebug($"{nameof(AutoDimCtrl)}.{nameof(HideRightOverall_Click)}");
            var item = (AutoDimSpacing)DataContext;
            if (!item.HideRightOverall)
                item.HideRightOverallRule = "";
        }

        private void HideFrontOverallRuleBuilder_Click(object sender, RoutedEventArgs e)
        {
            Logger.LogDebug($"{nameof(AutoDimCtrl)}.{nameof(HideFrontOverallRuleBuilder_Click)}");
            var item = (AutoDimSpacing)DataContext;
            // Cancelling the dialog returns the same string, so the property is simply reassigned
            // its existing value.
            item.HideFrontOverallRule = RuleBuilder(item.lspecfile, item.HideFrontOverallRule);
            // Focus returns to the text box that shows the rule just edited.
            tbHideFrontOverallRule.Focus();
        }


        private void HideBackOverallRuleBuilder_Click(object sender, RoutedEventArgs e)
        {
            Logger.LogDebug($"{nameof(AutoDimCtrl)}.{nameof(HideBackOverallRuleBuilder_Click)}");
            var item = (AutoDimSpacing)DataContext;
            item.HideBackOverallRule = RuleBuilder(item.lspecfile, item.HideBackOverallRule);
            tbHideBackOverallRule.Focus();
        }

        private void HideLeftOverallRuleBuilder_Click(object sender, RoutedEventArgs e)
        {
            Logger.LogDebug($"{nameof(AutoDimCtrl)}.{nameof(HideLeftOverallRuleBuilder_Click)}");
            var item = (AutoDimSpacing)DataContext;
            item.HideLeftOverallRule = RuleBuilder(item.lspecfile, item.HideLeftOverallRule);
            tbHideLeftOverallRule.Focus();
        }

        private void HideRightOverallRuleBuilder_Click(object sender, RoutedEventArgs e)
        {
            Logger.LogDebug($"{nameof(AutoDimCtrl)}.{nameof(HideRightOverallRuleBuilder_Click)}");
            var item = (AutoDimSpacing)DataContext;
            item.HideRightOverallRule = RuleBuilder(item.lspecfile, item.HideRightOverallRule);
            tbHideRightOverallRule.Focus();
        }

        /// <summary>
        /// Data access for the lspec file is initialized before the dialog is built. The dialog
        /// starts from a copy of the current rule and a full load of the file's option groups. It
        /// returns the edited rule on OK and the untouched input otherwise. Exceptions propagate to
        /// the calling click handler.
        /// </summary>
        private string RuleBuilder(string lspecfile, string rule)
        {
            Logger.LogDebug($"{nameof(AutoDimCtrl)}.{nameof(RuleBuilder)}");

            // must call this before doing anything else
            GarbeRenXml.garbeRenXmlStateService.InitializeGarbeRenXmlDataAccess(lspecfile);

            try
            {
                var rulebuilder = new RuleBuilder(lspecfile);
                // make a copy; this retains all whitespace in the rule except
                // that which surrounds operators
                rulebuilder.Rule = new OptRule(lspecfile, rule);
                // the OptGroups property returns a full load of an lspec file
                rulebuilder.OptGroups = GarbeRenXml.GetOptGroups(lspecfile, null, null, true);

                // process the rule with the ruleBuilder
                var newrule = "";
                // ShowDialog returns a nullable bool, so only an explicit true is taken as
                // acceptance; false or null keep the original rule.
                if (rulebuilder.ShowDialog() == true)
                    newrule = rulebuilder.Rule.GetRuleString();
                else
                {
                    // user pressed cancel - we want to re-set the rule in the combobox
                    newrule = rule;
                }

                return newrule;
            }
            catch (Exception ex)
            {
                throw;
            }
        }


        #endregion

        /// <summary>
        /// Preview input fires before the text reaches the box, and setting Handled discards that
        /// chunk of input. With imperial units, typing "5" passes, while "." or "-" fails
        /// int.TryParse and is dropped. With any other unit system nothing is filtered.
        /// </summary>
        private void TextBox_PreviewTextInput(object sender, TextCompositionEventArgs e)
        {
            // A catch-all: if data model is still empty, anything can happen.
            if (DataContext is not AutoDimSpacing item)
                return;

            // only allow integer input when using imperial units
            if (item.FrontOffset.doc.DisplayUnitSystem == DisplayUnit.IMPERIAL)
            {
                // Use new TryParse so that even though the int is never used, we can check it's supplied and valid - easily
                e.Handled = !int.TryParse(e.Text, out _);
            }
        }
    }
}
