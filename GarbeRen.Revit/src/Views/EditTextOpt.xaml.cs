/*
 * A WPF window for editing a text option: a list of conditions, each with a rule, prefix, text,
 * suffix and a replace-text flag. It runs in two modes. As a modal dialog, Save and Close just set
 * DialogResult. When modeless, each action stores a request in EditOpt.m_Handler and raises
 * EditOpt.m_ExEvent so the handler carries it out, with WaitingForRevit set while the request is
 * pending. SaveCommand's can-execute check compares EditOpt with OriginalOpt and records IsDirty,
 * IsValid and ErrorMessage, and SaveAndClose reads these flags when the window closes.
 */
using System;
using System.ComponentModel;
using System.Windows;
using System.Windows.Input;
using Microsoft.VisualBasic.CompilerServices;
using GarbeRen.Common.Models;
using GarbeRen.Revit.Helpers;
using GarbeRen.Revit.Models;

namespace GarbeRen.Revit.Views
{
    public partial class EditTextOpt : Window
    {
        public Autodesk.Revit.DB.View ActiveView;
        /// <summary>
        /// Passed to every OptRule built here, both to normalise rule strings and to validate them.
        /// </summary>
        public string lspecFile;
        /// <summary>
        /// Stays true until SaveAndClose runs, so a close started from the title bar goes through
        /// SaveAndClose only once.
        /// </summary>
        public bool RedXClose = true;
        /// <summary>
        /// IsDirty and IsValid are written only by SaveCommand_CanExecute, so they reflect the last
        /// time the command state was re-queried.
        /// </summary>
        public bool IsDirty = false;
        public bool IsValid = false;
        /// <summary>
        /// Baseline that SaveCommand_CanExecute compares EditOpt against to decide whether anything
        /// changed.
        /// </summary>
        public TextOpt OriginalOpt;

        #region "Properties"

        /// <summary>
        /// These are registered as dependency properties so XAML bindings on the window update when
        /// the values change.
        /// </summary>
        public static readonly DependencyProperty IsModalDialogProperty = DependencyProperty.Register("IsModalDialog", typeof(bool), typeof(EditTextOpt));

        /// <summary>
        /// An unset value converts to false, so the window acts as modeless unless the caller sets
        /// this.
        /// </summary>
        public bool IsModalDialog { get => Conversions.ToBoolean( GetValue( IsModalDialogProperty ) ); set => SetValue( IsModalDialogProperty, value ); }

        public static readonly DependencyProperty WaitingForRevitProperty = DependencyProperty.Register("WaitingForRevit", typeof(bool), typeof(EditTextOpt));

        /// <summary>
        /// While true, a modeless close is cancelled. Nothing in this class sets it back to false.
        /// </summary>
        public bool WaitingForRevit { get => Conversions.ToBoolean( GetValue( WaitingForRevitProperty ) ); set => SetValue( WaitingForRevitProperty, value ); }

        public static readonly DependencyProperty ErrorMessageProperty = DependencyProperty.Register("ErrorMessage", typeof(string), typeof(EditTextOpt));

        public string ErrorMessage { get => Conversions.ToString( GetValue( ErrorMessageProperty ) ); set => SetValue( ErrorMessageProperty, value ); }

        public static readonly DependencyProperty SelElemCountProperty = DependencyProperty.Register("SelElemCount", typeof(int), typeof(EditTextOpt));

        public int SelElemCount { get => Conversions.ToInteger( GetValue( SelElemCountProperty ) ); set => SetValue( SelElemCountProperty, value ); }

        public static readonly DependencyProperty EditOptProperty = DependencyProperty.Register("EditOpt", typeof(TextOpt), typeof(EditTextOpt));

        public TextOpt EditOpt { get => (TextOpt) GetValue( EditOptProperty ); set => SetValue( EditOptProperty, value ); }

        #endregion

        /// <summary>
        /// Asks the handler to refresh labels and marks the window as waiting until the handler has
        /// run.
        /// </summary>
        private void RefreshLabels()
        {
            Logger.LogDebug($"{nameof(EditTextOpt)}.{nameof(RefreshLabels)}");
            WaitingForRevit = true;
            EditOpt.m_Handler.request = EditTextOptRequest.RefreshLabels;
            EditOpt.m_ExEvent.Raise();
        }

        private void Window_Loaded(object sender, RoutedEventArgs e)
        {
            if ( !IsModalDialog ) { RefreshLabels(); }
        }
        
        /// <summary>
        /// Applies only when modeless. A close is refused while a request is pending. A user close
        /// is cancelled and sent to SaveAndClose, which raises a close request itself.
        /// </summary>
        private void Window_Closing(object sender, CancelEventArgs e)
        {
            if ( !IsModalDialog )
            {
                if ( WaitingForRevit )
                {
                    e.Cancel = true;
                }
                else if ( RedXClose )
                {
                    e.Cancel = true;
                    SaveAndClose();
                }
            }
        }

