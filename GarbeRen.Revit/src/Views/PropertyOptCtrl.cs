/*
 * User control whose command opens RuleBuilder for a PropertyOptCond and writes the edited rule
 * string back when the dialog is confirmed. The lspec file path comes from the hosting window,
 * which may be EditPropertyOpt or EditBatchPropertyOpt.
 */
using GarbeRen.Common;
using GarbeRen.Common.Models;
using GarbeRen.Common.Views;
using GarbeRen.Revit.Models;
using System.Windows;
using System.Windows.Controls;

namespace GarbeRen.Revit.Views
{
    public partial class PropertyOptCtrl : UserControl
    {
        public PropertyOptCtrl()
        {
            InitializeComponent();
        }

        public System.Windows.Input.ICommand RuleBuilderCommand
        {
            get
            {
                // A new RelayCommand is built on each read; its parameter is cast to
                // PropertyOptCond.
                return new Helpers.RelayCommand((param) => RuleBuilderCommand_Execute((PropertyOptCond)param), RuleBuilderCommand_CanExecute);
            }
        }

        private bool RuleBuilderCommand_CanExecute(object obj)
        {
            return true;
        }

        private void RuleBuilderCommand_Execute(PropertyOptCond cond)
        {
            Logger.LogDebug($"{nameof(PropertyOptCtrl)}.{nameof(RuleBuilderCommand_Execute)}");
            // Stays empty when the control is hosted by any other window type.
            string LspecFile = "";
            if (Window.GetWindow(this) is EditPropertyOpt)
            {
                LspecFile = (Window.GetWindow(this) as EditPropertyOpt).lspecFile;
            }
            else if (Window.GetWindow(this) is EditBatchPropertyOpt)
            {
                LspecFile = (Window.GetWindow(this) as EditBatchPropertyOpt).lspecFile;
            }

            RuleBuilder dlg = new RuleBuilder(LspecFile)
            {
                Rule = new OptRule(LspecFile, cond.Rule),
                OptGroups = GarbeRenXml.GetOptGroups(LspecFile, null, null, true),
            };

            // Only a true result writes the rule back; cancelling leaves cond.Rule unchanged.
            if (dlg.ShowDialog() == true)
            {
                cond.Rule = dlg.Rule.GetRuleString();
            }

            // Focus returns to the rule text box once the dialog closes.
            tbRule.Focus();
        }
    }
}
