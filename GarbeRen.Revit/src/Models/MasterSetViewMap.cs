/*
 * Holds one row of a mapping editor: three lists built from enums, three parameter lists, and a
 * selected item for each list plus a free text value. The constructor fills the enum lists fresh
 * for each row, makes new parameter lists or reuses a template row's lists, and picks the first
 * source view type and source value type. Every property is registered with no metadata, so
 * nothing reacts when a selection changes. Callers read the Sel* properties and CustomValue
 * directly.
 */
using System.Collections.ObjectModel;
using Microsoft.VisualBasic.CompilerServices;

namespace GarbeRen.Revit.Models;

/// <summary>
/// One mapping row from a source view or sheet value to a target parameter. It holds the choice
/// lists and the selected items for binding.
/// </summary>
public class MasterSetViewMap : DependencyObject
{
  /// <summary>
  /// Registered without metadata, so this list is null until the constructor assigns it. The same
  /// holds for every other property in the class.
  /// </summary>
  public static DependencyProperty SourceViewTypesProperty = DependencyProperty.Register("SourceViewTypes", typeof(ObservableCollection<EnumModel>), typeof(MasterSetViewMap));
  public ObservableCollection<EnumModel> SourceViewTypes {
    get { return (ObservableCollection<EnumModel>)GetValue(SourceViewTypesProperty); }
    set { SetValue(SourceViewTypesProperty, value); }
  }

  /// <summary>
  /// This list is paired with SelSourceValueType. Because each row builds its own list, the
  /// selected item must come from this row's list and not from another row's.
  /// </summary>
  public static DependencyProperty SourceValueTypesProperty = DependencyProperty.Register("SourceValueTypes", typeof(ObservableCollection<EnumModel>), typeof(MasterSetViewMap));
  public ObservableCollection<EnumModel> SourceValueTypes {
    get { return (ObservableCollection<EnumModel>)GetValue(SourceValueTypesProperty); }
    set { SetValue(SourceValueTypesProperty, value); }
  }

  /// <summary>
  /// This list and SourceSheetParameters are separate lists of ParameterModel. One holds candidates
  /// from views and the other from sheets, chosen through SelSourceViewParameter and
  /// SelSourceSheetParameter.
  /// </summary>
  public static DependencyProperty SourceViewParametersProperty = DependencyProperty.Register("SourceViewParameters", typeof(ObservableCollection<ParameterModel>), typeof(MasterSetViewMap));
  public ObservableCollection<ParameterModel> SourceViewParameters {
    get { return (ObservableCollection<ParameterModel>)GetValue(SourceViewParametersProperty); }
    set { SetValue(SourceViewParametersProperty, value); }
  }

  public static DependencyProperty SourceSheetParametersProperty = DependencyProperty.Register("SourceSheetParameters", typeof(ObservableCollection<ParameterModel>), typeof(MasterSetViewMap));
  public ObservableCollection<ParameterModel> SourceSheetParameters {
    get { return (ObservableCollection<ParameterModel>)GetValue(SourceSheetParametersProperty); }
    set { SetValue(SourceSheetParametersProperty, value); }
  }

  /// <summary>
  /// This is the only enum list whose selection, SelOptSetValue, gets no default in the
  /// constructor.
  /// </summary>
  public static DependencyProperty OptionSetValueTypesProperty = DependencyProperty.Register("OptionSetValueTypes", typeof(ObservableCollection<EnumModel>), typeof(MasterSetViewMap));
  public ObservableCollection<EnumModel> OptionSetValueTypes {
    get { return (ObservableCollection<EnumModel>)GetValue(OptionSetValueTypesProperty); }
    set { SetValue(OptionSetValueTypesProperty, value); }
  }

  /// <summary>
  /// When the row is built from a template, this can be the same collection as the template's
  /// TargetParameters.
  /// </summary>
  public static DependencyProperty TargetParametersProperty = DependencyProperty.Register("TargetParameters", typeof(ObservableCollection<ParameterModel>), typeof(MasterSetViewMap));
  public ObservableCollection<ParameterModel> TargetParameters {
    get { return (ObservableCollection<ParameterModel>)GetValue(TargetParametersProperty); }
    set { SetValue(TargetParametersProperty, value); }
  }

  /// <summary>
  /// The constructor sets this to an instance taken from this row's SourceViewTypes. An EnumModel
  /// from another row's list is a different object, even if it has the same name and value.
  /// </summary>
  public static DependencyProperty SelSourceViewTypeProperty = DependencyProperty.Register("SelSourceViewType", typeof(EnumModel), typeof(MasterSetViewMap));
  public EnumModel SelSourceViewType {
    get { return (EnumModel)GetValue(SelSourceViewTypeProperty); }
    set { SetValue(SelSourceViewTypeProperty, value); }
  }

