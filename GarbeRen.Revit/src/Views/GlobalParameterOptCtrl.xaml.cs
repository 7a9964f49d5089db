/*
 * User control for one global-parameter option condition; its rule-builder command edits the
 * condition's rule text in a modal dialog. The command parameter must be a GlobalParameterOptCond.
 * The control must be hosted in an EditGlobalParameterOpt window, whose lspecFile feeds both the
 * rule being edited and the option groups offered.
 */
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using GarbeRen.Common;
using GarbeRen.Common.Models;
using GarbeRen.Common.Views;
using GarbeRen.Revit.Helpers;
using GarbeRen.Revit.Models;
using GarbeRen.Logging;

namespace GarbeRen.Revit.Views
{
    public partial class GlobalParameterOptCtrl : UserControl
    {
        public ICommand RuleBuilderCommand
        {
            get
            {
                return new RelayCommand(a => RuleBuilderCommand_Execute((GlobalParameterOptCond)a), obj => RuleBuilderCommand_CanExecute(obj));
            }
        }

        private bool RuleBuilderCommand_CanExecute(object obj)
        {
            return true;
        }

        private void RuleBuilderCommand_Execute(GlobalParameterOptCond cond)
        {
            Logger.LogDebug($"GlobalParameterOptCtrl.RuleBuilderCommand_Execute");
            // Reads lspecFile from the hosting window; the as cast yields null when the control is
            // hosted in any other window type.
            var lspecFile = (Window.GetWindow(this) as EditGlobalParameterOpt).lspecFile;
            var rb = new RuleBuilder(lspecFile);
            rb.Rule = new OptRule(lspecFile, cond.Rule);
            rb.OptGroups = GarbeRenXml.GetOptGroups(lspecFile);
            var result = rb.ShowDialog();
            // The condition's rule string is rewritten only when the builder returns true;
            // cancelling leaves it unchanged.
            if (result == true) cond.Rule = rb.Rule.GetRuleString();
            // Focus returns to the rule text box after the dialog closes.
            tbRule.Focus();
        }

        private void Button_Click(object sender, RoutedEventArgs e)
        {
            Logger.LogDebug($"GlobalParameterOptCtrl.Button_Click");
        }

        public GlobalParameterOptCtrl()
        {
            InitializeComponent();
        }
    }
}
