/*
 * Handles one row of a control that edits the conditions of a global parameter option. The
 * rule-builder command receives the row's condition as its parameter. It opens a rule builder for
 * that condition, using the file held by the enclosing EditGlobalParameterOpt window and that
 * file's option groups. It writes the rule string back only if the user accepts.
 */
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using Autodesk.Revit.DB;
using GarbeRen.Common;
using GarbeRen.Common.Models;
using GarbeRen.Common.Views;
using GarbeRen.Revit.Models;
using Microsoft.VisualBasic.CompilerServices;
using RelayCommand = GarbeRen.Revit.Helpers.RelayCommand;

namespace GarbeRen.Revit.Views;

public partial class GlobalParameterOptCtrl
{
  public ICommand RuleBuilderCommand
  {
    // The command parameter must be a GlobalParameterOptCond, and the cast fails for any other
    // type.
    get { return new RelayCommand(a0 => RuleBuilderCommand_Execute((GlobalParameterOptCond)a0), RuleBuilderCommand_CanExecute); }
  }

  private bool RuleBuilderCommand_CanExecute(object obj)
  {
    return true;
  }

  private void RuleBuilderCommand_Execute(GlobalParameterOptCond cond)
  {
    Logger.LogDebug($"{nameof(GlobalParameterOptCtrl)}.{nameof(RuleBuilderCommand_Execute)}", []);
    // The control takes lspecFile from its host window, so it works only when that window is an
    // EditGlobalParameterOpt.
    var hw = Window.GetWindow(this) as EditGlobalParameterOpt;
    var _lspecFile = hw.lspecFile;
    RuleBuilder rb = new RuleBuilder(hw.lspecFile);
    rb.Rule = new OptRule(_lspecFile, cond.Rule);
    rb.OptGroups = GarbeRenXml.GetOptGroups(_lspecFile, null, null, true);
    bool? result = rb.ShowDialog();
    if (result.GetValueOrDefault())
      cond.Rule = rb.Rule.GetRuleString();
    tbRule.Focus();
  }

  private void Button_Click(object sender, System.Windows.RoutedEventArgs e)
  {
    Logger.LogDebug($"{nameof(GlobalParameterOptCtrl)}.{nameof(Button_Click)}", []);
  }

  public GlobalParameterOptCtrl() => this.InitializeComponent();
}