        /// <summary>
        /// Modeless teardown: the external event is disposed before its reference is cleared. The
        /// app-wide reference is also cleared so a new window can be created later.
        /// </summary>
        private void Window_Closed(object sender, EventArgs e)
        {
            if ( !IsModalDialog )
            {
                DataContext = null;
                EditOpt.m_ExEvent.Dispose();
                EditOpt.m_ExEvent = null;
                EditOpt.m_Handler = null;
                ExtApp.thisApp.EditTextOpt = null;
            }
        }

        /// <summary>
        /// Clearing RedXClose first stops Window_Closing from calling this again when the close
        /// request shuts the window.
        /// </summary>
        private void SaveAndClose()
        {
            Logger.LogDebug($"{nameof(EditTextOpt)}.{nameof(SaveAndClose)}");
            RedXClose = false;

            // Finalize parameter name for rules
            if ( IsDirty && IsValid )
            {
                if ( System.Windows.MessageBox.Show("Save changes to Text Option?", "Save?", MessageBoxButton.YesNo, MessageBoxImage.Question) == MessageBoxResult.Yes )
                {
                    // Ensure rules are formatted properly.
                    foreach ( TextOptCond c in EditOpt.Conditions )
                    {
                        // Each rule is rebuilt through OptRule so it is saved in its normalised
                        // string form.
                        var rule = new OptRule(lspecFile, c.Rule);
                        c.Rule = rule.GetRuleString();
                    }

                    WaitingForRevit = true;
                    EditOpt.m_Handler.request = EditTextOptRequest.SaveAndClose;
                    EditOpt.m_ExEvent.Raise();
                }
                else
                {
                    // A plain close request does not set WaitingForRevit, so the window is not
                    // blocked from closing while it is pending.
                    EditOpt.m_Handler.request = EditTextOptRequest.Close;
                    EditOpt.m_ExEvent.Raise();
                }
            }
            else
            {
                EditOpt.m_Handler.request = EditTextOptRequest.Close;
                EditOpt.m_ExEvent.Raise();
            }
        }

        private void btnPickAnotherTextOption_Click(object sender, RoutedEventArgs e)
        {
            Logger.LogDebug($"{nameof(EditTextOpt)}.{nameof(btnPickAnotherTextOption_Click)}");
            WaitingForRevit = true;
            EditOpt.m_Handler.request = EditTextOptRequest.PickAnotherTextOpt;
            EditOpt.m_ExEvent.Raise();
        }

        #region "Commands"

        public ICommand AddCondCommand
        {
            get
            {
                // Each read of the property creates a new RelayCommand. Adding a condition is
                // always allowed.
                return new RelayCommand(o => AddCondCommand_Execute(), AddCondCommand_CanExecute);
            }
        }
        private bool AddCondCommand_CanExecute(object obj)
        {
            return true;
        }

        private void AddCondCommand_Execute()
        {
            Logger.LogDebug($"{nameof(EditTextOpt)}.{nameof(AddCondCommand_Execute)}");
            // The new condition starts with an empty rule and becomes the selected condition. It
            // blocks saving until a rule is entered.
            var c1 = new TextOptCond(EditOpt, "");
            EditOpt.Conditions.Add(c1);
            EditOpt.SelCond = c1;
        }

        public ICommand DelCondCommand
        {
            get
            {
                // The command parameter must be the TextOptCond to remove.
                return new RelayCommand(o => DelCondCommand_Execute((TextOptCond)o), DelCondCommand_CanExecute);
            }
        }

        private bool DelCondCommand_CanExecute(object obj)
        {
            // Enabled only while at least one condition exists.
            if ( EditOpt.Conditions.Count > 0 ) { return true ; } else { return false; }
        }

        private void DelCondCommand_Execute(TextOptCond cond)
        {
            Logger.LogDebug($"{nameof(EditTextOpt)}.{nameof(DelCondCommand_Execute)}");
            EditOpt.Conditions.Remove(cond);
        }

        public ICommand SaveCommand
        {
            get
            {
                return new RelayCommand(o => SaveCommand_Execute(), o => SaveCommand_CanExecute());
            }
        }

