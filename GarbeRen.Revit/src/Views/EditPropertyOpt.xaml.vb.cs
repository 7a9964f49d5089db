/*
 * A WPF window edits the list of conditions of a property option (rule, property and value per
 * condition) against a Revit view. It works in one of two modes. In the modeless mode it sends
 * each action (refresh labels, save, save and close, close, pick another option) to Revit by
 * setting a request on the handler stored in EditOpt and raising its external event.
 * WaitingForRevit is raised at the same time, and closing is blocked while it is set. In the modal
 * mode, used from a wizard, Save and Close just set DialogResult. The Save command's can-execute
 * check compares EditOpt with OriginalOpt to set IsDirty, then validates each condition to set
 * IsValid and ErrorMessage, and SaveAndClose relies on those flags.
 */
using System;
using Autodesk.Revit.DB;
using GarbeRen.Common.Models;
using GarbeRen.Revit.Helpers;
using GarbeRen.Revit.Models;
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;
using System.CodeDom.Compiler;
using System.ComponentModel;
using System.Runtime.CompilerServices;
using System.Windows;
using Window = System.Windows.Window;


namespace GarbeRen.Revit.Views
{
    public partial class EditPropertyOpt : Window
    {
        public View ActiveView;
        /// <summary>
        /// Passed to every OptRule built here and to ValidRule, so it has to be set before any rule
        /// is validated or rewritten.
        /// </summary>
        public string lspecFile;
        /// <summary>
        /// Baseline for change detection; SaveCommand_CanExecute compares its conditions with
        /// EditOpt's by index, so reordering conditions counts as a change.
        /// </summary>
        public PropertyOpt OriginalOpt;

        /// <summary>
        /// Registered without metadata, so the value is false until a caller sets it; the same
        /// holds for the other bool and int properties below.
        /// </summary>
        public static readonly System.Windows.DependencyProperty IsActiveViewPropertyOptProperty = DependencyProperty.Register("IsActiveViewPropertyOpt", typeof(bool), typeof(EditPropertyOpt));

        public bool IsActiveViewPropertyOpt
        {
            get
            {
                return Conversions.ToBoolean(base.GetValue(IsActiveViewPropertyOptProperty));
            }

            set
            {
                base.SetValue(IsActiveViewPropertyOptProperty, value);
            }
        }

        public static readonly System.Windows.DependencyProperty IsModalDialogProperty = DependencyProperty.Register("IsModalDialog", typeof(bool), typeof(EditPropertyOpt));

        public bool IsModalDialog
        {
            get
            {
                return Conversions.ToBoolean(base.GetValue(IsModalDialogProperty));
            }

            set
            {
                base.SetValue(IsModalDialogProperty, value);
            }
        }

        /// <summary>
        /// Set to true before each request raised to Revit; Window_Closing refuses to close the
        /// modeless window while it is true.
        /// </summary>
        public static readonly System.Windows.DependencyProperty WaitingForRevitProperty = DependencyProperty.Register("WaitingForRevit", typeof(bool), typeof(EditPropertyOpt));

        public bool WaitingForRevit
        {
            get
            {
                return Conversions.ToBoolean(base.GetValue(WaitingForRevitProperty));
            }

            set
            {
                base.SetValue(WaitingForRevitProperty, value);
            }
        }

        /// <summary>
        /// Has no default, so it reads as null until SaveCommand_CanExecute first writes either ""
        /// or an error text.
        /// </summary>
        public static readonly System.Windows.DependencyProperty ErrorMessageProperty = DependencyProperty.Register("ErrorMessage", typeof(string), typeof(EditPropertyOpt));

        public string ErrorMessage
        {
            get
            {
                return Conversions.ToString(base.GetValue(ErrorMessageProperty));
            }

            set
            {
                base.SetValue(ErrorMessageProperty, value);
            }
        }

        public static readonly System.Windows.DependencyProperty SelElemCountProperty = DependencyProperty.Register("SelElemCount", typeof(int), typeof(EditPropertyOpt));

        public int SelElemCount
        {
            get
            {
                return Conversions.ToInteger(base.GetValue(SelElemCountProperty));
            }

            set
            {
                base.SetValue(SelElemCountProperty, value);
            }
        }


        /// <summary>
        /// Working copy being edited; in the modeless mode it also carries m_Handler and m_ExEvent,
        /// through which every request reaches Revit.
        /// </summary>
        public static readonly System.Windows.DependencyProperty EditOptProperty = DependencyProperty.Register("EditOpt", typeof(PropertyOpt), typeof(EditPropertyOpt));

