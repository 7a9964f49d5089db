/*
 * Code-behind for a control that edits scope-box option conditions inside an EditScopeBoxOpt
 * window. Commands receive a ScopeBoxOptCond. Those that need Revit write the option, the
 * condition and a request kind into the option's shared handler, flag the app's EditScopeBoxOpt as
 * waiting for Revit, then raise the option's external event. The reset commands clear a pair of
 * planes locally and then request a label refresh the same way. When the host window is in modal
 * dialog mode, plane selection and reset are refused with a warning, and label refreshes are
 * skipped.
 */
using System;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using GarbeRen.Revit.Models;
using GarbeRen.Common;
using GarbeRen.Common.Models;
using ws = GarbeRen.Common.Views;
using GarbeRen.Common.Views;
using GarbeRen.Revit.Helpers;
using MsgBox = System.Windows.MessageBox;

namespace GarbeRen.Revit.Views
{
    public partial class ScopeBoxOptCtrl
    {
        public ScopeBoxOptCtrl()
        {
            this.InitializeComponent();
        }

        private void tbRule_LostFocus(object sender, RoutedEventArgs e)
        {
            // Only writes a debug entry.
            Logger.LogDebug($"{nameof(ScopeBoxOptCtrl)}.{nameof(tbRule_LostFocus)}");
        }

        /// <summary>
        /// The argument is dynamic because callers pass either the control's DataContext or a
        /// ScopeBoxOptCond. Any object exposing ScopeBoxOpt with m_Handler and m_ExEvent works, and
        /// a missing member fails only at run time.
        /// </summary>
        private void RefreshLabels(dynamic sboc)
        {
            Logger.LogDebug($"{nameof(ScopeBoxOptCtrl)}.{nameof(RefreshLabels)}");
            // The cast assumes the host window is an EditScopeBoxOpt. In modal dialog mode, no
            // external event is raised.
            if (((EditScopeBoxOpt)System.Windows.Window.GetWindow(this)).IsModalDialog)
                return;

            ExtApp.thisApp.EditScopeBoxOpt.WaitingForRevit = true;
            sboc.ScopeBoxOpt.m_Handler.sbo = sboc.ScopeBoxOpt;
            // A refresh passes no condition, unlike the plane selection requests, which hand the
            // clicked condition to the handler.
            sboc.ScopeBoxOpt.m_Handler.sboc = null;
            sboc.ScopeBoxOpt.m_Handler.request = EditScopeBoxOptRequest.RefreshLabels;
            sboc.ScopeBoxOpt.m_ExEvent.Raise();
        }

        public ICommand RuleBuilderCommand
        {
            get
            {
                // The command parameter is cast to ScopeBoxOptCond, so the binding must pass one.
                return new RelayCommand(a => this.RuleBuilderCommand_Execute((ScopeBoxOptCond)a), this.RuleBuilderCommand_CanExecute);
            }
        }

        private bool RuleBuilderCommand_CanExecute(object obj)
        {
            return true;
        }

        private void RuleBuilderCommand_Execute(ScopeBoxOptCond sboc)
        {
            Logger.LogDebug($"{nameof(ScopeBoxOptCtrl)}.{nameof(RuleBuilderCommand_Execute)}");
            string lspecFile = ((EditScopeBoxOpt)System.Windows.Window.GetWindow(this)).lspecFile;
            // The dialog opens on the current rule parsed against the lspec file, with option
            // groups read from that same file.
            RuleBuilder rb = new RuleBuilder(lspecFile)
            {
                Rule = new GarbeRen.Common.Models.OptRule(lspecFile, sboc.Rule),
                OptGroups = GarbeRen.Common.GarbeRenXml.GetOptGroups(lspecFile)
            };
            // Only a true dialog result writes the rebuilt rule string back; a cancel leaves
            // sboc.Rule unchanged.
            if (rb.ShowDialog() == true)
                sboc.Rule = rb.Rule.GetRuleString();
            // After the dialog closes, focus returns to the rule box and labels are refreshed
            // whatever the result. The refresh uses the control's DataContext rather than sboc.
            this.tbRule.Focus();
            var v = this.DataContext;
            RefreshLabels(v);
        }

        public ICommand SetOriginCommand
        {
            get
            {
                return new RelayCommand(a => this.SetOriginCommand_Execute((ScopeBoxOptCond)a), this.SetOriginCommand_CanExecute);
            }
        }

        private bool SetOriginCommand_CanExecute(object obj)
        {
            return true;
        }

