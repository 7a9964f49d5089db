/*
 * Shows a dialog for editing the condition list of one GlobalParameterOpt, with the window itself
 * as the binding source. Add and delete commands change EditOpt.Conditions in place, on the object
 * the caller passed in, and nothing here copies the list back on Cancel. The OK command's
 * CanExecute doubles as validation: it checks every condition through OptRule against lspecFile
 * and shows the first problem in ErrorMessage. OK then rewrites each rule into OptRule's
 * normalized string and closes with DialogResult true, while Cancel closes with false.
 */
using System;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using System.Collections.Generic;
using Autodesk.Revit.UI;
using Autodesk.Revit.DB;
using GarbeRen.Revit.Models;
using GarbeRen.Revit.Helpers;
using GarbeRen.Common.Models;

namespace GarbeRen.Revit.Views
{
    public partial class EditGlobalParameterOpt : Window
    {
        /// <summary>
        /// Registered as a dependency property so that bound error text refreshes whenever
        /// OkCommand_CanExecute writes a new message during WPF's command requery.
        /// </summary>
        public static readonly DependencyProperty ErrorMessageProperty =
            DependencyProperty.Register("ErrorMessage", typeof(String), typeof(EditGlobalParameterOpt));
        public String ErrorMessage 
        {
            get { return (String)GetValue(ErrorMessageProperty); }
            set { SetValue(ErrorMessageProperty, value); }
        }
        /// <summary>
        /// Holds the caller's own GlobalParameterOpt instance, so every condition added or removed
        /// here changes that object directly.
        /// </summary>
        public static readonly DependencyProperty EditOptProperty =
            DependencyProperty.Register("EditOpt", typeof(GlobalParameterOpt), typeof(EditGlobalParameterOpt));
        public GlobalParameterOpt EditOpt
        {
            get { return (GlobalParameterOpt)GetValue(EditOptProperty); }
            set { SetValue(EditOptProperty, value); }
        }
        /// <summary>
        /// Passed unchanged to every OptRule built during validation and on OK; nothing in this
        /// class assigns it.
        /// </summary>
        public String lspecFile;

        public GlobalParameterOpt OriginalOpt;

        public EditGlobalParameterOpt(GlobalParameterOpt _EditOpt)
        {
            InitializeComponent();
            EditOpt = _EditOpt;
            // Set after EditOpt is assigned, so that bindings to this window's properties resolve
            // against the option being edited.
            this.DataContext = this;
        }

        #region AddCondCommand
        public ICommand AddCondCommand
        {
            // The getter builds a new RelayCommand on every read.
            get { return new RelayCommand(o => AddCondCommand_Execute(), AddCondCommand_CanExecute); }
        }
        private Boolean AddCondCommand_CanExecute(object obj)
        {
            return true;
        }
        private void AddCondCommand_Execute()
        {
            Logger.LogDebug($"{nameof(EditGlobalParameterOpt)}.{nameof(AddCondCommand_Execute)}", null);
            // The new condition starts with an empty rule and is selected at once, so OK stays
            // disabled until its Rule and Value are filled in.
            GlobalParameterOptCond NewCond = new GlobalParameterOptCond(EditOpt, "");
            EditOpt.Conditions.Add(NewCond);
            EditOpt.SelCond = NewCond;
        }

        #endregion

        #region DelCondCommand
        public ICommand DelCondCommand
        {
            // The command parameter from the binding is cast to the condition to remove.
            get { return new RelayCommand(o => DelCondCommand_Execute((GlobalParameterOptCond)o), DelCondCommand_CanExecute); }
        }
        private Boolean DelCondCommand_CanExecute(object obj)
        {
            // Delete is enabled only while at least one condition exists.
            if (EditOpt.Conditions.Count > 0)
                return true;
            else
                return false;
        }
        private void DelCondCommand_Execute(GlobalParameterOptCond cond)
        {
            Logger.LogDebug($"{nameof(EditGlobalParameterOpt)}.{nameof(DelCondCommand_Execute)}", null);
            EditOpt.Conditions.Remove(cond);
        }
        #endregion

        #region OkCommand
        public ICommand OkCommand
        {
            get { return new RelayCommand(o => OkCommand_Execute(), o => OkCommand_CanExecute()); }
        }
        /// <summary>
        /// A list with no conditions is valid and clears the error text; otherwise the first
        /// failing condition sets the message and disables OK.
        /// </summary>
        private Boolean OkCommand_CanExecute()
        {
            if (EditOpt.Conditions.Count < 1)
            {
                ErrorMessage = "";
                return true;
            }
            else
            {
                // Each condition is checked in this order: empty rule, then rule parse, then empty
                // value. For example, a condition whose rule parses but whose value is empty
                // reports "'Value' cannot be empty." only after its rule has passed ValidRule.
                foreach (GlobalParameterOptCond Cond in EditOpt.Conditions)
                {
                    if (String.IsNullOrEmpty(Cond.Rule))
                    {
                        ErrorMessage = "'Rule' cannot be empty.";
                        return false;
                    }
                    else
                    {
                        OptRule testRule = new OptRule(lspecFile, Cond.Rule);
                        // ValidRule returns the offending RulePart, whose DisplayText is quoted in
                        // the message, or null when the rule is valid.
                        RulePart invalid = testRule.ValidRule(lspecFile);
                        if (invalid != null)
                        {
                            ErrorMessage = $"Rule error near ' {invalid.DisplayText} '";
                            return false;
                        }
                        if (String.IsNullOrEmpty(Cond.OptValue))
                        {
                            ErrorMessage = "'Value' cannot be empty.";
                            return false;
                        }
                    }
                }
                ErrorMessage = "";
                return true;
            }
        }
        private void OkCommand_Execute()
        {
            Logger.LogDebug($"{nameof(EditGlobalParameterOpt)}.{nameof(OkCommand_Execute)}", null);
            // Runs only after CanExecute has accepted every rule, and replaces each typed rule
            // with the string OptRule produces from it.
            foreach (GlobalParameterOptCond Cond in EditOpt.Conditions)
            {
                OptRule testRule = new OptRule(lspecFile, Cond.Rule);
                Cond.Rule = testRule.GetRuleString();
            }
            this.DialogResult = true;
            this.Close();
        }
        #endregion

        #region CancelCommand
        public ICommand CancelCommand
        {
            get { return new RelayCommand(o => CancelCommand_Execute(), o => CancelCommand_CanExecute()); }
        }
        private Boolean CancelCommand_CanExecute()
        {
            return true;
        }
        private void CancelCommand_Execute()
        {
            Logger.LogDebug($"{nameof(EditGlobalParameterOpt)}.{nameof(CancelCommand_Execute)}", null);
            this.DialogResult = false;
            this.Close();
        }
        #endregion
    }
}
