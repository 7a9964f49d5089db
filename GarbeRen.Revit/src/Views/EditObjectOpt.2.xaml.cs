/*
 * A WPF window for editing an object option's rule that runs either as a modal dialog or as a
 * modeless window talking to Revit through an ExternalEvent and EditObjectOptHandler. In modeless
 * mode each Revit action is sent by setting m_Handler.request and raising m_ExEvent, and
 * WaitingForRevit is set before the actions that wait on Revit. Closing a modeless window is
 * intercepted: it is refused while WaitingForRevit is true and otherwise turned into SaveAndClose,
 * which offers to save a dirty, valid rule. The Save command's can-execute compares the rule with
 * OriginalOpt to set IsDirty, validates it through OptRule and sets ErrorMessage. In modal mode
 * Save and Close just set DialogResult and close.
 */
#pragma warning disable
using System;
using System.ComponentModel;
using System.Linq.Expressions;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;
using GarbeRen.Common;
using GarbeRen.Common.Views;
using GarbeRen.Common.Models;

namespace GarbeRen.Revit.Views
{
    [DesignerGenerated()]
    public partial class EditObjectOpt : Window
    {
        /// <summary>
        /// Used only in modeless mode; Window_Closed disposes the event and clears both references.
        /// </summary>
        public EditObjectOptHandler m_Handler;
        public ExternalEvent m_ExEvent;
        public View ActiveView;
        public string lspecFile = "";
        /// <summary>
        /// While true, any modeless close is cancelled and redirected to SaveAndClose; SaveAndClose
        /// sets it false so the next Close passes through Window_Closing.
        /// </summary>
        public bool RedXClose = true;
        public bool IsDirty = false;
        public bool IsValid = false;
        /// <summary>
        /// Baseline for SaveCommand_CanExecute; only its Rule is compared.
        /// </summary>
        public Models.ObjectOpt OriginalOpt = new();

        /// <summary>
        /// Sets the waiting flag before raising the event, so Window_Closing refuses to close until
        /// the flag is cleared.
        /// </summary>
        private void RefreshLabels()
        {
            Logger.LogDebug($"{GetType().Name}.{System.Reflection.MethodBase.GetCurrentMethod().Name}");
            WaitingForRevit = true;
            m_Handler.request = EditObjectOptRequest.RefreshLabels;
            m_ExEvent.Raise();
        }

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

        /// <summary>
        /// While true, Window_Closing cancels every modeless close.
        /// </summary>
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

        public Models.ObjectOpt EditOpt
        {
            get
            {
                return (Models.ObjectOpt)GetValue(EditOptProperty);
            }

            set
            {
                SetValue(EditOptProperty, value);
            }
        }
        public static readonly DependencyProperty IsActiveViewObjectOptProperty = DependencyProperty.Register("IsActiveViewObjectOpt", typeof(bool), typeof(EditObjectOpt));


        public static readonly DependencyProperty IsModalDialogProperty = DependencyProperty.Register("IsModalDialog", typeof(bool), typeof(EditObjectOpt));


        public static readonly DependencyProperty ShowSelectedObjectCountProperty = DependencyProperty.Register("ShowSelectedObjectCount", typeof(bool), typeof(EditObjectOpt));


        public static readonly DependencyProperty WaitingForRevitProperty = DependencyProperty.Register("WaitingForRevit", typeof(bool), typeof(EditObjectOpt));


        public static readonly DependencyProperty ErrorMessageProperty = DependencyProperty.Register("ErrorMessage", typeof(string), typeof(EditObjectOpt));


        public static readonly DependencyProperty SelElemCountProperty = DependencyProperty.Register("SelElemCount", typeof(int), typeof(EditObjectOpt));


        public static readonly DependencyProperty EditOptProperty = DependencyProperty.Register("EditOpt", typeof(Models.ObjectOpt), typeof(EditObjectOpt));

        /// <summary>
        /// Modal windows skip the Revit request; the flag defaults to false, so a window is
        /// modeless unless the caller sets it.
        /// </summary>
        private void Window_Loaded(object sender, RoutedEventArgs e)
        {
            if (IsModalDialog == false)
                RefreshLabels();
        }

        /// <summary>
        /// Order matters: modal windows close freely, a pending Revit request blocks closing, and
        /// only then is a first close attempt redirected. Example: a modeless idle window gets a
        /// close, which is cancelled and SaveAndClose runs with RedXClose now false.
        /// </summary>
        private void Window_Closing(object sender, CancelEventArgs e)
        {
            if (IsModalDialog == true)
                return;
            if (WaitingForRevit == true)
            {
                e.Cancel = true;
                return;
            }

            if (RedXClose == true)
            {
                e.Cancel = true;
                SaveAndClose();
            }
        }

        /// <summary>
        /// Releases bindings; a modeless window also disposes its external event and clears the
        /// application-wide reference to itself held in ExtApp.thisApp.
        /// </summary>
        private void Window_Closed(object sender, EventArgs e)
        {
            DataContext = null;
            if (IsModalDialog == false)
            {
                m_ExEvent.Dispose();
                m_ExEvent = null;
                m_Handler = null;
                ExtApp.thisApp.EditObjectOpt = null;
            }
        }

