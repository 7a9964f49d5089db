/*
 * Opens a RuleBuilder dialog for a PropertyOptCond's rule. It uses the lspec file of the hosting
 * EditPropertyOpt or EditBatchPropertyOpt window and writes the edited rule string back to the
 * condition only when the dialog is confirmed.
 */
using GarbeRen.Revit.Models;
using GarbeRen.Common;
using GarbeRen.Common.Models;
using GarbeRen.Common.Views;
using GarbeRen.Revit.Helpers;
using System.Collections.Generic;
using System.Windows;
using System.Windows.Controls;
using System.Xml.Linq;

namespace GarbeRen.Revit.Views
{    
    public partial class PropertyOptCtrl : UserControl
    {
        public PropertyOptCtrl()
        {
            InitializeComponent();
        }

        /// <summary>
        /// Each read of the property returns a new RelayCommand that can always execute. The
        /// command parameter is cast directly to PropertyOptCond.
        /// </summary>
        public System.Windows.Input.ICommand RuleBuilderCommand => new RelayCommand(obj => RuleBuilderCommand_Execute((PropertyOptCond)obj), RuleBuilderCommand_CanExecute);
        private bool RuleBuilderCommand_CanExecute(object obj) => true;
        private void RuleBuilderCommand_Execute(PropertyOptCond cond)
        {
            Logger.LogDebug($"{nameof(PropertyOptCtrl)}.{nameof(RuleBuilderCommand_Execute)}");
            var lspecfile = "";
            // When hosted in any other window, no file path is passed on to the dialog.
            if (Window.GetWindow(this) is EditPropertyOpt)
                lspecfile = (Window.GetWindow(this) as EditPropertyOpt).lspecFile;
            else if (Window.GetWindow(this) is EditBatchPropertyOpt)
                lspecfile = (Window.GetWindow(this) as EditBatchPropertyOpt).lspecFile;

            var win = new RuleBuilder(lspecfile);
            win.Rule = new OptRule(lspecfile, cond.Rule); // clone otherwise cancel in the child window would cause change here
            // The option groups are loaded from the same lspec file, with no current selections
            // and no preloaded XML document.
            win.OptGroups = GarbeRenXml.GetOptGroups(lspecfile, (List<OptSel>)null, (XDocument)null, true);
            // ShowDialog returns a nullable bool, so a cancelled or closed dialog leaves cond.Rule
            // unchanged.
            if (win.ShowDialog() == true)
                cond.Rule = win.Rule.GetRuleString();
            // defocus the textbox else rule builder will not update
            tbRule.Focus();
        }

    }
}
