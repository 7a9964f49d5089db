/*
 * Holds one condition of a linked-file option as WPF dependency properties, so a view can bind the
 * chosen parameter, the element, enum or yes/no value, and the rule text. Change callbacks on
 * SelProperty, SelElemValue, SelEnumValue and YesNoValue copy the picked value into ParameterId,
 * ElementId or the string OptValue. They do this only while the owning LinkedFileOpt is not
 * loading, so values restored during loading are not reset. UpdateConditionDisplay then reads
 * Rule, ParameterId, ElementId and OptValue to build the readable text in ConditionDisplay. The
 * callbacks read LinkedFileOpt, so it must be set before any selection changes.
 */
using System.Linq;
using GarbeRen.Common.Models;
using Microsoft.VisualBasic.CompilerServices;

namespace GarbeRen.Revit.Models;

public class LinkedFileOptCond : DependencyObject
{
    public static DependencyProperty InitialParameterProperty = DependencyProperty.Register("InitialParameter", typeof(Parameter), typeof(LinkedFileOptCond));
    public Parameter InitialParameter {
      get { return (Parameter)GetValue(InitialParameterProperty); }
      set { SetValue(InitialParameterProperty, value); }
    }

    public static DependencyProperty InitialOptValueProperty = DependencyProperty.Register("InitialOptValue", typeof(string), typeof(LinkedFileOptCond));
    public string InitialOptValue {
      get { return Conversions.ToString(GetValue(InitialOptValueProperty)); }
      set { SetValue(InitialOptValueProperty, value); }
    }

    public static DependencyProperty LinkedFileOptProperty = DependencyProperty.Register("LinkedFileOpt", typeof(LinkedFileOpt), typeof(LinkedFileOptCond));
    public LinkedFileOpt LinkedFileOpt {
      get { return (LinkedFileOpt)GetValue(LinkedFileOptProperty); }
      set { SetValue(LinkedFileOptProperty, value); }
    }
    public static DependencyProperty RuleProperty = DependencyProperty.Register("Rule", typeof(string), typeof(LinkedFileOptCond));
    public string Rule {
      get { return Conversions.ToString(GetValue(RuleProperty)); }
      set { SetValue(RuleProperty, value); }
    }

    /// <summary>
    /// Plain fields, not dependency properties, so bindings are not notified when the callbacks
    /// change them; null and InvalidElementId both mean "nothing chosen".
    /// </summary>
    public ElementId ParameterId;
    public ElementId ElementId;

    public static DependencyProperty CurrentFilePathProperty = DependencyProperty.Register("CurrentFilePath", typeof(string), typeof(LinkedFileOptCond));
    public string CurrentFilePath {
      get { return Conversions.ToString(GetValue(CurrentFilePathProperty)); }
      set { SetValue(CurrentFilePathProperty, value); }
    }

    public static DependencyProperty NewFilePathProperty = DependencyProperty.Register("NewFilePath", typeof(string), typeof(LinkedFileOptCond));
    public string NewFilePath {
      get { return Conversions.ToString(GetValue(NewFilePathProperty)); }
      set { SetValue(NewFilePathProperty, value); }
    }

    public static DependencyProperty SelPropertyProperty = DependencyProperty.Register("SelProperty", typeof(PropertyModel), typeof(LinkedFileOptCond), new FrameworkPropertyMetadata(OnSelPropertyChanged));
    public PropertyModel SelProperty {
      get { return (PropertyModel)GetValue(SelPropertyProperty); }
      set { SetValue(SelPropertyProperty, value); }
    }
    /// <summary>
    /// A new parameter makes the old element, enum and yes/no choices meaningless, so they are all
    /// cleared and OptValue is reset to match the new parameter's type.
    /// </summary>
    private static void OnSelPropertyChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
    {
      Logger.LogDebug($"{nameof(LinkedFileOptCond)}.{nameof(OnSelPropertyChanged)}");
      LinkedFileOptCond locObj = (LinkedFileOptCond)d;
      if (locObj.LinkedFileOpt.IsLoading == false)
      {
        if ((locObj.SelProperty?.Parameter) == null) { locObj.ParameterId = null; } else { locObj.ParameterId = locObj.SelProperty.Parameter.Id; }
        // Setting these to null or false fires their own callbacks only if the value actually
        // changes; for example, OnSelEnumValueChanged ignores null, so OptValue is set explicitly
        // below.
        locObj.SelElemValue = null;
        locObj.ElementId = null;
        locObj.SelEnumValue = null;
        locObj.YesNoValue = false;
        // A Yes/No parameter never has an empty value: YesNoValue was just set to false, so
        // Convert.ToInt32(false) gives 0 and OptValue becomes "0". Every other type starts with
        // "".
        if ((locObj.SelProperty?.Parameter) is not null && locObj.SelProperty.Parameter.Definition.GetDataType() == SpecTypeId.Boolean.YesNo)
        {
          locObj.OptValue = Convert.ToInt32(locObj.YesNoValue).ToString();
        }
        else
        {
          locObj.OptValue = "";
        }
      }
    }

    public static DependencyProperty SelElemValueProperty = DependencyProperty.Register("SelElemValue", typeof(Element), typeof(LinkedFileOptCond), new FrameworkPropertyMetadata(OnSelElemValueChanged));
    public Element SelElemValue {
      get { return (Element)GetValue(SelElemValueProperty); }
      set { SetValue(SelElemValueProperty, value); }
    }
    /// <summary>
    /// Keeps ElementId in step with the picked element; clearing the element gives null, not
    /// InvalidElementId.
    /// </summary>
    private static void OnSelElemValueChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
    {
      Logger.LogDebug($"{nameof(LinkedFileOptCond)}.{nameof(OnSelElemValueChanged)}");
      LinkedFileOptCond locObj = (LinkedFileOptCond)d;
      if (locObj.LinkedFileOpt.IsLoading == false)
      {
        if ((locObj.SelElemValue) == null) { locObj.ElementId = null; } else { locObj.ElementId = locObj.SelElemValue.Id; }
      }
    }

