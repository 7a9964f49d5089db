/*
 * Bindable entry that pairs a Revit ViewSheetSet with its own ViewSheetSetModel, PDF export
 * settings, a rule string and a check flag. Each constructor creates new model objects, so no two
 * instances share settings.
 */
using GarbeRen.Common.Models;
using Microsoft.VisualBasic.CompilerServices;

namespace GarbeRen.Revit.Models;

public class LotJobSheetSet : DependencyObject
{
  /// <summary>
  /// Starts checked with no sheet set assigned.
  /// </summary>
  public LotJobSheetSet()
  {
    IsChecked = true;
    ViewSheetSetModel = new ViewSheetSetModel();
    ViewSheetSet = null;
    Rule = "";
    ExportPDFSettingsModel = new ExportPDFSettingsModel();
  }

  /// <summary>
  /// IsChecked is not set here, so it keeps the registered default of false, unlike the
  /// parameterless constructor.
  /// </summary>
  public LotJobSheetSet(ViewSheetSet vss)
  {
    ViewSheetSetModel = new ViewSheetSetModel();
    ViewSheetSet = vss;
    Rule = "";
    ExportPDFSettingsModel = new ExportPDFSettingsModel();
  }

  public static DependencyProperty ViewSheetSetProperty = DependencyProperty.Register("ViewSheetSet", typeof(ViewSheetSet), typeof(LotJobSheetSet));
  public ViewSheetSet ViewSheetSet {
    get { return (ViewSheetSet)GetValue(ViewSheetSetProperty); }
    set { SetValue(ViewSheetSetProperty, value); }
  }

  public static DependencyProperty ExportPDFSettingsModelProperty = DependencyProperty.Register("ExportPDFSettingsModel", typeof(ExportPDFSettingsModel), typeof(LotJobSheetSet));
  public ExportPDFSettingsModel ExportPDFSettingsModel {
    get { return (ExportPDFSettingsModel)GetValue(ExportPDFSettingsModelProperty); }
    set { SetValue(ExportPDFSettingsModelProperty, value); }
  }
  public static DependencyProperty ViewSheetSetModelProperty = DependencyProperty.Register("ViewSheetSetModel", typeof(ViewSheetSetModel), typeof(LotJobSheetSet));
  public ViewSheetSetModel ViewSheetSetModel {
    get { return (ViewSheetSetModel)GetValue(ViewSheetSetModelProperty); }
    set { SetValue(ViewSheetSetModelProperty, value); }
  }

  public static DependencyProperty RuleProperty = DependencyProperty.Register("Rule", typeof(string), typeof(LotJobSheetSet));
  public string Rule {
    get { return Conversions.ToString(GetValue(RuleProperty)); }
    set { SetValue(RuleProperty, value); }
  }

  /// <summary>
  /// Registered without metadata, so the default value is false.
  /// </summary>
  public static DependencyProperty IsCheckedProperty = DependencyProperty.Register("IsChecked", typeof(bool), typeof(LotJobSheetSet));
  public bool IsChecked {
    get { return Conversions.ToBoolean(GetValue(IsCheckedProperty)); }
    set { SetValue(IsCheckedProperty, value); }
  }
}
