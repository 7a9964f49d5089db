/*
 * A WPF window for editing an ObjectOpt's rule that runs either as a modal dialog or as a modeless
 * window, chosen by IsModalDialog. In modal use, Save and Close just set DialogResult and close.
 * In modeless use, each action that needs Revit stores a request on m_Handler and raises
 * m_ExEvent, so the work runs in the external event's handler; WaitingForRevit is set first and
 * blocks closing while it is true. A close from the window's own X button is intercepted while
 * RedXClose is true and routed through SaveAndClose, which offers to save a dirty, valid rule.
 * When a modeless window closes, it disposes its external event and clears
 * ExtApp.thisApp.EditObjectOpt. Saving is enabled only when the trimmed, case-insensitive rule
 * differs from OriginalOpt's and validates against lspecFile.
 */
using System;
using System.ComponentModel;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using Autodesk.Revit.DB;
using GarbeRen.Common;
using GarbeRen.Common.Models;
using GarbeRen.Common.Views;
using GarbeRen.Revit.Helpers;
using GarbeRen.Revit.Views;
using Microsoft.VisualBasic.CompilerServices;

namespace GarbeRen.Revit.Views
{
    public partial class EditObjectOpt : System.Windows.Window
    {
        #region "Properties"
        /// <summary>
        /// Modeless paths dereference m_Handler and m_ExEvent without a null check, and the
        /// constructor doesn't create them, so both are assigned before a non-modal Show.
        /// </summary>
        public EditObjectOptHandler m_Handler;
        public Autodesk.Revit.UI.ExternalEvent m_ExEvent;
        public Autodesk.Revit.DB.View ActiveView;
        public string lspecFile;
        public bool RedXClose;
        /// <summary>
        /// True until SaveAndClose runs, so only the first close attempt is intercepted; later
        /// closes go through untouched.
        /// </summary>
        public bool IsDirty;
        public bool IsValid;
        /// <summary>
        /// Baseline rule for SaveCommand_CanExecute; a plain field, so changing it raises no
        /// binding notification.
        /// </summary>
        public GarbeRen.Revit.Models.ObjectOpt OriginalOpt;
        public static readonly DependencyProperty IsActiveViewObjectOptProperty = DependencyProperty.Register("IsActiveViewObjectOpt", typeof(bool), typeof(EditObjectOpt));
        /// <summary>
        /// A registered bool defaults to false, so the window acts modeless unless the caller sets
        /// this.
        /// </summary>
        public static readonly DependencyProperty IsModalDialogProperty = DependencyProperty.Register("IsModalDialog", typeof(bool), typeof(EditObjectOpt));
        public static readonly DependencyProperty ShowSelectedObjectCountProperty = DependencyProperty.Register("ShowSelectedObjectCount", typeof(bool), typeof(EditObjectOpt));
        /// <summary>
        /// While true, Window_Closing refuses every close; nothing in this class sets it back to
        /// false.
        /// </summary>
        public static readonly DependencyProperty WaitingForRevitProperty = DependencyProperty.Register("WaitingForRevit", typeof(bool), typeof(EditObjectOpt));
        public static readonly DependencyProperty ErrorMessageProperty = DependencyProperty.Register("ErrorMessage", typeof(string), typeof(EditObjectOpt));
        public static readonly DependencyProperty SelElemCountProperty = DependencyProperty.Register("SelElemCount", typeof(int), typeof(EditObjectOpt));
        public static readonly DependencyProperty EditOptProperty = DependencyProperty.Register("EditOpt", typeof(GarbeRen.Revit.Models.ObjectOpt), typeof(EditObjectOpt));

        public bool IsActiveViewObjectOpt
        {
            get
            {
                return Conversions.ToBoolean(GetValue(IsActiveViewObjectOptProperty));
            }

            set
            {
                SetValue(IsActiveViewObjectOptProperty, value);
            }
        }

        public bool IsModalDialog
        {
            get
            {
                return Conversions.ToBoolean(GetValue(IsModalDialogProperty));
            }

            set
            {
                SetValue(IsModalDialogProperty, value);
            }
        }

        public bool ShowSelectedObjectCount
        {
            get
            {
                return Conversions.ToBoolean(GetValue(ShowSelectedObjectCountProperty));
            }

            set
            {
                SetValue(ShowSelectedObjectCountProperty, value);
            }
        }