    public static DependencyProperty SelEnumValueProperty = DependencyProperty.Register("SelEnumValue", typeof(EnumModel), typeof(LinkedFileOptCond), new FrameworkPropertyMetadata(OnSelEnumValueChanged));
    public EnumModel SelEnumValue {
      get { return (EnumModel)GetValue(SelEnumValueProperty); }
      set { SetValue(SelEnumValueProperty, value); }
    }
    /// <summary>
    /// Only a non-null choice writes OptValue, so clearing the enum leaves the previous OptValue in
    /// place.
    /// </summary>
    private static void OnSelEnumValueChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
    {
      LinkedFileOptCond locObj = (LinkedFileOptCond)d;
      if (locObj.LinkedFileOpt.IsLoading == false)
      {
        if ((locObj.SelEnumValue) is not null) { locObj.OptValue = locObj.SelEnumValue.Value.ToString(); }
      }
    }

    public static DependencyProperty YesNoValueProperty = DependencyProperty.Register("YesNoValue", typeof(bool), typeof(LinkedFileOptCond), new FrameworkPropertyMetadata(OnYesNoValueChanged));
    public bool YesNoValue {
      get { return Conversions.ToBoolean(GetValue(YesNoValueProperty)); }
      set { SetValue(YesNoValueProperty, value); }
    }
    /// <summary>
    /// Stores the flag as "1" for true and "0" for false, but only when the selected parameter is a
    /// Yes/No parameter; for other types OptValue is left alone.
    /// </summary>
    private static void OnYesNoValueChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
    {
      Logger.LogDebug($"{nameof(LinkedFileOptCond)}.{nameof(OnYesNoValueChanged)}");
      LinkedFileOptCond locObj = (LinkedFileOptCond)d;
      if (locObj.LinkedFileOpt.IsLoading == false)
      {
        if ((locObj.SelProperty?.Parameter) is not null && locObj.SelProperty.Parameter.Definition.GetDataType() == SpecTypeId.Boolean.YesNo)
        {
          locObj.OptValue = Convert.ToInt32(locObj.YesNoValue).ToString();
        }
      }
    }

    public static DependencyProperty OptValueProperty = DependencyProperty.Register("OptValue", typeof(string), typeof(LinkedFileOptCond));
    public string OptValue {
      get { return Conversions.ToString(GetValue(OptValueProperty)); }
      set { SetValue(OptValueProperty, value); }
    }
    public static DependencyProperty ConditionDisplayProperty = DependencyProperty.Register("ConditionDisplay", typeof(string), typeof(LinkedFileOptCond));
    public string ConditionDisplay {
      get { return Conversions.ToString(GetValue(ConditionDisplayProperty)); }
      set { SetValue(ConditionDisplayProperty, value); }
    }

    /// <summary>
    /// Builds "IF {Rule} THEN {parameter} = {value}". For example, Rule "A" with a Yes/No parameter
    /// "Garage" and OptValue "1" gives "IF A THEN Garage = 1". With no valid ParameterId the text
    /// stops at "IF A THEN ". For an ElementId parameter with no element chosen, it ends at "= ".
    /// </summary>
    public void UpdateConditionDisplay(Document doc = null)
    {
      Logger.LogDebug($"{nameof(LinkedFileOptCond)}.{nameof(UpdateConditionDisplay)}");
      string conditionPort = "";
      string conditionPart;
      string conditionFix;
      conditionPort = $"IF {Rule} THEN ";
      if ((ParameterId is not null) && ParameterId != ElementId.InvalidElementId)
      {
        // The id value is cast to BuiltInParameter for built-in parameters; other parameters are
        // found by id among the parameters of Elem.
        Parameter locParameter = LinkedFileOpt.Elem.get_Parameter((BuiltInParameter)ParameterId.Value) ?? LinkedFileOpt.Elem.Parameters.Cast<Parameter>().FirstOrDefault(p => p.Id == ParameterId);
        conditionPort += locParameter.Definition.Name + " = ";
        // ElementId parameters show the element name, with element types shown as "FamilyName:
        // Name"; all other storage types show the OptValue string.
        if (locParameter.StorageType is StorageType.ElementId)
        {
          if ((ElementId != null && ElementId != Autodesk.Revit.DB.ElementId.InvalidElementId))
          {
            Element e;
            // Without a document the cached SelElemValue is used; with one, the element is looked
            // up again by ElementId in that document.
            if (doc == null) { e = SelElemValue; } else { e = doc.GetElement(ElementId); }
            if (e is ElementType et) { conditionPort += et.FamilyName + ": " + et.Name; } else { conditionPort += e.Name; }
          }
        }
        else
        {
          conditionPort += OptValue;
        }
      }
      ConditionDisplay = conditionPort;
    }

    /// <summary>
    /// Leaves LinkedFileOpt null, so it must be assigned before the selection callbacks run.
    /// </summary>
    public LinkedFileOptCond()
    {
      OptValue = "";
      ConditionDisplay = "";
    }

    /// <summary>
    /// po becomes the owner whose IsLoading flag gates the callbacks; r is the rule text shown
    /// after IF.
    /// </summary>
    public LinkedFileOptCond(LinkedFileOpt po, string r = "")
    {
      LinkedFileOpt = po;
      OptValue = "";
      ConditionDisplay = "";
      Rule = r;
    }
}