        private void SetOriginCommand_Execute(ScopeBoxOptCond sboc)
        {
            Logger.LogDebug($"{nameof(ScopeBoxOptCtrl)}.{nameof(SetOriginCommand_Execute)}");
            if (((EditScopeBoxOpt)System.Windows.Window.GetWindow(this)).IsModalDialog)
            {
                MsgBox.Show("Function not available in current edit mode.", "GarbeRen", MessageBoxButton.OK, MessageBoxImage.Warning);
                return;
            }

            // The waiting flag is set before the request is raised. The handler receives this
            // condition through sboc, with SelFromPlanes as the request.
            ExtApp.thisApp.EditScopeBoxOpt.WaitingForRevit = true;
            sboc.ScopeBoxOpt.m_Handler.sbo = sboc.ScopeBoxOpt;
            sboc.ScopeBoxOpt.m_Handler.sboc = sboc;
            sboc.ScopeBoxOpt.m_Handler.request = EditScopeBoxOptRequest.SelFromPlanes;
            sboc.ScopeBoxOpt.m_ExEvent.Raise();
        }
        public ICommand SetDestinationCommand
        {
            get
            {
                return new RelayCommand(a => this.SetDestinationCommand_Execute((ScopeBoxOptCond)a), this.SetDestinationCommand_CanExecute);
            }
        }

        private bool SetDestinationCommand_CanExecute(object obj)
        {
            return true;
        }

        private void SetDestinationCommand_Execute(ScopeBoxOptCond sboc)
        {
            Logger.LogDebug($"{nameof(ScopeBoxOptCtrl)}.{nameof(SetDestinationCommand_Execute)}");
            if (((EditScopeBoxOpt)System.Windows.Window.GetWindow(this)).IsModalDialog)
            {
                MsgBox.Show("Function not available in current edit mode.", "GarbeRen", MessageBoxButton.OK, MessageBoxImage.Warning);
                return;
            }

            // Same sequence as the origin selection, but with SelToPlanes as the request.
            ExtApp.thisApp.EditScopeBoxOpt.WaitingForRevit = true;
            sboc.ScopeBoxOpt.m_Handler.sbo = sboc.ScopeBoxOpt;
            sboc.ScopeBoxOpt.m_Handler.sboc = sboc;
            sboc.ScopeBoxOpt.m_Handler.request = EditScopeBoxOptRequest.SelToPlanes;
            sboc.ScopeBoxOpt.m_ExEvent.Raise();
        }
        public ICommand ResetOriginCommand
        {
            get
            {
                return new RelayCommand(a => this.ResetOriginCommand_Execute((ScopeBoxOptCond)a), a => this.ResetOriginCommand_CanExecute((ScopeBoxOptCond)a));
            }
        }

        private bool ResetOriginCommand_CanExecute(ScopeBoxOptCond sboc)
        {
            try
            {
                // Returns true for any FromPlanesSet value other than false. A null parameter
                // makes this read throw; the exception is logged and the command is reported as
                // unavailable.
                if (!(sboc.FromPlanesSet == false))
                    return true;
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
            Logger.LogDebug($"{nameof(ScopeBoxOptCtrl)}.{nameof(ResetOriginCommand_Execute)}");
            if (((EditScopeBoxOpt)System.Windows.Window.GetWindow(this)).IsModalDialog)
            {
                MsgBox.Show("Function not available in current edit mode.", "GarbeRen", MessageBoxButton.OK, MessageBoxImage.Warning);
                return;
            }
            // Both origin planes and their flag are cleared together, which also makes this
            // command's CanExecute return false, before the labels are refreshed.
            sboc.FromPlane1 = null;
            sboc.FromPlane2 = null;
            sboc.FromPlanesSet = false;
            RefreshLabels(sboc);
        }
        public ICommand ResetDestinationCommand
        {
            get
            {
                return new RelayCommand(a => this.ResetDestinationCommand_Execute((ScopeBoxOptCond)a), a => this.ResetDestinationCommand_CanExecute((ScopeBoxOptCond)a));
            }
        }

        private bool ResetDestinationCommand_CanExecute(ScopeBoxOptCond sboc)
        {
            try
            {
                // Mirrors the origin check, using ToPlanesSet.
                if (!(sboc.ToPlanesSet == false))
                    return true;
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
            Logger.LogDebug($"{nameof(ScopeBoxOptCtrl)}.{nameof(ResetDestinationCommand_Execute)}");
            if (((EditScopeBoxOpt)System.Windows.Window.GetWindow(this)).IsModalDialog)
            {
                MsgBox.Show("Function not available in current edit mode.", "GarbeRen", MessageBoxButton.OK, MessageBoxImage.Warning);
                return;
            }
            // Clears the destination pair and its flag. RefreshLabels then receives sboc itself,
            // whose ScopeBoxOpt carries the handler and event.
            sboc.ToPlane1 = null;
            sboc.ToPlane2 = null;
            sboc.ToPlanesSet = false;
            RefreshLabels(sboc);
        }
    }
}