        public PropertyOpt EditOpt
        {
            get
            {
                return (PropertyOpt)base.GetValue(EditOptProperty);
            }
            set
            {
                base.SetValue(EditOptProperty, value);
            }
        }

        /// <summary>
        /// The request has to be stored on the handler before Raise, because the handler reads it
        /// when Revit runs the event.
        /// </summary>
        private void RefreshLabels()
        {
            Logger.LogDebug($"{nameof(EditPropertyOpt)}.{nameof(RefreshLabels)}");
            WaitingForRevit = true;
            EditOpt.m_Handler.request = EditPropertyOptRequest.RefreshLabels;
            EditOpt.m_ExEvent.Raise();
        }

        /// <summary>
        /// Only the modeless window asks Revit for labels when it loads; the modal window has no
        /// external event in use here.
        /// </summary>
        private void Window_Loaded(object sender, RoutedEventArgs e)
        {
            if (!IsModalDialog)
                RefreshLabels();
        }

        /// <summary>
        /// In the modeless mode, a close from the title bar is cancelled and routed through
        /// SaveAndClose. SaveAndClose clears RedXClose, so a later Close call on the window passes
        /// through instead of re-entering this path.
        /// </summary>
        private void Window_Closing(object sender, System.ComponentModel.CancelEventArgs e)
        {
            if (!IsModalDialog)
            {
                if (WaitingForRevit)
                {
                    e.Cancel = true;
                    return;
                }

                if (RedXClose)
                {
                    e.Cancel = true;
                    SaveAndClose();
                }
            }
        }

        /// <summary>
        /// Disposes the external event before dropping the references, and clears the application's
        /// pointer to this window so a new one can be opened.
        /// </summary>
        private void Window_Closed(object sender, EventArgs e)
        {
            DataContext = null;
            if (!IsModalDialog)
            {
                EditOpt.m_ExEvent.Dispose();
                EditOpt.m_ExEvent = null;
                EditOpt.m_Handler = null;
                ExtApp.thisApp.EditPropertyOpt = null;
            }
        }


        /// <summary>
        /// True from the constructor until SaveAndClose runs; it marks that closing has not yet
        /// gone through the save prompt.
        /// </summary>
        public bool RedXClose;
        /// <summary>
        /// IsDirty and IsValid are only recomputed in SaveCommand_CanExecute, so SaveAndClose acts
        /// on their values from the last can-execute evaluation.
        /// </summary>
        public bool IsDirty;
        public bool IsValid;
        /// <summary>
        /// Prompts only when there are valid unsaved changes. On Yes it rewrites each rule and
        /// requests SaveAndClose. If the option is clean or invalid, or the user answers No, it
        /// requests a plain Close without setting WaitingForRevit.
        /// </summary>
        private void SaveAndClose()
        {
            Logger.LogDebug($"{nameof(EditPropertyOpt)}.{nameof(SaveAndClose)}");
            RedXClose = false;
            if (IsDirty && IsValid && MessageBox.Show("Save changes to Property Option?", "Save?", MessageBoxButton.YesNo, MessageBoxImage.Question) == MessageBoxResult.Yes)
            {
                // Each rule is re-emitted through OptRule.GetRuleString, so Revit receives the
                // normalized form of what the user typed.
                foreach (var cond in EditOpt.Conditions)
                    cond.Rule = new OptRule(lspecFile, cond.Rule).GetRuleString();
                WaitingForRevit = true;
                EditOpt.m_Handler.request = EditPropertyOptRequest.SaveAndClose;
                EditOpt.m_ExEvent.Raise();
            }
            else
            {
                EditOpt.m_Handler.request = EditPropertyOptRequest.Close;
                EditOpt.m_ExEvent.Raise();
            }
        }

        private void btnPickAnotherPropertyOption_Click(object sender, RoutedEventArgs e)
        {
            Logger.LogDebug($"{nameof(EditPropertyOpt)}.{nameof(btnPickAnotherPropertyOption_Click)}");
            WaitingForRevit = true;
            EditOpt.m_Handler.request = EditPropertyOptRequest.PickAnotherPropertyOpt;
            EditOpt.m_ExEvent.Raise();
        }


        /// <summary>
        /// Each read builds a new RelayCommand, so the command object is not shared between
        /// bindings.
        /// </summary>
        public System.Windows.Input.ICommand AddCondCommand
        {
            get
            {
                return new RelayCommand(new System.Action<object>(obj => this.AddCondCommand_Execute()), AddCondCommand_CanExecute);
            }
        }