        public bool WaitingForRevit
        {
            get
            {
                return Conversions.ToBoolean(GetValue(WaitingForRevitProperty));
            }

            set
            {
                SetValue(WaitingForRevitProperty, value);
            }
        }

        public string ErrorMessage
        {
            get
            {
                return Conversions.ToString(GetValue(ErrorMessageProperty));
            }

            set
            {
                SetValue(ErrorMessageProperty, value);
            }
        }

        public int SelElemCount
        {
            get
            {
                return Conversions.ToInteger(GetValue(SelElemCountProperty));
            }

            set
            {
                SetValue(SelElemCountProperty, value);
            }
        }

        public GarbeRen.Revit.Models.ObjectOpt EditOpt
        {
            get
            {
                return (GarbeRen.Revit.Models.ObjectOpt)GetValue(EditOptProperty);
            }

            set
            {
                SetValue(EditOptProperty, value);
            }
        }
        #endregion

        #region "UI Event Handlers"
        private void RefreshLabels()
        {
            Logger.LogDebug("EditObjectOpt.RefreshLabels");

            // The flag is set before Raise so the window can't be closed while the request is
            // pending.
            WaitingForRevit = true;
            m_Handler.request = EditObjectOptRequest.RefreshLabels;
            m_ExEvent.Raise();
        }

        private void Window_Loaded(object sender, RoutedEventArgs e)
        {
            // Only the modeless window asks Revit for label data as soon as it is shown.
            if (!IsModalDialog)
                RefreshLabels();
        }

        private void Window_Closing(object sender, CancelEventArgs e)
        {
            if (!IsModalDialog)
            {
                // A pending Revit request is checked first, so even the save prompt is withheld
                // until the request finishes.
                if (WaitingForRevit)
                {
                    e.Cancel = true;
                    return;
                }

                if (RedXClose)
                {
                    // The close is cancelled here; SaveAndClose then either asks Revit to save and
                    // close or just to close.
                    e.Cancel = true;
                    SaveAndClose();
                }
            }
        }

        private void Window_Closed(object sender, EventArgs e)
        {
            // Clearing DataContext detaches the bindings from this window's properties.
            DataContext = null;

            if (!IsModalDialog)
            {
                // ExternalEvent.Dispose releases the Revit event; the references are then dropped
                // so the app no longer tracks this window.
                m_ExEvent.Dispose();
                m_ExEvent = null;
                m_Handler = null;

                ExtApp.thisApp.EditObjectOpt = null;
            }
        }

        private void SaveAndClose()
        {
            Logger.LogDebug("EditObjectOpt.SaveAndClose");
            // Cleared first so the close that follows is not intercepted again by Window_Closing.
            RedXClose = false;

            // Short-circuit order means the prompt appears only for a changed and valid rule; an
            // unchanged rule goes straight to a plain Close request, as does answering No.
            if (IsDirty && IsValid && MessageBox.Show("Save changes to Object Option?", "Save?", MessageBoxButton.YesNo, MessageBoxImage.Question) == MessageBoxResult.Yes)
            {
                // Save changes and then close dialog
                var ruleObj = new OptRule(lspecFile, EditOpt.Rule);
                // The rule is normalized through OptRule before the handler saves it.
                EditOpt.Rule = ruleObj.GetRuleString();
                WaitingForRevit = true;
                m_Handler.request = EditObjectOptRequest.SaveAndClose;
                m_ExEvent.Raise();
            }
            else
            {
                // Do not save - just close dialog
                m_Handler.request = EditObjectOptRequest.Close;
                m_ExEvent.Raise();
            }
        }

        private void RuleBuilder_Click(object sender, RoutedEventArgs e)
        {
            Logger.LogDebug("EditObjectOpt.RuleBuilder_Click");

            RuleBuilder ruleBuilderForm = new RuleBuilder(lspecFile);
            // The builder's result is written back only when it returns true, so cancelling keeps
            // the typed rule.
            ruleBuilderForm.Rule = new OptRule(lspecFile, EditOpt.Rule);
            ruleBuilderForm.OptGroups = GarbeRenXml.GetOptGroups(lspecFile, null, null, true);

            if (ruleBuilderForm.ShowDialog() == true)
            {
                EditOpt.Rule = ruleBuilderForm.Rule.GetRuleString();
            }

            // Focus returns to the rule text box whether or not the builder was accepted.
            tbRule.Focus();
        }