        /// <summary>
        /// This is a query with side effects: it sets IsDirty, IsValid and ErrorMessage, which
        /// SaveAndClose relies on later.
        /// </summary>
        private bool SaveCommand_CanExecute()
        {
            // Check if there are conditions and the only condition is empty. That means, they just opened an existing or new text option but has not changed anything
            if ( EditOpt.Conditions.Count < 1 && OriginalOpt.Conditions.Count == 1 && string.IsNullOrEmpty(OriginalOpt.Conditions[0].Rule) )
            {
                IsDirty = false;
                IsValid = true;
                ErrorMessage = "";
                return false;
            }

            // Check if the number of conditions in the edit option are different from the original option.
            bool diff = false;
            if ( EditOpt.Conditions.Count == OriginalOpt.Conditions.Count)
            {
                // number of conditions are the same, compare each condition's parts
                for ( int i = 0, loopTo = EditOpt.Conditions.Count - 1; i <= loopTo; i++ )
                {
                    // Rules are compared case-insensitively, ignoring outer spaces, so "Width > 2
                    // " matches "width > 2". Prefix, Text and Suffix use a binary, case-sensitive
                    // comparison.
                    if ( EditOpt.Conditions[i].Rule.ToLower().Trim() != OriginalOpt.Conditions[i].Rule.ToLower().Trim()
                        || Operators.CompareString(EditOpt.Conditions[i].Prefix, OriginalOpt.Conditions[i].Prefix, false) != 0
                        || Operators.CompareString(EditOpt.Conditions[i].Text, OriginalOpt.Conditions[i].Text, false) != 0
                        || Operators.CompareString(EditOpt.Conditions[i].Suffix, OriginalOpt.Conditions[i].Suffix, false) != 0
                        || EditOpt.Conditions[i].ReplaceText != OriginalOpt.Conditions[i].ReplaceText)
                    {
                        diff = true;
                        break;
                    }
                }

                // Check if Edit Option has differences
                if ( !diff )
                {
                    IsDirty = false;
                    IsValid = true;
                    ErrorMessage = "";
                    return false;
                }
                else
                { IsDirty = true; }
            }
            else
            {
                // A different number of conditions always counts as a change, even when no field
                // was edited.
                IsDirty = true;
            }

            // Each condition must have a non-empty rule. The rule must pass ValidRule, which
            // returns null when valid or the offending part otherwise. The condition must also
            // have a prefix, a suffix or ReplaceText set.
            foreach ( TextOptCond cond in EditOpt.Conditions )
            {
                if ( string.IsNullOrEmpty(cond.Rule) )
                {
                    IsValid = false;
                    ErrorMessage = "'Rule' cannot be empty.";
                    return false;
                }

                var rule = new OptRule(lspecFile, cond.Rule);

                RulePart part = rule.ValidRule(lspecFile);

                if ( part != null )
                {
                    IsValid = false;
                    ErrorMessage = "Rule error near ' " + part.DisplayText + " '";
                    return false;
                }

                // Text alone does not count: with an empty Prefix and Suffix and ReplaceText
                // false, the error is shown even if Text has a value.
                if ( string.IsNullOrEmpty(cond.Prefix) & string.IsNullOrEmpty(cond.Suffix) & !cond.ReplaceText )
                {
                    IsValid = false;
                    ErrorMessage = "Please specify optional text.";
                    return false;
                }
            }

            IsValid = true;
            ErrorMessage = "";
            return true;
        }

        private void SaveCommand_Execute()
        {
            Logger.LogDebug($"{nameof(EditTextOpt)}.{nameof(SaveCommand_Execute)}");
            // Rules are normalised before the result is handed back, in both modal and modeless
            // modes.
            foreach ( TextOptCond cond in EditOpt.Conditions )
            {
                // Ensure rules are properly formatted
                var rule = new OptRule(lspecFile, cond.Rule);
                cond.Rule = rule.GetRuleString();
            }

            if ( IsModalDialog )
            {
                // In modal mode the caller reads EditOpt after the dialog returns true.
                // Window_Closing skips all of its checks in this mode.
                DialogResult = true;
                Close();
            }
            else
            {
                // Modeless saving goes through the handler, and the window stays open.
                WaitingForRevit = true;
                EditOpt.m_Handler.request = EditTextOptRequest.Save;
                EditOpt.m_ExEvent.Raise();
            }
        }

        public ICommand CloseCommand
        {
            get
            {
                return new RelayCommand(o => CloseCommand_Execute(), o => CloseCommand_CanExecute());
            }
        }

        private bool CloseCommand_CanExecute()
        {
            return true;
        }

        private void CloseCommand_Execute()
        {
            Logger.LogDebug($"{nameof(EditTextOpt)}.{nameof(CloseCommand_Execute)}");
            // Modal mode closes with DialogResult false and saves nothing. Modeless mode goes
            // through the save prompt in SaveAndClose.
            if ( IsModalDialog )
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

        #region "Constructor"

        /// <summary>
        /// Both options start as empty TextOpt instances. Setting DataContext to the window lets
        /// XAML bind directly to its properties and commands.
        /// </summary>
        public EditTextOpt( Autodesk.Revit.DB.View v )
        {
            InitializeComponent();
            ActiveView = v;
            EditOpt = new TextOpt(null);
            OriginalOpt = new TextOpt(null);
            DataContext = this;
        }

        #endregion
    }
}
