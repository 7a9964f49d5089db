/*
 * Holds one condition of a property option: a rule text, the chosen parameter, the value that
 * parameter must take, and a readable summary. Selections made through the Sel and YesNo
 * properties flow through change callbacks into the plain ParameterId, ElementId and OptValue
 * fields, which PropertyOpt compares in FindDuplicate and restores in PrepareForEdit. Every
 * callback first checks the owning PropertyOpt's IsLoading flag and does nothing while it is true.
 * UpdateConditionDisplay turns the stored state into text.
 */
using System;
using System.Windows;
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;
using Microsoft.VisualBasic.CompilerServices;

namespace GarbeRen.Revit.Models
{
    /// <summary>
    /// Represents a condition for a property option, including its rule, property, and values.
    /// </summary>
    public class PropertyOptCond : DependencyObject
    {
        /// <summary>
        /// Plain fields rather than dependency properties, so changes to them raise no binding
        /// notifications; null means no parameter or element has been chosen.
        /// </summary>
        public ElementId? ParameterId;
        public ElementId? ElementId;
        public static DependencyProperty InitialParameterProperty = DependencyProperty.Register("InitialParameter", typeof(Parameter), typeof(PropertyOptCond));
        public Parameter InitialParameter
        {
            get => (Parameter)GetValue(InitialParameterProperty);
            set => SetValue(InitialParameterProperty, value);
        }

        public static DependencyProperty InitialOptValueProperty = DependencyProperty.Register("InitialOptValue", typeof(string), typeof(PropertyOptCond));
        public string InitialOptValue
        {
            get => Conversions.ToString(GetValue(InitialOptValueProperty));
            set => SetValue(InitialOptValueProperty, value);
        }

        public static DependencyProperty PropertyOptProperty = DependencyProperty.Register("PropertyOpt", typeof(PropertyOpt), typeof(PropertyOptCond));
        public PropertyOpt PropertyOpt
        {
            get => (PropertyOpt)GetValue(PropertyOptProperty);
            set => SetValue(PropertyOptProperty, value);
        }

        public static DependencyProperty RuleProperty = DependencyProperty.Register("Rule", typeof(string), typeof(PropertyOptCond));
        public string Rule
        {
            get => Conversions.ToString(GetValue(RuleProperty));
            set => SetValue(RuleProperty, value);
        }

        public static DependencyProperty SelPropertyProperty = DependencyProperty.Register("SelProperty", typeof(PropertyModel), typeof(PropertyOptCond), new FrameworkPropertyMetadata(OnSelPropertyChanged));
        public PropertyModel SelProperty
        {
            get => (PropertyModel)GetValue(SelPropertyProperty);
            set => SetValue(SelPropertyProperty, value);
        }

        /// <summary>
        /// Choosing a new parameter resets all value selections, because an element, enum or Yes/No
        /// value chosen for the old parameter does not apply to the new one. For a Yes/No
        /// parameter, OptValue becomes "0" to match the reset false flag; for any other parameter,
        /// it becomes empty.
        /// </summary>
        private static void OnSelPropertyChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            GarbeRen.Revit.Logging.Logger.LogDebug($"{nameof(PropertyOptCond)}.{nameof(OnSelPropertyChanged)}");
            var pc = (PropertyOptCond)d;
            // The owning PropertyOpt must be set before SelProperty changes, because its IsLoading
            // flag is read here; the same holds for the other callbacks.
            if (pc.PropertyOpt.IsLoading == false)
            {
                if ((pc.SelProperty is object) && (pc.SelProperty.Parameter is object))
                    pc.ParameterId = pc.SelProperty.Parameter.Id;
                else
                {
                    pc.ParameterId = null;
                }

                pc.SelElemValue = null;
                pc.ElementId = null;
                pc.SelEnumValue = null;
                pc.YesNoValue = false;
                if ((pc.SelProperty is object) && (pc.SelProperty.Parameter is object) && pc.SelProperty.Parameter.Definition.GetDataType() == Autodesk.Revit.DB.SpecTypeId.Boolean.YesNo)
                    pc.OptValue = Convert.ToInt32(pc.YesNoValue).ToString();
                else
                {
                    pc.OptValue = "";
                }
            }
        }

        public static DependencyProperty SelElemValueProperty = DependencyProperty.Register("SelElemValue", typeof(Element), typeof(PropertyOptCond), new FrameworkPropertyMetadata(OnSelElemValueChanged));
        public Element SelElemValue
        {
            get => (Element)GetValue(SelElemValueProperty);
            set => SetValue(SelElemValueProperty, value);
        }

