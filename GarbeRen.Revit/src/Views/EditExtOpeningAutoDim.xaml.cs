/*
 * A WPF window for editing the conditions of an exterior opening auto-dimension option, with each
 * condition holding a view, orientation flags, reference flags and a rule. It runs either as a
 * modal dialog, where Save and Close set DialogResult, or modeless, where each action stores a
 * request on EditOpt.m_Handler and raises EditOpt.m_ExEvent so Revit does the work.
 * SaveCommand_CanExecute checks every condition and compares EditOpt with OriginalOpt, and it sets
 * IsDirty, IsValid and ErrorMessage. SaveAndClose later reads those fields to decide whether to
 * offer a save. In modeless mode, closing with the title-bar X is routed through SaveAndClose.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;

using Autodesk.Revit.DB;
using Autodesk.Revit.UI;

using GarbeRen;
using GarbeRen.Common;
using GarbeRen.Common.Models;
using GarbeRen.Revit.Models;

namespace GarbeRen.Revit.Views
{
    // Interaction logic for EditExtOpeningAutoDim.xaml
    public partial class EditExtOpeningAutoDim : Window, System.Windows.Markup.IComponentConnector
    {
        #region Properties

        /// <summary>
        /// Picks the mode: when true, Save and Close end the dialog with a DialogResult; when
        /// false, they raise external events and the close checks in Window_Closing apply.
        /// </summary>
        public static readonly DependencyProperty IsModalDialogProperty = DependencyProperty.Register(nameof(IsModalDialog), typeof(bool), typeof(EditExtOpeningAutoDim), new PropertyMetadata());
        public bool IsModalDialog
        {
            get => (bool)GetValue(IsModalDialogProperty);
            set => SetValue(IsModalDialogProperty, value);
        }

        /// <summary>
        /// Given to every OptRule built here, both to validate rule text and to turn it back into a
        /// rule string.
        /// </summary>
        public string lspecFile;

        /// <summary>
        /// Set to true before a request is raised, except for the plain Close request in
        /// SaveAndClose; while it is true, a modeless window refuses to close.
        /// </summary>
        public static readonly DependencyProperty WaitingForRevitProperty = DependencyProperty.Register(nameof(WaitingForRevit), typeof(bool), typeof(EditExtOpeningAutoDim), new PropertyMetadata());
        public bool WaitingForRevit
        {
            get => (bool)GetValue(WaitingForRevitProperty);
            set => SetValue(WaitingForRevitProperty, value);
        }

        /// <summary>
        /// Stays true until SaveAndClose clears it, so a close that arrives while it is still true
        /// did not come from the Close command or a save.
        /// </summary>
        public bool RedXClose = true;     // For cheap way to detect red X being pressed.
        /// <summary>
        /// These two flags are recomputed each time SaveCommand_CanExecute runs, so they hold the
        /// result of the most recent check of the Save button.
        /// </summary>
        public bool IsDirty = false;
        public bool IsValid = false;

        public static readonly DependencyProperty ErrorMessageProperty = DependencyProperty.Register(nameof(ErrorMessage), typeof(string), typeof(EditExtOpeningAutoDim));
        public string ErrorMessage
        {
            get => (string)GetValue(ErrorMessageProperty);
            set => SetValue(ErrorMessageProperty, value);
        }

        public static readonly DependencyProperty SelElemCountProperty = DependencyProperty.Register(nameof(SelElemCount), typeof(int), typeof(EditExtOpeningAutoDim));
        public int SelElemCount
        {
            get => (int)GetValue(SelElemCountProperty);
            set => SetValue(SelElemCountProperty, value);
        }

        public static readonly DependencyProperty EditOptProperty = DependencyProperty.Register(nameof(EditOpt), typeof(ExtOpeningAutoDim), typeof(EditExtOpeningAutoDim));
        public ExtOpeningAutoDim EditOpt
        {
            get => (ExtOpeningAutoDim)GetValue(EditOptProperty);
            set => SetValue(EditOptProperty, value);
        }

        /// <summary>
        /// The baseline for change detection; its conditions are compared with EditOpt's by index.
        /// </summary>
        public ExtOpeningAutoDim OriginalOpt;

        public static readonly DependencyProperty SelCondProperty = DependencyProperty.Register(nameof(SelCond), typeof(ExtOpeningAutoDimCond), typeof(EditExtOpeningAutoDim));
        public ExtOpeningAutoDimCond SelCond
        {
            get => (ExtOpeningAutoDimCond)GetValue(SelCondProperty);
            set => SetValue(SelCondProperty, value);
        }

        #endregion

        /// <summary>
        /// Clears the handler's cond so the request is not tied to any one condition, then asks
        /// Revit to refresh the labels.
        /// </summary>
        private void RefreshLabels()
        {
            Logger.LogDebug($"{nameof(EditExtOpeningAutoDim)}.{nameof(RefreshLabels)}");
            WaitingForRevit = true;
            EditOpt.m_Handler.cond = null;
            EditOpt.m_Handler.request = EditExtOpeningAutoDimRequest.RefreshLabels;
            EditOpt.m_ExEvent.Raise();
        }

        private void Window_Loaded(object sender, RoutedEventArgs e)
        {
            if (!IsModalDialog)
                RefreshLabels();
        }

        private void Window_Closing(object sender, System.ComponentModel.CancelEventArgs e)
        {
            if (!IsModalDialog)
            {
                if (WaitingForRevit)
                {
                    e.Cancel = true;
                }
                else if (RedXClose)     // Red X pressed?
                {
                    e.Cancel = true;
                    SaveAndClose();
                }
            }
        }

        private void Window_Closed(object sender, EventArgs e)
        {
            // Detaching the DataContext drops the bindings to this window's properties and
            // commands.
            DataContext = null;

            if (!IsModalDialog)
            {
                // Releases the external event and drops the references to it, so ExtApp.thisApp no
                // longer holds this window.
                EditOpt.m_ExEvent.Dispose();
                EditOpt.m_ExEvent = null;       // Help .NET garbage collector

                EditOpt.m_Handler = null;
                ExtApp.thisApp.EditExtOpeningAutoDim = null;
            }
        }

        private void SaveAndClose()
        {
            Logger.LogDebug($"{nameof(EditExtOpeningAutoDim)}.{nameof(SaveAndClose)}");

            // Cleared first, so a later Close on this window passes through Window_Closing without
            // being caught again as a red-X close.
            RedXClose = false;

            // The prompt appears only if the last Save check found valid changes; in any other
            // case, including a No answer, a Close request is raised without saving.
            if (IsDirty && IsValid && System.Windows.MessageBox.Show("Save changes to Exterio Opening Auto Dim?", "Save?", MessageBoxButton.YesNo, MessageBoxImage.Question) == MessageBoxResult.Yes)
            {
                // Each rule is rewritten in the form OptRule produces before the save request is
                // sent.
                foreach (ExtOpeningAutoDimCond cond in EditOpt.Conditions)
                    cond.Rule = new OptRule(lspecFile, cond.Rule).GetRuleString();

                WaitingForRevit = true;
                EditOpt.m_Handler.cond = null;
                EditOpt.m_Handler.request = EditExtOpeningAutoDimRequest.SaveAndClose;
                EditOpt.m_ExEvent.Raise();
                return;
            }
            else
            {
                EditOpt.m_Handler.cond = null;
                EditOpt.m_Handler.request = EditExtOpeningAutoDimRequest.Close;
                EditOpt.m_ExEvent.Raise();
            }
        }

        private void btnPickAnotherExtOpeningAutoDimOption_Click(object sender, RoutedEventArgs e)
        {
            Logger.LogDebug($"{nameof(EditExtOpeningAutoDim)}.{nameof(btnPickAnotherExtOpeningAutoDimOption_Click)}");
            WaitingForRevit = true;
            EditOpt.m_Handler.request = EditExtOpeningAutoDimRequest.PickAnotherExtOpeningAutoDimOpt;
            EditOpt.m_ExEvent.Raise();
        }

        #region AddCond

        public System.Windows.Input.ICommand AddCondCommand
        {
            get
            {
                return new RelayCommand(
                    o => AddCondCommand_Execute(), AddCondCommand_CanExecute);
            }
        }

        private bool AddCondCommand_CanExecute(object obj)
        {
            return true;
        }

        private void AddCondCommand_Execute()
        {
            Logger.LogDebug($"{nameof(EditExtOpeningAutoDim)}.{nameof(AddCondCommand_Execute)}");

            // A new condition starts with an empty rule and the first available view. It becomes
            // SelCond so the editor shows it at once.
            ExtOpeningAutoDimCond new_cond = new ExtOpeningAutoDimCond(EditOpt, "");
            if (EditOpt.Views.Count > 0) new_cond.SelView = EditOpt.Views[0];
            EditOpt.Conditions.Add(new_cond);
            SelCond = new_cond;
        }

        #endregion

        #region DelCond

        public System.Windows.Input.ICommand DelCondCommand
        {
            get
            {
                // The command parameter must be an ExtOpeningAutoDimCond, because it is cast
                // without a check.
                return new RelayCommand(
                    o => DelCondCommand_Execute((ExtOpeningAutoDimCond)o), DelCondCommand_CanExecute);
            }
        }

        private bool DelCondCommand_CanExecute(object obj)
        {
            // Only the number of conditions is checked; the parameter is not, so removing an item
            // that is not in the list does nothing.
            if (EditOpt.Conditions.Count > 0) return true;
            return false;
        }

        private void DelCondCommand_Execute(ExtOpeningAutoDimCond cond)
        {
            Logger.LogDebug($"{nameof(EditExtOpeningAutoDim)}.{nameof(DelCondCommand_Execute)}");
            EditOpt.Conditions.Remove(cond);
        }

        #endregion

        #region Save

        public System.Windows.Input.ICommand SaveCommand
        {
            get
            {
                return new RelayCommand(
                    o => SaveCommand_Execute(), o => SaveCommand_CanExecute());
            }
        }

        /// <summary>
        /// Returns true only when every condition is valid and something differs from OriginalOpt.
        /// The first test treats an empty EditOpt as unchanged when the original held one blank
        /// condition: no view, no flags and an empty rule.
        /// </summary>
        private bool SaveCommand_CanExecute()
        {
            // Is anything changed?
            if (EditOpt.Conditions.Count < 1 && OriginalOpt.Conditions.Count == 1
                    && (object)OriginalOpt.Conditions[0].ViewId == null
                    && !OriginalOpt.Conditions[0].IsFront && !OriginalOpt.Conditions[0].IsBack
                    && !OriginalOpt.Conditions[0].IsLeft && !OriginalOpt.Conditions[0].IsRight
                    && !OriginalOpt.Conditions[0].DimLeft && !OriginalOpt.Conditions[0].DimRight 
                    && !OriginalOpt.Conditions[0].DimCenter
                    && string.IsNullOrEmpty(OriginalOpt.Conditions[0].Rule))
            {
                IsDirty = false;
                IsValid = true;
                ErrorMessage = "";
                return false;
            }

            // Validate dialog data
            foreach (ExtOpeningAutoDimCond cond in EditOpt.Conditions)
            {
                // Checks run in order: view, then orientation, then reference, then rule. The
                // first failure sets ErrorMessage and returns, and IsDirty keeps its earlier
                // value.
                if (cond.SelView is null)
                {
                    IsValid = false;
                    ErrorMessage = "Please select a View.";
                    return false;
                }

                if (!cond.IsFront && !cond.IsBack && !cond.IsLeft && !cond.IsRight)
                {
                    IsValid = false;
                    ErrorMessage = "Please select an Orientation.";
                    return false;
                }

                if (!cond.DimLeft && !cond.DimRight && !cond.DimCenter)
                {
                    IsValid = false;
                    ErrorMessage = "Please select a Reference.";
                    return false;
                }

                // ValidRule returns null for a valid rule; otherwise it returns the part of the
                // rule near the error, which is shown to the user.
                OptRule optRule = new OptRule(lspecFile, cond.Rule);
                RulePart part = optRule.ValidRule(lspecFile);
                if (part != null)
                {
                    IsValid = false;
                    ErrorMessage = "Rule error near ' " + part.DisplayText + " '";
                    return false;
                }
            }

            // Check for differences 
            bool differenceFound = false;
            // Conditions are matched by position, so reordering them counts as a change. Rules are
            // compared trimmed and in lower case, so "Width " and "width" are equal. cond.SelView
            // cannot be null here because the checks above returned first, and an original with no
            // view always counts as different.
            if (EditOpt.Conditions.Count == OriginalOpt.Conditions.Count)
            {
                for (int x = 0; x <= EditOpt.Conditions.Count - 1; x++)
                {
                    ExtOpeningAutoDimCond cond = EditOpt.Conditions[x];
                    ExtOpeningAutoDimCond oCond = OriginalOpt.Conditions[x];
                    if (oCond.SelView is null || cond.SelView.Id.Value != oCond.SelView.Id.Value
                            || cond.IsFront != oCond.IsFront
                            || cond.IsBack != oCond.IsBack
                            || cond.IsLeft != oCond.IsLeft
                            || cond.IsRight != oCond.IsRight
                            || cond.DimLeft != oCond.DimLeft
                            || cond.DimRight != oCond.DimRight
                            || cond.DimCenter != oCond.DimCenter
                            || cond.Rule.ToLower().Trim() != oCond.Rule.ToLower().Trim())
                    {
                        differenceFound = true;
                        break;
                    }
                }
            }

            // A different number of conditions always makes the option dirty, even when no
            // compared field changed.
            if (!differenceFound && EditOpt.Conditions.Count == OriginalOpt.Conditions.Count)
            {
                IsDirty = false;
                IsValid = true;
                ErrorMessage = "";
                return false;
            }

            IsDirty = true;
            IsValid = true;
            ErrorMessage = "";
            return true;
        }

        private void SaveCommand_Execute()
        {
            Logger.LogDebug($"{nameof(EditExtOpeningAutoDim)}.{nameof(SaveCommand_Execute)}");

            // Remove whitespace and other artifacts from rule strings
            foreach (ExtOpeningAutoDimCond cond in EditOpt.Conditions)
                cond.Rule = new OptRule(lspecFile, cond.Rule).GetRuleString();

            // In modal mode the caller receives DialogResult true and reads the normalized
            // EditOpt; in modeless mode Revit handles the Save request.
            if (IsModalDialog)
            {
                DialogResult = true;
                Close();
            }
            else
            {
                WaitingForRevit = true;
                EditOpt.m_Handler.cond = null;
                EditOpt.m_Handler.request = EditExtOpeningAutoDimRequest.Save;
                EditOpt.m_ExEvent.Raise();
            }
        }

        #endregion

        #region Close

        public System.Windows.Input.ICommand CloseCommand
        {
            get
            {
                return new RelayCommand(
                    o => CloseCommand_Execute(), o => CloseCommand_CanExecute());
            }
        }

        private bool CloseCommand_CanExecute()
        {
            // Simply close.  No unsaved changes check here.  That is done
            // in the window closing event.
            return true;
        }

        private void CloseCommand_Execute()
        {
            Logger.LogDebug($"{nameof(EditExtOpeningAutoDim)}.{nameof(CloseCommand_Execute)}");
            // In modeless mode, Close goes through SaveAndClose, so unsaved valid changes still
            // bring up the save prompt.
            if (IsModalDialog)
            {
                DialogResult = false;
                Close();
            }
            else
            {
                SaveAndClose();
            }
        }

        #endregion

        public EditExtOpeningAutoDim()
        {
            InitializeComponent();

            // SelCond is set to Conditions[0], so a new ExtOpeningAutoDim must hold at least one
            // condition, or this index throws.
            EditOpt = new ExtOpeningAutoDim();
            OriginalOpt = new ExtOpeningAutoDim();
            SelCond = EditOpt.Conditions[0];

            // The XAML binds straight to this window's dependency properties and command
            // properties.
            DataContext = this;
        }
    }
}
