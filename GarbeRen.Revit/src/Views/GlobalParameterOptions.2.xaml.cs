/*
 * Lists the document's global parameters in a grid and lets the user edit the option attached to
 * the selected parameter. A double-click or the edit command loads the parameter's option and
 * opens EditGlobalParameterOpt on it. When the user accepts, the option is saved to the document
 * and the whole list is rebuilt from the document. lspecFile must be set by the caller before
 * editing, because it is passed on to the edit window.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Windows;
using System.Windows.Input;
using Autodesk.Revit.DB;
using GarbeRen.Common;
using GarbeRen.Common.Models;
using GarbeRen.Revit.Helpers;
using GarbeRen.Revit.Models;
using Microsoft.VisualBasic.CompilerServices;
using RelayCommand = GarbeRen.Revit.Helpers.RelayCommand;
using static GarbeRen.Revit.OptionTools;
using static GarbeRen.Revit.ProjectTools;

namespace GarbeRen.Revit.Views;

public partial class GlobalParameterOptions
{
  public static readonly DependencyProperty GlobalParametersProperty = DependencyProperty.Register("GlobalParameters", typeof(ObservableCollection<GlobalParameter>), typeof(GlobalParameterOptions));
  public ObservableCollection<GlobalParameter> GlobalParameters
  {
    get => (ObservableCollection<GlobalParameter>)GetValue(GlobalParametersProperty);

    set => SetValue(GlobalParametersProperty, value);
  }

  /// <summary>
  /// Public fields rather than dependency properties. The constructor sets doc, and lspecFile is
  /// never set in this class.
  /// </summary>
  public string lspecFile;
  public Document doc;

  private void dgGlobalParameters_MouseDoubleClick(object sender, MouseButtonEventArgs e)
  {
    Logger.LogDebug($"{nameof(GlobalParameterOptions)}.{nameof(dgGlobalParameters_MouseDoubleClick)}", []);
    // A double-click on empty grid space leaves SelectedItem null, so nothing opens.
    if (this.dgGlobalParameters.SelectedItem != null)
      EditGlobalParameterOption();
  }

  private void EditGlobalParameterOption()
  {
    Logger.LogDebug($"{nameof(GlobalParameterOptions)}.{nameof(EditGlobalParameterOption)}", []);
    var gp = (GlobalParameter)this.dgGlobalParameters.SelectedItem;
    GlobalParameterOption gpo = GetGlobalParameterOption(doc, gp);
    EditGlobalParameterOpt egpo = new EditGlobalParameterOpt(gpo);
    egpo.lspecFile = this.lspecFile;
    // An option with no conditions gets one blank condition, so the edit window always has at
    // least one row to work on.
    if (egpo.EditOpt.Conditions.Count < 1)
      egpo.EditOpt.Conditions.Add(new GlobalParameterOptCond(egpo.EditOpt, ""));
    bool? results = egpo.ShowDialog();
    if (results.GetValueOrDefault())
    {
      // After saving, the collection is replaced rather than the row updated, so the grid shows
      // exactly what the document now holds. This also clears the previous selection.
      SaveGlobalParameterOption(doc, egpo.EditOpt);
      this.GlobalParameters = new ObservableCollection<GlobalParameter>(GetGlobalParameters(doc));
    }
  }

  public ICommand EditGlobalParameterOptionCommand
  {
    get
    {
      return new RelayCommand(EditGlobalParameterOptionCommand_Execute, EditGlobalParameterOptionCommand_CanExecute);
    }
  }

  private bool EditGlobalParameterOptionCommand_CanExecute(object obj)
  {
    // Keeps the edit command disabled until a grid row is selected, since
    // EditGlobalParameterOption casts SelectedItem directly.
    if (this.dgGlobalParameters.SelectedItem == null)
      return false;

    return true;
  }

  private void EditGlobalParameterOptionCommand_Execute(object obj)
  {
    Logger.LogDebug($"{nameof(GlobalParameterOptions)}.{nameof(EditGlobalParameterOptionCommand_Execute)}", []);
    EditGlobalParameterOption();
  }

  public GlobalParameterOptions(Document _doc)
  {
    InitializeComponent();
    doc = _doc;
    GlobalParameters = new ObservableCollection<GlobalParameter>(GetGlobalParameters(doc));
    this.DataContext = this;
  }
}
