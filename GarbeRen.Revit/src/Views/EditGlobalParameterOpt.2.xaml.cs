/*
 * Edits the condition list of a GlobalParameterOpt in a dialog that binds to itself. Commands add
 * an empty condition and select it, remove a given condition, accept or cancel. OK is enabled only
 * when every condition has a non-empty rule that OptRule accepts against lspecFile and a non-empty
 * value, and that check writes the reason into ErrorMessage for display. On OK each rule is
 * rewritten through OptRule before DialogResult is set true. lspecFile must be assigned before the
 * commands are evaluated, because both validation and OK pass it to OptRule.
 */
using System.Windows;
using System.Windows.Controls;

using Autodesk.Revit.DB;

using GarbeRen.Revit.Helpers;
using GarbeRen.Revit.Models;
using GarbeRen.Common.Models;

using System;
using System.Windows.Input;

namespace GarbeRen.Revit.Views
{
  /// <summary>
  /// Interaction logic for EditGlobalParameterOpt.xaml
  /// </summary>
  public partial class EditGlobalParameterOpt : Window
  {
    public string lspecFile;

    /// <summary>
    /// Store original Opt for editing
    /// </summary>
    public GlobalParameterOpt OriginalOpt;


    #region Properties
    public static readonly DependencyProperty ErrorMessageProperty = DependencyProperty.Register(
      "ErrorMessage", typeof(string), typeof(EditGlobalParameterOpt));
    public string ErrorMessage
    {
      get { return (string)GetValue(ErrorMessageProperty); }
      set { SetValue(ErrorMessageProperty, value); }
    }

    public static readonly DependencyProperty EditOptProperty = DependencyProperty.Register(
      "EditOpt", typeof(GlobalParameterOpt), typeof(EditGlobalParameterOpt));
    public GlobalParameterOpt EditOpt
    {
      get { return (GlobalParameterOpt)GetValue(EditOptProperty); }
      set { SetValue(EditOptProperty, value); }
    }
    #endregion


    #region Commands

    public ICommand AddCondCommand
    {
      get { return new RelayCommand(o => AddCondCommand_Execute(), AddCondCommand_CanExecute); }
    }
    private bool AddCondCommand_CanExecute(Object obj)
    {
      return true;
    }
    private void AddCondCommand_Execute()
    {
      Logger.LogDebug($"{this.GetType().Name}.{System.Reflection.MethodInfo.GetCurrentMethod().Name}");

      // The new condition starts with an empty rule, so OK stays disabled until the user fills it
      // in.
      var newCond = new GlobalParameterOptCond(EditOpt, "");
      EditOpt.Conditions.Add(newCond);
      // Selecting the new condition makes it the one being edited.
      EditOpt.SelCond = newCond;
    }

    public ICommand DelCondCommand
    {
      // The command parameter is cast to GlobalParameterOptCond, so the binding must pass the
      // condition to remove.
      get { return new RelayCommand(o => DelCondCommand_Execute((GlobalParameterOptCond)o), DelCondCommand_CanExecute); }
    }
    private bool DelCondCommand_CanExecute(Object obj)
    {
      if (EditOpt.Conditions.Count > 0) return true;
      return false;
    }
    private void DelCondCommand_Execute(GlobalParameterOptCond cond)
    {
      Logger.LogDebug($"{this.GetType().Name}.{System.Reflection.MethodInfo.GetCurrentMethod().Name}");

      EditOpt.Conditions.Remove(cond);
    }

    public ICommand OkCommand
    {
      get { return new RelayCommand(o => OkCommand_Execute(), o => OkCommand_CanExecute()); }
    }
    /// <summary>
    /// Besides returning availability, this sets ErrorMessage each time the command is queried, so
    /// the message follows the current state of the conditions.
    /// </summary>
    private bool OkCommand_CanExecute()
    {
      // With no conditions there is nothing to validate: OK is allowed and any old message is
      // cleared.
      if (EditOpt.Conditions.Count < 1)
      {
        ErrorMessage = "";
        return true;
      }
      else
      {
        // Checks run in the order empty rule, invalid rule, empty value, and the first condition
        // that fails decides the message.
        foreach (var cond in EditOpt.Conditions)
        {
          if (String.IsNullOrEmpty(cond.Rule))
          {
            ErrorMessage = "'Rule' cannot be empty.";
            return false;
          }
          else
          {
            var mpoOpt = new OptRule(lspecFile, cond.Rule);
            var vRule = mpoOpt.ValidRule(lspecFile);
            // A non-null result marks a rule error, and its DisplayText shows where the parse
            // failed.
            if (vRule != null)
            {
              ErrorMessage = "Rule error near ' " + vRule.DisplayText + " '";
              return false;
            }
          }
          if (String.IsNullOrEmpty(cond.OptValue))
          {
            ErrorMessage = "'Value' cannot be empty.";
            return false;
          }
        }
        ErrorMessage = "";
        return true;
      }
    }
    private void OkCommand_Execute()
    {
      Logger.LogDebug($"{this.GetType().Name}.{System.Reflection.MethodInfo.GetCurrentMethod().Name}");

      // These rules already passed validation, so each one is replaced by the string OptRule
      // builds from it before the dialog returns.
      foreach (var cond in EditOpt.Conditions)
      {
        var mpoOpt = new OptRule(lspecFile, cond.Rule);
        cond.Rule = mpoOpt.GetRuleString();
      }
      DialogResult = true;
      Close();
    }

    public ICommand CancelCommand
    {
      get { return new RelayCommand(o => CancelCommand_Execute(), o => CancelCommand_CanExecute()); }
    }
    private bool CancelCommand_CanExecute()
    {
      return true;
    }
    private void CancelCommand_Execute()
    {
      Logger.LogDebug($"{this.GetType().Name}.{System.Reflection.MethodInfo.GetCurrentMethod().Name}");

      DialogResult = false;
      Close();
    }
    #endregion


    /// <summary>
    /// The caller's object is edited directly; Cancel only sets DialogResult false and does not
    /// undo the changes.
    /// </summary>
    public EditGlobalParameterOpt(GlobalParameterOpt _EditOpt)
    {
      InitializeComponent();

      EditOpt = _EditOpt;


      DataContext = this;
    }


  }
}