  public static DependencyProperty SelSourceValueTypeProperty = DependencyProperty.Register("SelSourceValueType", typeof(EnumModel), typeof(MasterSetViewMap));
  public EnumModel SelSourceValueType {
    get { return (EnumModel)GetValue(SelSourceValueTypeProperty); }
    set { SetValue(SelSourceValueTypeProperty, value); }
  }

  /// <summary>
  /// Both parameter selections start null. The constructor sets no default for either of them.
  /// </summary>
  public static DependencyProperty SelSourceViewParameterProperty = DependencyProperty.Register("SelSourceViewParameter", typeof(ParameterModel), typeof(MasterSetViewMap));
  public ParameterModel SelSourceViewParameter {
    get { return (ParameterModel)GetValue(SelSourceViewParameterProperty); }
    set { SetValue(SelSourceViewParameterProperty, value); }
  }

  public static DependencyProperty SelSourceSheetParameterProperty = DependencyProperty.Register("SelSourceSheetParameter", typeof(ParameterModel), typeof(MasterSetViewMap));
  public ParameterModel SelSourceSheetParameter {
    get { return (ParameterModel)GetValue(SelSourceSheetParameterProperty); }
    set { SetValue(SelSourceSheetParameterProperty, value); }
  }

  public static DependencyProperty SelOptSetValueProperty = DependencyProperty.Register("SelOptSetValue", typeof(EnumModel), typeof(MasterSetViewMap));
  public EnumModel SelOptSetValue {
    get { return (EnumModel)GetValue(SelOptSetValueProperty); }
    set { SetValue(SelOptSetValueProperty, value); }
  }

  /// <summary>
  /// Left as empty text by the constructor rather than null.
  /// </summary>
  public static DependencyProperty CustomValueProperty = DependencyProperty.Register("CustomValue", typeof(string), typeof(MasterSetViewMap));
  public string CustomValue {
    get { return Conversions.ToString(GetValue(CustomValueProperty)); }
    set { SetValue(CustomValueProperty, value); }
  }

  /// <summary>
  /// This starts null, even when a template is given, because the template's selections are not
  /// copied.
  /// </summary>
  public static DependencyProperty SelTargetParameterProperty = DependencyProperty.Register("SelTargetParameter", typeof(ParameterModel), typeof(MasterSetViewMap));
  public ParameterModel SelTargetParameter {
    get { return (ParameterModel)GetValue(SelTargetParameterProperty); }
    set { SetValue(SelTargetParameterProperty, value); }
  }

  /// <summary>
  /// The enum choice lists are rebuilt for every row, each EnumModel holding the member name and
  /// its integer value.
  /// </summary>
  public MasterSetViewMap(MasterSetViewMap tmplt = null)
  {
    // A new collection is made for each row, so adding or removing items here never affects
    // another row.
    SourceViewTypes = new ObservableCollection<EnumModel>();
    foreach (MasterSetViewMapSourceViewType viewType in Enum.GetValues(typeof(MasterSetViewMapSourceViewType)))
    {
      // Each item pairs the member name with its integer value. For example, a member whose value
      // is 2 becomes an EnumModel holding that name and 2.
      SourceViewTypes.Add(new EnumModel(viewType.ToString(), (int)viewType));
    }

    SourceValueTypes = new ObservableCollection<EnumModel>();
    // Enum.GetValues returns every defined member, so the list grows by itself when a member is
    // added to the enum.
    foreach (MasterSetViewMapSourceValueType valueType in Enum.GetValues(typeof(MasterSetViewMapSourceValueType)))
    {
      SourceValueTypes.Add(new EnumModel(valueType.ToString(), (int)valueType));
    }

    OptionSetValueTypes = new ObservableCollection<EnumModel>();
    foreach (OptionSetValueType valueType in Enum.GetValues(typeof(OptionSetValueType)))
    {
      // SelOptSetValue gets no default and stays null until chosen.
      OptionSetValueTypes.Add(new EnumModel(valueType.ToString(), (int)valueType));
    }

    // A row with no template starts with three empty parameter lists, to be filled by the caller.
    if (tmplt == null)
    {
      SourceViewParameters = new ObservableCollection<ParameterModel>();
      SourceSheetParameters = new ObservableCollection<ParameterModel>();
      TargetParameters = new ObservableCollection<ParameterModel>();
    }
    else
    {
      // The parameter lists are the template's own collection instances, not copies. A change to
      // one is seen by every row built from that template.
      SourceViewParameters = tmplt.SourceViewParameters;
      // Only the lists are taken from the template. Its CustomValue and all of its selections are
      // not carried over.
      SourceSheetParameters = tmplt.SourceSheetParameters;
      TargetParameters = tmplt.TargetParameters;
    }

    // An empty string keeps bound text from starting as null.
    CustomValue = "";
    // Enum.GetValues orders members by value, so the defaults are the members with the smallest
    // values. Each of the two enums needs at least one member or indexing throws.
    SelSourceViewType = SourceViewTypes[0];
    // The default is the first item from the list built just above, so it is an instance that list
    // actually contains.
    SelSourceValueType = SourceValueTypes[0];
  }
}
