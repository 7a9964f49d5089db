/*
 * Editor control for scope box option conditions, each passed to its commands as a
 * ScopeBoxOptCond. The rule command opens a modal RuleBuilder using the spec file of the host
 * EditScopeBoxOpt window and writes the rule string back only when the dialog returns true. The
 * origin and destination commands, and label refreshes, hand a request to the condition's handler
 * and raise its Revit external event, marking the application's editor as waiting first. The reset
 * commands clear one pair of planes and its flag and then refresh the labels. When the host window
 * is a modal dialog, these Revit requests are refused or skipped.
 */
using System.Windows.Controls;
using System;
using System.Windows;
using System.Windows.Input;
using Autodesk.Revit.UI;
using Autodesk.Revit.DB;
using GarbeRen.Revit.Models;
using GarbeRen.Revit.Helpers;
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;


namespace GarbeRen.Revit.Views
{
    public partial class ScopeBoxOptCtrl : UserControl
    {
        private void tbRule_LostFocus(object sender, RoutedEventArgs e)
        {
            Logger.LogDebug($"{nameof(ScopeBoxOptCtrl)}.{nameof(tbRule_LostFocus)}");
        }
        /// <summary>
        /// dynamic binds at run time. It is called with the control's DataContext and with a
        /// ScopeBoxOptCond, and whatever arrives must expose ScopeBoxOpt with m_Handler and
        /// m_ExEvent. In modal mode it does nothing and gives no message.
        /// </summary>
        private void RefreshLabels(dynamic sboc)
        {
            Logger.LogDebug($"{nameof(ScopeBoxOptCtrl)}." + $"{nameof(RefreshLabels)}");
            // Assumes the control sits inside an EditScopeBoxOpt window. Otherwise the as-cast
            // yields null and this throws.
            if (!(Window.GetWindow(this) as EditScopeBoxOpt).IsModalDialog)
            {
                ExtApp.thisApp.EditScopeBoxOpt.WaitingForRevit = true;

                // The handler gets both the option and the condition before Raise, since it reads
                // these fields when Revit runs the event.
                sboc.ScopeBoxOpt.m_Handler.sbo = sboc.ScopeBoxOpt;
                sboc.ScopeBoxOpt.m_Handler.sboc = sboc;
                sboc.ScopeBoxOpt.m_Handler.request = EditScopeBoxOptRequest.RefreshLabels;
                sboc.ScopeBoxOpt.m_ExEvent.Raise();
            }
        }
        public System.Windows.Input.ICommand RuleBuilderCommand => new RelayCommand(a => RuleBuilderCommand_Execute((ScopeBoxOptCond)a), RuleBuilderCommand_CanExecute);
        private bool RuleBuilderCommand_CanExecute(object obj)
        {
            return true;
        }
        private void RuleBuilderCommand_Execute(ScopeBoxOptCond sboc)
        {
            Logger.LogDebug($"{nameof(ScopeBoxOptCtrl)}." + $"{nameof(RuleBuilderCommand_Execute)}");
            var m_lspec = (Window.GetWindow(this) as EditScopeBoxOpt).lspecFile;

            GarbeRen.Common.Views.RuleBuilder ruleBuilder = new GarbeRen.Common.Views.RuleBuilder(m_lspec);
            // Seeds the builder with the condition's current rule string, parsed against the same
            // spec file.
            ruleBuilder.Rule = new GarbeRen.Common.Models.OptRule(m_lspec, sboc.Rule);

            ruleBuilder.OptGroups = GarbeRen.Common.GarbeRenXml.GetOptGroups(m_lspec);

            // ShowDialog returns bool?, so a cancelled or closed dialog (false or null) keeps the
            // old rule.
            if (ruleBuilder.ShowDialog() == true)
            {
                sboc.Rule = ruleBuilder.Rule.GetRuleString();
            }
            // Focus and the label refresh run whether or not the rule changed.
            tbRule.Focus();

            RefreshLabels(DataContext);
        }
        public System.Windows.Input.ICommand SetOriginCommand => new RelayCommand(a => SetOriginCommand_Execute((ScopeBoxOptCond)a), SetOriginCommand_CanExecute);
        private bool SetOriginCommand_CanExecute(object obj)
        {
            return true;
        }
        private void SetOriginCommand_Execute(ScopeBoxOptCond sboc)
        {
            Logger.LogDebug($"{nameof(ScopeBoxOptCtrl)}." + $"{nameof(SetOriginCommand_Execute)}");
            // The check comes before any state change, so in modal mode nothing is flagged or
            // raised.
            if ((Window.GetWindow(this) as EditScopeBoxOpt).IsModalDialog) { MessageBox.Show("Function not available in current edit mode.", "GarbeRen", MessageBoxButton.OK, MessageBoxImage.Exclamation); return; }

            // Marks the editor as waiting before the event is raised.
            ExtApp.thisApp.EditScopeBoxOpt.WaitingForRevit = true;

            sboc.ScopeBoxOpt.m_Handler.sbo = sboc.ScopeBoxOpt;
            sboc.ScopeBoxOpt.m_Handler.sboc = sboc;
            sboc.ScopeBoxOpt.m_Handler.request = EditScopeBoxOptRequest.SelFromPlanes;
            sboc.ScopeBoxOpt.m_ExEvent.Raise();
        }
        public System.Windows.Input.ICommand SetDestinationCommand => new RelayCommand(a => SetDestinationCommand_Execute((ScopeBoxOptCond)a), SetDestinationCommand_CanExecute);
        private bool SetDestinationCommand_CanExecute(object obj)
        {
            return true;
        }
        private void SetDestinationCommand_Execute(ScopeBoxOptCond sboc)
        {
            Logger.LogDebug($"{nameof(ScopeBoxOptCtrl)}." + $"{nameof(SetDestinationCommand_Execute)}");
            if ((Window.GetWindow(this) as EditScopeBoxOpt).IsModalDialog) { MessageBox.Show("Function not available in current edit mode.", "GarbeRen", MessageBoxButton.OK, MessageBoxImage.Exclamation); return; }

            ExtApp.thisApp.EditScopeBoxOpt.WaitingForRevit = true;

            sboc.ScopeBoxOpt.m_Handler.sbo = sboc.ScopeBoxOpt;
            sboc.ScopeBoxOpt.m_Handler.sboc = sboc;
            sboc.ScopeBoxOpt.m_Handler.request = EditScopeBoxOptRequest.SelToPlanes;
            sboc.ScopeBoxOpt.m_ExEvent.Raise();
        }
        /// <summary>
        /// The parameter is cast before the check. A null parameter makes FromPlanesSet throw
        /// inside the try, which logs a warning and returns false, disabling the command.
        /// </summary>
        public System.Windows.Input.ICommand ResetOriginCommand => new RelayCommand(a => ResetOriginCommand_Execute((ScopeBoxOptCond)a), a => ResetOriginCommand_CanExecute((ScopeBoxOptCond)a));
        private bool ResetOriginCommand_CanExecute(ScopeBoxOptCond sboc)
        {
            try
            {
                if (sboc.FromPlanesSet) return true;
                return false;
            }
            catch (Exception ex)
            {
                Logger.LogWarning(ex);
                return false;
            }
        }
        private void ResetOriginCommand_Execute(ScopeBoxOptCond sboc)
        {
            Logger.LogDebug($"{nameof(ScopeBoxOptCtrl)}." + $"{nameof(ResetOriginCommand_Execute)}");
            if ((Window.GetWindow(this) as EditScopeBoxOpt).IsModalDialog) { MessageBox.Show("Function not available in current edit mode.", "GarbeRen", MessageBoxButton.OK, MessageBoxImage.Exclamation); return; }

            // Clearing the flag together with both planes also turns this command's CanExecute to
            // false.
            sboc.FromPlane1 = null;
            sboc.FromPlane2 = null;
            sboc.FromPlanesSet = false;
            RefreshLabels(sboc);
        }
        public System.Windows.Input.ICommand ResetDestinationCommand => new RelayCommand(a => ResetDestinationCommand_Execute((ScopeBoxOptCond)a), a => ResetDestinationCommand_CanExecute((ScopeBoxOptCond)a));
        private bool ResetDestinationCommand_CanExecute(ScopeBoxOptCond sboc)
        {
            try
            {
                if (sboc.ToPlanesSet) return true;
                return false;
            }
            catch (Exception ex)
            {
                Logger.LogWarning(ex);
                return false;
            }
        }
        private void ResetDestinationCommand_Execute(ScopeBoxOptCond sboc)
        {
            Logger.LogDebug($"{nameof(ScopeBoxOptCtrl)}." + $"{nameof(ResetDestinationCommand_Execute)}");
            if ((Window.GetWindow(this) as EditScopeBoxOpt).IsModalDialog) { MessageBox.Show("Function not available in current edit mode.", "GarbeRen", MessageBoxButton.OK, MessageBoxImage.Exclamation); return; }

            // Mirrors the origin reset for the destination planes and their flag.
            sboc.ToPlane1 = null;
            sboc.ToPlane2 = null;
            sboc.ToPlanesSet = false;
            RefreshLabels(sboc);
        }

        public ScopeBoxOptCtrl() :base()
        {
            InitializeComponent();
        }
    }
}