        private void btnPickAnotherObjectOption_Click(object sender, RoutedEventArgs e)
        {
            Logger.LogDebug("EditObjectOpt.btnPickAnotherObjectOption_Click");

            WaitingForRevit = true;
            // Switching to another object option is done by the handler in Revit's context, so the
            // window waits for it.
            m_Handler.request = EditObjectOptRequest.PickAnotherObjectOpt;
            m_ExEvent.Raise();
        }
        #endregion

        #region "Commands"
        public System.Windows.Input.ICommand SaveCommand
        {
            get
            {
                // A new RelayCommand is built on each read; its predicate also refreshes IsDirty,
                // IsValid and ErrorMessage.
                return new RelayCommand(new Action<object>(this.SaveCommand_Execute), new Predicate<object>(this.SaveCommand_CanExecute));
            }
        }

        private bool SaveCommand_CanExecute(object obj)
        {
            // An unchanged rule counts as clean and valid without being parsed, so no stale error
            // is shown after reverting the edit.
            if (Operators.CompareString(EditOpt.Rule.Trim().ToLower(), OriginalOpt.Rule.Trim().ToLower(), false) == 0)
            {
                IsDirty = false;
                IsValid = true;
                ErrorMessage = "";
                return false;
            }
            else
            {
                IsDirty = true;
            }

            // ValidRule returns the first offending part, or null for a valid rule; a non-null
            // part disables Save and names it in ErrorMessage.
            var ruleObj = new OptRule(lspecFile, EditOpt.Rule.Trim());
            var rPart = ruleObj.ValidRule(lspecFile);
            if (rPart is object)
            {
                IsValid = false;
                ErrorMessage = "Rule error near ' " + rPart.DisplayText + " '";
                return false;
            }
            else
            {
                IsValid = true;
                ErrorMessage = "";
                return true;
            }
        }

        private void SaveCommand_Execute(object obj)
        {
            Logger.LogDebug("EditObjectOpt.SaveCommand_Execute");
            var ruleObj = new OptRule(lspecFile, EditOpt.Rule);
            // The typed rule is re-serialized through GetRuleString before it is handed back or
            // saved.
            EditOpt.Rule = ruleObj.GetRuleString();

            // If this is being used as a modal dialog, set result to true
            if (IsModalDialog)
            {
                DialogResult = true;
                Close();
            }
            else
            {
                // Modeless save stays open: the handler performs the save and WaitingForRevit
                // blocks closing meanwhile.
                WaitingForRevit = true;
                m_Handler.request = EditObjectOptRequest.Save;
                m_ExEvent.Raise();
            }
        }

        public System.Windows.Input.ICommand CloseCommand
        {
            get
            {
                // The command parameter is cast to ObjectOpt before CloseCommand_Execute is
                // called.
                return new RelayCommand(new Action<object>(a0 => this.CloseCommand_Execute((GarbeRen.Revit.Models.ObjectOpt)a0)), new Predicate<object>(this.CloseCommand_CanExecute));
            }
        }

        private bool CloseCommand_CanExecute(object obj)
        {
            return true;
        }

        private void CloseCommand_Execute(Models.ObjectOpt oo)
        {
            Logger.LogDebug("EditObjectOpt.CloseCommand_Execute");

            // If this is being used as a modal dialog, set result to false
            if (IsModalDialog)
            {
                DialogResult = false;
                Close();
            }
            else
            {
                // The modeless Close button takes the same path as the window's X button,
                // including the save prompt.
                SaveAndClose();
            }
        }
        #endregion

        #region "Constructors"
        public EditObjectOpt(Autodesk.Revit.DB.View v)
        {
            // RedXClose starts true so the first close from the X button is routed through
            // SaveAndClose.
            RedXClose = true;
            IsDirty = false;
            IsValid = false;
            InitializeComponent();
            ActiveView = v;
            EditOpt = new Models.ObjectOpt();
            OriginalOpt = new Models.ObjectOpt();
            // Selected-object count display is on by default; IsModalDialog is left at false.
            ShowSelectedObjectCount = true;
            DataContext = this;
        }
        #endregion
    }
}