        /// <summary>
        /// RedXClose is cleared first so the close that follows is not intercepted again. The
        /// prompt appears only for a dirty and valid rule; an invalid edit is dropped without
        /// asking. "Yes" normalizes the rule and sends SaveAndClose with the waiting flag set,
        /// while "No" or no pending change sends Close without setting it.
        /// </summary>
        private void SaveAndClose()
        {
            Logger.LogDebug($"{GetType().Name}.{System.Reflection.MethodBase.GetCurrentMethod().Name}");
            RedXClose = false;
            if (IsDirty == true && IsValid == true)
            {
                var msgbt = MessageBox.Show("Save changes to Object Option?", "Save?", MessageBoxButton.YesNo, MessageBoxImage.Question);
                if (msgbt == MessageBoxResult.Yes)
                {
                    {
                        // ReSharper disable once RedundantNameQualifier
                        var withBlock = new OptRule(lspecFile, EditOpt.Rule);
                        EditOpt.Rule = withBlock.GetRuleString();
                    }

                    WaitingForRevit = true;
                    m_Handler.request = EditObjectOptRequest.SaveAndClose;
                    m_ExEvent.Raise();
                }
                else
                {
                    m_Handler.request = EditObjectOptRequest.Close;
                    m_ExEvent.Raise();
                }
            }
            else
            {
                m_Handler.request = EditObjectOptRequest.Close;
                m_ExEvent.Raise();
            }
        }

        /// <summary>
        /// Seeds the builder with the current rule and the spec file's option groups; a closed or
        /// cancelled builder yields false from GetValueOrDefault, leaving the rule as it was.
        /// </summary>
        private void RuleBuilder_Click(object sender, RoutedEventArgs e)
        {
            Logger.LogDebug($"{GetType().Name}.{System.Reflection.MethodBase.GetCurrentMethod().Name}");
            var rb = new RuleBuilder(lspecFile);
            rb.Rule = new OptRule(lspecFile, EditOpt.Rule);
            rb.OptGroups = GarbeRenXml.GetOptGroups(lspecFile);
            var ship = rb.ShowDialog();
            if (ship.GetValueOrDefault() == true)
            {
                EditOpt.Rule = rb.Rule.GetRuleString();
            }
            tbRule.Focus();
        }

        /// <summary>
        /// Hands the pick to Revit and blocks closing until the waiting flag is cleared.
        /// </summary>
        private void btnPickAnotherObjectOption_Click(object sender, RoutedEventArgs e)
        {
            Logger.LogDebug($"{GetType().Name}.{System.Reflection.MethodBase.GetCurrentMethod().Name}");
            WaitingForRevit = true;
            m_Handler.request = EditObjectOptRequest.PickAnotherObjectOpt;
            m_ExEvent.Raise();
        }

        private ICommand saveCommand;
        public ICommand SaveCommand => saveCommand ?? (saveCommand = new Helpers.RelayCommand(SaveCommand_Execute, SaveCommand_CanExecute));

        /// <summary>
        /// Only the rule is compared, trimmed and ignoring case. An unchanged rule counts as valid
        /// without parsing and keeps Save disabled; a changed rule is parsed, and a failure shows
        /// the text near the error, as in "Rule error near ' X '".
        /// </summary>
        private bool SaveCommand_CanExecute(object obj)
        {
            if (string.Compare(EditOpt.Rule.Trim().ToLower(), OriginalOpt.Rule.Trim().ToLower()) == 0)
            {
                IsDirty = false;
                IsValid = true;
                ErrorMessage = "";
                return false;
            }
            else
            {
                IsDirty = true;
                var r = new OptRule(lspecFile, EditOpt.Rule.Trim());
                var p0 = r.ValidRule(lspecFile);
                if (p0 is not null)
                {
                    IsValid = false;
                    ErrorMessage = "Rule error near ' " + p0.DisplayText + " '";
                    return false;
                }
                else
                {
                    IsValid = true;
                    ErrorMessage = "";
                    return true;
                }
            }
        }

        /// <summary>
        /// The rule is normalized before either path. A modal window closes with true, and
        /// Window_Closing lets it through; a modeless window stays open and asks Revit to save.
        /// </summary>
        private void SaveCommand_Execute(object obj)
        {
            Logger.LogDebug($"{GetType().Name}.{System.Reflection.MethodBase.GetCurrentMethod().Name}");
            {
                var r = new OptRule(lspecFile, EditOpt.Rule);
                EditOpt.Rule = r.GetRuleString();
            }
            if (IsModalDialog == true)
            {
                DialogResult = true;
                Close();
                return;
            }

            WaitingForRevit = true;
            m_Handler.request = EditObjectOptRequest.Save;
            m_ExEvent.Raise();
        }

        private ICommand closeCommand;
        public ICommand CloseCommand => closeCommand ?? (closeCommand = new Helpers.RelayCommand(o => CloseCommand_Execute((Models.ObjectOpt)o), CloseCommand_CanExecute));

        private bool CloseCommand_CanExecute(object obj)
        {
            return true;
        }

        /// <summary>
        /// Modal windows close with a false result; modeless ones go through SaveAndClose and its
        /// save prompt.
        /// </summary>
        private void CloseCommand_Execute(Models.ObjectOpt oo)
        {
            Logger.LogDebug($"{GetType().Name}.{System.Reflection.MethodBase.GetCurrentMethod().Name}");
            if (IsModalDialog == true)
            {
                DialogResult = false;
                Close();
                return;
            }

            SaveAndClose();
        }

        /// <summary>
        /// The constructor fills no Revit data; it stores the view, starts with empty options,
        /// turns on the selected-object count, and binds the window to itself.
        /// </summary>
        public EditObjectOpt(View v)
        {
            IsDirty = false;
            IsValid = false;
            InitializeComponent();
            ActiveView = v;
            EditOpt = new Models.ObjectOpt();
            OriginalOpt = new Models.ObjectOpt();
            ShowSelectedObjectCount = true;
            DataContext = this;
        }
    }
}
