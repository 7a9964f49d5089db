/*
 * Code-behind for a WPF window that edits a property option's conditions (rule, chosen property,
 * value) and compares them with a copy held in OriginalOpt. It runs either as a modal dialog,
 * which ends with a DialogResult, or as a modeless form. The modeless form does not change the
 * Revit model itself: each model action sets EditOpt.m_Handler.request and then raises
 * EditOpt.m_ExEvent, so Revit runs the handler later in an API context. WaitingForRevit is set
 * before such requests and blocks closing. SaveCommand_CanExecute leaves IsDirty, IsValid and
 * ErrorMessage behind for the close path and the bindings.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;
using GarbeRen.DataIsolation;
using GarbeRen.Revit.Models;

namespace GarbeRen.Revit.Views
{
    /// <summary>
    /// Interaction logic for EditPropertyOpt.xaml
    /// </summary>
    public partial class EditPropertyOpt : Window
    {
        public View ActiveView = null;
        /// <summary>
        /// Passed with each rule to OptRule when rules are normalised and validated; the
        /// constructor leaves it null, so it must be set before those commands run.
        /// </summary>
        public string lspecFile = null;
        /// <summary>
        /// True until SaveAndClose runs, so Window_Closing sends a close through the save prompt
        /// only once. After that, Close passes straight through.
        /// </summary>
        public bool RedXClose = true;
        /// <summary>
        /// IsDirty and IsValid are only recomputed when WPF evaluates SaveCommand_CanExecute, so
        /// SaveAndClose sees their values from the last evaluation.
        /// </summary>
        public bool IsDirty = false;
        public bool IsValid = false;
        /// <summary>
        /// Baseline that SaveCommand_CanExecute compares EditOpt with, row by row; it is expected
        /// to hold its own condition objects, not the ones being edited.
        /// </summary>
        public PropertyOpt OriginalOpt = null;

        /// <summary>
        /// Registered as dependency properties so that XAML bindings on this window, the
        /// DataContext, are told when the values change.
        /// </summary>
        public static readonly DependencyProperty IsActiveViewPropertyOptProperty = 
                            DependencyProperty.Register("IsActiveViewPropertyOpt", typeof(bool), typeof(EditPropertyOpt));
        public bool IsActiveViewPropertyOpt
        {
            get => (bool)GetValue(IsActiveViewPropertyOptProperty);
            set => SetValue(IsActiveViewPropertyOptProperty, value);
        }

        public static readonly DependencyProperty IsModalDialogProperty =
                            DependencyProperty.Register("IsModalDialog", typeof(bool), typeof(EditPropertyOpt));
        public bool IsModalDialog
        {
            get => (bool)GetValue(IsModalDialogProperty);
            set => SetValue(IsModalDialogProperty, value);
        }

        /// <summary>
        /// While true, the modeless window refuses to close. Every code path shown here only sets
        /// it to true.
        /// </summary>
        public static readonly DependencyProperty WaitingForRevitProperty = 
                            DependencyProperty.Register("WaitingForRevit", typeof(bool), typeof(EditPropertyOpt));
        public bool WaitingForRevit
        {
            get => (bool)GetValue(WaitingForRevitProperty);
            set => SetValue(WaitingForRevitProperty, value);
        }

        /// <summary>
        /// Empty when the form is valid, otherwise the message from the first check that failed in
        /// SaveCommand_CanExecute.
        /// </summary>
        public static readonly DependencyProperty ErrorMessageProperty = 
                            DependencyProperty.Register("ErrorMessage", typeof(string), typeof(EditPropertyOpt));
        public string ErrorMessage
        {
            get => (string)GetValue(ErrorMessageProperty);
            set => SetValue(ErrorMessageProperty, value);
        }

        public static readonly DependencyProperty SelElemCountProperty = 
                            DependencyProperty.Register("SelElemCount", typeof(int), typeof(EditPropertyOpt));
        public int SelElemCount
        {
            get => (int)GetValue(SelElemCountProperty);
            set => SetValue(SelElemCountProperty, value);
        }

        public static readonly DependencyProperty EditOptProperty = 
                            DependencyProperty.Register("EditOpt", typeof(PropertyOpt), typeof(EditPropertyOpt));
        public PropertyOpt EditOpt 
        { 
            get => (PropertyOpt)GetValue(EditOptProperty);
            set => SetValue(EditOptProperty, value);
        }
        /// <summary>
        /// Asks the Revit-side handler to refresh labels. It returns at once; the work runs when
        /// Revit processes the raised external event.
        /// </summary>
        private void RefreshLabels()
        {
            Logger.LogDebug($"{nameof(EditPropertyOpt)}.{nameof(RefreshLabels)}");

            //  Wait
            WaitingForRevit = true;

            // Refresh labels
            EditOpt.m_Handler.request = EditPropertyOptRequest.RefreshLabels;
            EditOpt.m_ExEvent.Raise();
        }

        #region Window events

        /// <summary>
        /// Only the modeless form uses the external event at load; a modal dialog skips the
        /// refresh.
        /// </summary>
        private void Window_Loaded(object sender, RoutedEventArgs e)
        {
            //  Modeless form  
            if (!IsModalDialog)
                RefreshLabels();
        }

        /// <summary>
        /// For the modeless form, closing is cancelled while a Revit request is pending. A first
        /// close (red X or Close) is cancelled too and sent to SaveAndClose, which asks about
        /// saving and raises a Save/Close request instead.
        /// </summary>
        private void Window_Closing(object sender, System.ComponentModel.CancelEventArgs e)
        {
            //  Modeless form
            if (!IsModalDialog)
            {
                // Waiting for Revit?
                if (WaitingForRevit)
                {
                    e.Cancel = true;
                    return;
                }
                // Red X?
                if (RedXClose)
                {
                    e.Cancel = true;
                    SaveAndClose();
                }
            }
        }

        /// <summary>
        /// Releases the external event and handler, and clears the application's reference to this
        /// window, so a new modeless form can be created. The modal path leaves them alone.
        /// </summary>
        private void Window_Closed(object sender, EventArgs e)
        {
            //  Data context
            this.DataContext = null;

            //  Modeless form
            if (!IsModalDialog)
            {
                EditOpt.m_ExEvent.Dispose();
                EditOpt.m_ExEvent = null;
                EditOpt.m_Handler = null;
                ExtApp.thisApp.EditPropertyOpt = null;
            }
        }
        #endregion

        /// <summary>
        /// Clears RedXClose first, so the close that follows is not intercepted again. The user is
        /// asked only when there are valid unsaved changes. "Yes" normalises every rule and raises
        /// SaveAndClose. "No", or nothing to save, raises a plain Close request. WaitingForRevit is
        /// set only on the save path.
        /// </summary>
        private void SaveAndClose()
        {
            Logger.LogDebug($"{nameof(EditPropertyOpt)}.{nameof(SaveAndClose)}");

            // Save and Close
            RedXClose = false;
            if (IsDirty && IsValid)
            {
                if (MessageBox.Show("Save changes to Property Option?",
                                    "Save?",
                                    MessageBoxButton.YesNo,
                                    MessageBoxImage.Question) == MessageBoxResult.Yes)
                {
                    //  Last chance to update model
                    foreach (PropertyOptCond r in EditOpt.Conditions)
                    {
                        // Round-trips each rule through OptRule so the stored text is in the form
                        // GetRuleString produces.
                        var or = new GarbeRen.Common.Models.OptRule(lspecFile, r.Rule);
                        r.Rule = or.GetRuleString();
                    }

                    //  Save
                    WaitingForRevit = true;
                    EditOpt.m_Handler.request = EditPropertyOptRequest.SaveAndClose;
                    EditOpt.m_ExEvent.Raise();
                }
                else
                {
                    //  Close only
                    EditOpt.m_Handler.request = EditPropertyOptRequest.Close;
                    EditOpt.m_ExEvent.Raise();
                }
            }
            else
            {
                //  Close only
                EditOpt.m_Handler.request = EditPropertyOptRequest.Close;
                EditOpt.m_ExEvent.Raise();
            }
        }

        /// <summary>
        /// Hands the switch to another property option to the Revit handler and blocks closing
        /// until that request is done.
        /// </summary>
        private void btnPickAnotherPropertyOption_Click(object sender, RoutedEventArgs e)
        {
            Logger.LogDebug($"{nameof(EditPropertyOpt)}.{nameof(btnPickAnotherPropertyOption_Click)}");

            //  Wait
            WaitingForRevit = true;

            // Update model
            EditOpt.m_Handler.request = EditPropertyOptRequest.PickAnotherPropertyOpt;
            EditOpt.m_ExEvent.Raise();
        }
        #region AddCond

        /// <summary>
        /// Each read of a command property returns a new RelayCommand instance bound to this
        /// window's methods.
        /// </summary>
        public System.Windows.Input.ICommand AddCondCommand
        {
            get
            {
                return new RelayCommand((a) => AddCondCommand_Execute(), AddCondCommand_CanExecute);
            }
        }

        private bool AddCondCommand_CanExecute(object obj)
        {
            //  Always add
            return true;
        }

        /// <summary>
        /// The new condition starts with an empty rule and the first entry of EditOpt.Properties as
        /// its property, so Properties must not be empty. Selecting it lets the user edit it at
        /// once.
        /// </summary>
        private void AddCondCommand_Execute()
        {
            Logger.LogDebug($"{nameof(EditPropertyOpt)}.{nameof(AddCondCommand_Execute)}");

            //  Add and Select the new cond
            PropertyOptCond c = new PropertyOptCond(EditOpt, "");
            c.SelProperty = EditOpt.Properties[0];
            EditOpt.Conditions.Add(c);
            EditOpt.SelCond = c;
        }
        #endregion

        #region DelCond

        public System.Windows.Input.ICommand DelCondCommand
        {
            get
            {
                return new RelayCommand((a) => DelCondCommand_Execute(a as PropertyOptCond), DelCondCommand_CanExecute);
            }
        }

        /// <summary>
        /// Deleting is allowed whenever at least one condition exists, including the last one.
        /// </summary>
        private bool DelCondCommand_CanExecute(object obj)
        {
            //  Enabled if we have at least one condition
            if (EditOpt.Conditions.Count > 0)
                return true;

            return false;
        }

        /// <summary>
        /// The command parameter is cast to PropertyOptCond; any other parameter becomes null.
        /// </summary>
        private void DelCondCommand_Execute(PropertyOptCond cond)
        {
            Logger.LogDebug($"{nameof(EditPropertyOpt)}.{nameof(DelCondCommand_Execute)}");

            //  Delete
            EditOpt.Conditions.Remove(cond);
        }
        #endregion


        #region Save

        public System.Windows.Input.ICommand SaveCommand
        {
            get
            {
                return new RelayCommand((a) => SaveCommand_Execute(), (a) => SaveCommand_CanExecute());
            }
        }

        /// <summary>
        /// Returns true only when EditOpt differs from OriginalOpt and every condition passes
        /// validation. As a side effect it sets IsDirty, IsValid and ErrorMessage for the close
        /// path and the view.
        /// </summary>
        private bool SaveCommand_CanExecute()
        {
            //  Enabled if
            //      (1) EditOpt content != original content

            //  Empty Opt ?
            if ((EditOpt.Conditions.Count < 1) &&
                (OriginalOpt.Conditions.Count == 1) &&
                string.IsNullOrEmpty(OriginalOpt.Conditions[0].Rule))
            {
                // Yes, save allowed but not dirty
                IsDirty = false;
                IsValid = true;
                ErrorMessage = "";
                return false;
            }

            //  Dirty ?
            bool isDirty = false;
            // A different condition count is dirty without comparing rows. With equal counts, rows
            // are compared by position, so reordering conditions counts as a change.
            if (EditOpt.Conditions.Count == OriginalOpt.Conditions.Count)
            {
                // Content could be the same, compare
                for (int rowIx = 0; rowIx <= EditOpt.Conditions.Count - 1; rowIx++)
                {
                    //  Compare condition
                    if (string.CompareOrdinal(EditOpt.Conditions[rowIx].Rule.ToLower().Trim(), OriginalOpt.Conditions[rowIx].Rule.ToLower().Trim()) != 0)
                    {
                        isDirty = true;
                        break;
                    }
                    // Ids match when both are null or both have the same Value; exactly one null
                    // counts as a change. ElementId below uses the same rule.
                    if (EditOpt.Conditions[rowIx].ParameterId != null &&
                        OriginalOpt.Conditions[rowIx].ParameterId != null)
                    {
                        if (EditOpt.Conditions[rowIx].ParameterId.Value != OriginalOpt.Conditions[rowIx].ParameterId.Value)
                        {
                            isDirty = true;
                            break;
                        }
                    }
                    else if ((EditOpt.Conditions[rowIx].ParameterId == null &&
                              OriginalOpt.Conditions[rowIx].ParameterId != null) ||
                             (EditOpt.Conditions[rowIx].ParameterId != null &&
                              OriginalOpt.Conditions[rowIx].ParameterId == null))
                    {
                        isDirty = true;
                        break;
                    }
                    if (EditOpt.Conditions[rowIx].ElementId != null &&
                        OriginalOpt.Conditions[rowIx].ElementId != null)
                    {
                        if (EditOpt.Conditions[rowIx].ElementId.Value != OriginalOpt.Conditions[rowIx].ElementId.Value)
                        {
                            isDirty = true;
                            break;
                        }
                    }
                    else if ((EditOpt.Conditions[rowIx].ElementId == null &&
                              OriginalOpt.Conditions[rowIx].ElementId != null) ||
                             (EditOpt.Conditions[rowIx].ElementId != null &&
                              OriginalOpt.Conditions[rowIx].ElementId == null))
                    {
                        isDirty = true;
                        break;
                    }
                    // A null OptValue compares as an empty string, so null versus "" is not a
                    // change.
                    if (string.CompareOrdinal(EditOpt.Conditions[rowIx].OptValue ?? "", OriginalOpt.Conditions[rowIx].OptValue ?? "") != 0)
                    {
                        isDirty = true;
                        break;
                    }
                }
                if (!isDirty)
                {
                    // Not dirty
                    IsDirty = false;
                    IsValid = true;
                    ErrorMessage = "";
                    return false;
                }
                IsDirty = true;
            }
            else
            {
                // Not the same = Dirty
                IsDirty = true;
            }

            //  Valid ? Validate values before enable Save
            foreach (PropertyOptCond r in EditOpt.Conditions)
            {
                //  
                // Empty Conds not accepted
                //  
                if (string.IsNullOrEmpty(r.Rule))
                {
                    // Error Red
                    IsValid = false;
                    ErrorMessage = "'Rule' cannot be empty.";
                    return false;
                }

                //  
                //  Check Rule errors
                //  
                var or = new GarbeRen.Common.Models.OptRule(lspecFile, r.Rule);
                // A non-null result is the rule part where parsing failed, and its DisplayText is
                // shown in the message.
                GarbeRen.Common.Models.RulePart rpError = or.ValidRule(lspecFile);
                if (rpError != null)
                {
                    // Error Red
                    IsValid = false;
                    ErrorMessage = "Rule error near ' " + rpError.DisplayText + " '";
                    return false;
                }

                //  
                // Check empty Value
                //  
                if (r.SelProperty == null || r.SelProperty.Parameter == null)
                {
                    IsValid = false;
                    ErrorMessage = "Please select a Property.";
                    return false;
                }

                // Element Id properties need the Elem Value
                if (r.SelProperty.Parameter.StorageType == StorageType.ElementId &&
                    r.SelElemValue == null)
                {
                    IsValid = false;
                    ErrorMessage = "Please specify optional Property value.";
                    return false;
                }

                // Strings and Numbers need the OptValue
                if (r.SelProperty.Parameter.StorageType != StorageType.ElementId &&
                    string.IsNullOrEmpty(r.OptValue))
                {
                    IsValid = false;
                    ErrorMessage = "Please specify optional Property value.";
                    return false;
                }
            }

            //  
            // Valid Form
            //  
            IsValid = true;
            ErrorMessage = "";
            return true;
        }

        /// <summary>
        /// Normalises every rule first. A modal dialog then closes with DialogResult true and
        /// leaves the save to its caller. The modeless form raises a Save request and stays open.
        /// </summary>
        private void SaveCommand_Execute()
        {
            Logger.LogDebug($"{nameof(EditPropertyOpt)}.{nameof(SaveCommand_Execute)}");

            //  Update values only (Rule and Value) so that other props don't get lost
            foreach (PropertyOptCond r in EditOpt.Conditions)
            {
                var or = new GarbeRen.Common.Models.OptRule(lspecFile, r.Rule);
                r.Rule = or.GetRuleString();
            }

            if (IsModalDialog)
            {
                // Close Modal form with OK result
                this.DialogResult = true;
                this.Close();
            }
            else
            {
                //  Update model
                WaitingForRevit = true;
                EditOpt.m_Handler.request = EditPropertyOptRequest.Save;
                EditOpt.m_ExEvent.Raise();
            }
        }
        #endregion

        #region Close

        public System.Windows.Input.ICommand CloseCommand
        {
            get
            {
                return new RelayCommand((a) => CloseCommand_Execute(), (a) => CloseCommand_CanExecute());
            }
        }

        private bool CloseCommand_CanExecute()
        {
            return true;
        }

        /// <summary>
        /// A modal dialog closes with DialogResult false and discards the edits. The modeless form
        /// goes through the same save prompt as the red X.
        /// </summary>
        private void CloseCommand_Execute()
        {
            Logger.LogDebug($"{nameof(EditPropertyOpt)}.{nameof(CloseCommand_Execute)}");

            if (IsModalDialog)
            {
                // Close Modal form with Cancel result
                this.DialogResult = false;
                this.Close();
            }
            else
            {
                //  Save and close
                SaveAndClose();
            }
        }
        #endregion

        /// <summary>
        /// EditOpt and OriginalOpt start as empty options, and lspecFile, IsModalDialog and the
        /// external event come from the caller before the window is used. DataContext = this lets
        /// the XAML bind to these properties and commands.
        /// </summary>
        public EditPropertyOpt(View v)
        {
            // Initialize values
            InitializeComponent();

            //  Class variables
            ActiveView = v;

            // Edit model conditions
            EditOpt = new PropertyOpt(null);
            OriginalOpt = new PropertyOpt(null);

            //  Data context
            this.DataContext = this;
        }
    }
}