        private bool AddCondCommand_CanExecute(object obj)
        {
            return true;
        }

        /// <summary>
        /// The new condition starts with an empty rule and the first available property selected,
        /// which requires EditOpt.Properties to have at least one entry. It is then made the
        /// selected condition.
        /// </summary>
        private void AddCondCommand_Execute()
        {
            Logger.LogDebug($"{nameof(EditPropertyOpt)}.{nameof(AddCondCommand_Execute)}");
            var c = new PropertyOptCond(EditOpt, "");
            c.SelProperty = EditOpt.Properties[0];
            EditOpt.Conditions.Add(c);
            EditOpt.SelCond = c;
        }

        public System.Windows.Input.ICommand DelCondCommand
        {
            get
            {
                return new RelayCommand(new System.Action<object>(obj => this.DelCondCommand_Execute((PropertyOptCond)obj)), DelCondCommand_CanExecute);
            }
        }

        /// <summary>
        /// Checks only that some condition exists; the command parameter is not inspected.
        /// </summary>
        private bool DelCondCommand_CanExecute(object obj)
        {
            if (EditOpt.Conditions.Count > 0)
                return true;

            return false;
        }

        private void DelCondCommand_Execute(PropertyOptCond cond)
        {
            Logger.LogDebug($"{nameof(EditPropertyOpt)}.{nameof(DelCondCommand_Execute)}");
            // Removing a condition that is not in the list leaves the list unchanged.
            EditOpt.Conditions.Remove(cond);
        }


        public System.Windows.Input.ICommand SaveCommand
        {
            get
            {
                return new RelayCommand(new System.Action<object>(obj => this.SaveCommand_Execute()), obj => this.SaveCommand_CanExecute());
            }
        }

        private bool SaveCommand_CanExecute()
        {
            // Special case
            if (EditOpt.Conditions.Count < 1 && OriginalOpt.Conditions.Count == 1 && string.IsNullOrEmpty(OriginalOpt.Conditions[0].Rule))
            {
                // ignore
                IsDirty = false;
                IsValid = true;
                ErrorMessage = "";
                return false;
            }

            // Check for unsaved changes
            bool UnsavedChanges = false;
            // Field-by-field comparison runs only when both lists have the same length; for
            // example, 2 original conditions and 3 edited ones mark the option dirty without
            // entering the loop.
            if (EditOpt.Conditions.Count == OriginalOpt.Conditions.Count)
            {
                for (int i = 0, loopTo = EditOpt.Conditions.Count - 1; i <= loopTo; i++)
                {
                    // Rules are compared lower-cased and trimmed, so "A = 1 " and "a = 1" count as
                    // unchanged.
                    if (EditOpt.Conditions[i].Rule.ToLower().Trim() != OriginalOpt.Conditions[i].Rule.ToLower().Trim())
                    {
                        UnsavedChanges = true;
                        break;
                    }

                    // The operators & and | are non-short-circuit, and & binds tighter than |. IDs
                    // with equal Value match, and two null IDs also match, while one null and one
                    // set counts as a change. The same pattern follows for ElementId.
                    if (EditOpt.Conditions[i].ParameterId is not null & OriginalOpt.Conditions[i].ParameterId is not null)
                    {
                        if (EditOpt.Conditions[i].ParameterId.Value != OriginalOpt.Conditions[i].ParameterId.Value)
                        {
                            UnsavedChanges = true;
                            break;
                        }
                    }
                    else if (EditOpt.Conditions[i].ParameterId is null & OriginalOpt.Conditions[i].ParameterId is not null | EditOpt.Conditions[i].ParameterId is not null & OriginalOpt.Conditions[i].ParameterId is null)
                    {
                        UnsavedChanges = true;
                        break;
                    }

                    if (EditOpt.Conditions[i].ElementId is not null & OriginalOpt.Conditions[i].ElementId is not null)
                    {
                        if (EditOpt.Conditions[i].ElementId.Value != OriginalOpt.Conditions[i].ElementId.Value)
                        {
                            UnsavedChanges = true;
                            break;
                        }
                    }
                    else if (EditOpt.Conditions[i].ElementId is null & OriginalOpt.Conditions[i].ElementId is not null | EditOpt.Conditions[i].ElementId is not null & OriginalOpt.Conditions[i].ElementId is null)
                    {
                        UnsavedChanges = true;
                        break;
                    }

                    // A case-sensitive binary comparison; the VisualBasic CompareString treats
                    // null and "" as equal.
                    if (Operators.CompareString(EditOpt.Conditions[i].OptValue, OriginalOpt.Conditions[i].OptValue, false) != 0)
                    {
                        UnsavedChanges = true;
                        break;
                    }
                }

                // No difference was found, so there is nothing to save: the state is reset to
                // clean and valid, and the Save button is disabled.
                if (!UnsavedChanges)
                {
                    IsDirty = false;
                    IsValid = true;
                    ErrorMessage = "";
                    return false;
                }
                else
                    IsDirty = true;
            }
            else
                IsDirty = true;

            // Check for errors
            foreach (var cond in EditOpt.Conditions)
            {
                // Validation stops at the first failing condition, so ErrorMessage describes only
                // that one.
                if (string.IsNullOrEmpty(cond.Rule))
                {
                    IsValid = false;
                    ErrorMessage = "'Rule' cannot be empty.";
                    return false;
                }

                // ValidRule returns null when the rule parses; otherwise its DisplayText marks
                // where parsing failed.
                var opt = new OptRule(lspecFile, cond.Rule);
                var error = opt.ValidRule(lspecFile);
                if (error != null)
                {
                    IsValid = false;
                    ErrorMessage = "Rule error near ' " + error.DisplayText + " '";
                    return false;
                }

                if (cond.SelProperty is null || cond.SelProperty.Parameter is null)
                {
                    IsValid = false;
                    ErrorMessage = "Please select a Property.";
                    return false;
                }
                // A property stored as ElementId needs a chosen element (SelElemValue), while
                // every other storage type needs a non-empty OptValue. Here & binds tighter than
                // ||, which groups each storage test with its own value check.
                if (cond.SelProperty.Parameter.StorageType == StorageType.ElementId & cond.SelElemValue is null    // Element Id
                        || cond.SelProperty.Parameter.StorageType != StorageType.ElementId & string.IsNullOrEmpty(cond.OptValue))    // any other type
                {
                    IsValid = false;
                    ErrorMessage = "Please specify optional Property value.";
                    return false;
                }
            }

            // Reached only when the option is dirty and every condition passed.
            IsValid = true;
            ErrorMessage = "";
            return true;
        }