        /// <summary>
        /// Keeps ElementId in step with the chosen element, and clears it when the selection is
        /// cleared.
        /// </summary>
        private static void OnSelElemValueChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            var pc = (PropertyOptCond)d;
            if (pc.PropertyOpt.IsLoading == false)
                if (pc.SelElemValue is object)
                    pc.ElementId = pc.SelElemValue.Id;
                else
                {
                    pc.ElementId = null;
                }
        }

        public static DependencyProperty SelEnumValueProperty = DependencyProperty.Register("SelEnumValue", typeof(EnumModel), typeof(PropertyOptCond), new FrameworkPropertyMetadata(OnSelEnumValueChanged));
        public EnumModel SelEnumValue
        {
            get => (EnumModel)GetValue(SelEnumValueProperty);
            set => SetValue(SelEnumValueProperty, value);
        }

        /// <summary>
        /// Stores the enum's numeric value as text in OptValue; clearing the selection leaves
        /// OptValue unchanged.
        /// </summary>
        private static void OnSelEnumValueChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            var pc = (PropertyOptCond)d;
            if (pc.PropertyOpt.IsLoading == false)
                if (pc.SelEnumValue is object)
                    pc.OptValue = pc.SelEnumValue.Value.ToString();
        }

        public static DependencyProperty YesNoValueProperty = DependencyProperty.Register("YesNoValue", typeof(bool), typeof(PropertyOptCond), new FrameworkPropertyMetadata(OnYesNoValueChanged));
        public bool YesNoValue
        {
            get => Conversions.ToBoolean(GetValue(YesNoValueProperty));
            set => SetValue(YesNoValueProperty, value);
        }

        /// <summary>
        /// Writes "1" or "0" into OptValue, but only while the selected parameter is of Yes/No
        /// type.
        /// </summary>
        private static void OnYesNoValueChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            GarbeRen.Revit.Logging.Logger.LogDebug($"{nameof(PropertyOptCond)}.{nameof(OnYesNoValueChanged)}");
            var pc = (PropertyOptCond)d;
            if (pc.PropertyOpt.IsLoading == false)
                if ((pc.SelProperty is object) && (pc.SelProperty.Parameter is object) && pc.SelProperty.Parameter.Definition.GetDataType() == Autodesk.Revit.DB.SpecTypeId.Boolean.YesNo)
                    pc.OptValue = Convert.ToInt32(pc.YesNoValue).ToString();
        }

        /// <summary>
        /// Holds the condition's value as text, such as an enum number or "0"/"1" for a Yes/No
        /// parameter; element choices are kept in ElementId rather than here.
        /// </summary>
        public static DependencyProperty OptValueProperty = DependencyProperty.Register("OptValue", typeof(string), typeof(PropertyOptCond));
        public string OptValue
        {
            get => Conversions.ToString(GetValue(OptValueProperty));
            set => SetValue(OptValueProperty, value);
        }

        public static DependencyProperty ConditionDisplayProperty = DependencyProperty.Register("ConditionDisplay", typeof(string), typeof(PropertyOptCond));
        public string ConditionDisplay
        {
            get => Conversions.ToString(GetValue(ConditionDisplayProperty));
            set => SetValue(ConditionDisplayProperty, value);
        }

        /// <summary>
        /// Builds text of the form "IF rule THEN parameter = value" and stores it in
        /// ConditionDisplay. With rule "Walls", a string parameter named Mark and OptValue "A", the
        /// result is "IF Walls THEN Mark = A". Without a valid ParameterId, the text stops at "IF
        /// Walls THEN ".
        /// </summary>
        public void UpdateConditionDisplay(Document? doc = null)
        {
            GarbeRen.Revit.Logging.Logger.LogDebug($"{nameof(PropertyOptCond)}.{nameof(UpdateConditionDisplay)}");
            string ConditionStr = "";
            ConditionStr = "IF " + Rule + " THEN ";
            if (ParameterId != null && ParameterId != ElementId.InvalidElementId)
            {
                // The id is first tried as a BuiltInParameter. For a positive id, the element's
                // parameters are scanned and the one with a matching Id replaces that lookup. Elem
                // must carry the parameter, since its Definition is read next.
                Parameter param = this.PropertyOpt.Elem.get_Parameter((BuiltInParameter)ParameterId.Value);
                if (ParameterId.Value > 0)
                    foreach (Parameter p in this.PropertyOpt.Elem.Parameters)
                        if (p.Id == ParameterId)
                            param = p;
                ConditionStr += param.Definition.Name + " = ";
                if (param.StorageType == StorageType.ElementId)
                {
                    // Element values are named from the document when one is given, otherwise from
                    // SelElemValue. Element types show as "FamilyName: Name", and an id that
                    // resolves to nothing adds no value text.
                    if (ElementId != null && ElementId != ElementId.InvalidElementId)
                    {
                        Element? elem = doc is object ? doc.GetElement(ElementId) : SelElemValue;
                        if (elem is ElementType et)
                            ConditionStr += et.FamilyName + ": " + et.Name;
                        else if (elem is object)
                            ConditionStr += elem.Name;
                    }
                }
                else
                {
                    ConditionStr += OptValue;
                }
            }
            ConditionDisplay = ConditionStr;
        }

        /// <summary>
        /// Leaves PropertyOpt unset, so PropertyOpt must be assigned before any selection property
        /// changes or UpdateConditionDisplay runs.
        /// </summary>
        public PropertyOptCond()
        {
            OptValue = "";
            ConditionDisplay = "";
        }

        public PropertyOptCond(PropertyOpt po, string r = "")
        {
            this.PropertyOpt = po;
            OptValue = "";
            ConditionDisplay = "";
            Rule = r;
        }
    }
}