        /// <summary>
        /// Rules are rewritten before either branch, so a wizard caller reading EditOpt after the
        /// dialog also gets the normalized strings.
        /// </summary>
        private void SaveCommand_Execute()
        {
            Logger.LogDebug($"{nameof(EditPropertyOpt)}.{nameof(SaveCommand_Execute)}");

            // Create new Rule Strings
            foreach (var cond in EditOpt.Conditions)
                cond.Rule = new OptRule(lspecFile, cond.Rule).GetRuleString();

            // Setting DialogResult on a window shown with ShowDialog already ends the dialog, and
            // the caller sees true.
            if (IsModalDialog)
            {
                // called from wizard
                DialogResult = true;
                Close();
            }
            else
            {
                // In the modeless mode the window stays open after saving; the handler is asked to
                // save only.
                WaitingForRevit = true;
                EditOpt.m_Handler.request = EditPropertyOptRequest.Save;
                EditOpt.m_ExEvent.Raise();
            }
        }


        public System.Windows.Input.ICommand CloseCommand
        {
            get
            {
                return new RelayCommand(new System.Action<object>(obj => this.CloseCommand_Execute()), obj => this.CloseCommand_CanExecute());
            }
        }

        private bool CloseCommand_CanExecute()
        {
            return true;
        }

        /// <summary>
        /// In the modal mode this cancels with DialogResult false; in the modeless mode it goes
        /// through SaveAndClose, which may ask whether to save.
        /// </summary>
        private void CloseCommand_Execute()
        {
            Logger.LogDebug($"{nameof(EditPropertyOpt)}.{nameof(CloseCommand_Execute)}");
            if (IsModalDialog)
            {
                // called from wizard
                DialogResult = false;
                Close();
            }
            else
                SaveAndClose();
        }
        /// <summary>
        /// Starts clean but not yet valid, with empty options for both copies. DataContext is this
        /// window, so bindings resolve to its properties. IsModalDialog is read on Loaded, so
        /// callers must set it, along with lspecFile and the option objects, before the window is
        /// shown.
        /// </summary>
        public EditPropertyOpt(View v) : base()
        {
            RedXClose = true;
            IsDirty = false;
            IsValid = false;
            InitializeComponent();
            ActiveView = v;
            EditOpt = new PropertyOpt(null);
            OriginalOpt = new PropertyOpt(null);
            DataContext = this;
        }
    }
}
