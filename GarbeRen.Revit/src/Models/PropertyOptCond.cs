/*
 * One condition of a PropertyOpt: a rule text plus the parameter and value it applies. It keeps
 * them in two forms: plain ParameterId and ElementId fields and an OptValue string, used for
 * comparison and the display text, and UI-bound selections (SelProperty, SelElemValue,
 * SelEnumValue, YesNoValue). The selections' change callbacks copy each choice back into the plain
 * form unless the owning PropertyOpt is loading. This lets PrepareForEdit set the selections from
 * stored ids without wiping them. UpdateConditionDisplay renders the condition as readable text.
 */
using System;
using System.Windows;

using Autodesk.Revit.DB;

using Microsoft.VisualBasic.CompilerServices;

namespace GarbeRen.Revit.Models
{
    public class PropertyOptCond : DependencyObject
    {
        // Object independent values: Non UI-bound values

        public ElementId ParameterId;

        /// <summary>
        /// These are plain fields, not dependency properties, so changing them does not notify
        /// bindings. FindDuplicate and UpdateConditionDisplay read them directly.
        /// </summary>
        public ElementId ElementId;

        // Other props

        public static DependencyProperty InitialParameterProperty = DependencyProperty.Register("InitialParameter", typeof(Parameter), typeof(PropertyOptCond));

        public static DependencyProperty InitialOptValueProperty = DependencyProperty.Register("InitialOptValue", typeof(string), typeof(PropertyOptCond));

        public static DependencyProperty PropertyOptProperty = DependencyProperty.Register("PropertyOpt", typeof(PropertyOpt), typeof(PropertyOptCond));

        public static DependencyProperty RuleProperty = DependencyProperty.Register("Rule", typeof(string), typeof(PropertyOptCond));

        public static DependencyProperty SelPropertyProperty = DependencyProperty.Register("SelProperty", typeof(PropertyModel), typeof(PropertyOptCond), new FrameworkPropertyMetadata(OnSelPropertyChanged));

        public static DependencyProperty SelElemValueProperty = DependencyProperty.Register("SelElemValue", typeof(Element), typeof(PropertyOptCond), new FrameworkPropertyMetadata(OnSelElemValueChanged));

        public static DependencyProperty SelEnumValueProperty = DependencyProperty.Register("SelEnumValue", typeof(EnumModel), typeof(PropertyOptCond), new FrameworkPropertyMetadata(OnSelEnumValueChanged));

        public static DependencyProperty YesNoValueProperty = DependencyProperty.Register("YesNoValue", typeof(bool), typeof(PropertyOptCond), new FrameworkPropertyMetadata(OnYesNoValueChanged));

        public static DependencyProperty OptValueProperty = DependencyProperty.Register("OptValue", typeof(string), typeof(PropertyOptCond));

        public static DependencyProperty ConditionDisplayProperty = DependencyProperty.Register("ConditionDisplay", typeof(string), typeof(PropertyOptCond));

        // Properties

        public Parameter InitialParameter
        {
            get => (Parameter)GetValue(InitialParameterProperty);
            set => SetValue(InitialParameterProperty, value);
        }

        public string InitialOptValue
        {
            get => Conversions.ToString(GetValue(InitialOptValueProperty));
            set => SetValue(InitialOptValueProperty, value);
        }

        public PropertyOpt PropertyOpt
        {
            get => (PropertyOpt)GetValue(PropertyOptProperty);
            set => SetValue(PropertyOptProperty, value);
        }

        public string Rule
        {
            get => Conversions.ToString(GetValue(RuleProperty));
            set => SetValue(RuleProperty, value);
        }

        public PropertyModel SelProperty
        {
            get => (PropertyModel)GetValue(SelPropertyProperty);
            set => SetValue(SelPropertyProperty, value);
        }

        /// <summary>
        /// Outside loading, ParameterId follows the newly chosen property, or becomes null when
        /// there is none. All value selections are cleared because a value picked for the old
        /// parameter does not apply to the new one. Clearing SelElemValue also fires its own
        /// callback, which nulls ElementId. OptValue is reset to "0" (false) for a Yes/No parameter
        /// and to "" for any other. PropertyOpt must be set before any selection changes, because
        /// every callback reads its IsLoading flag.
        /// </summary>
        private static void OnSelPropertyChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            Logger.LogDebug(nameof(PropertyOptCond) + "." + nameof(OnSelPropertyChanged));
            var poc = (PropertyOptCond)d;
            if (!poc.PropertyOpt.IsLoading)
            {
                {
                    var withBlock = poc;
                    if ((withBlock.SelProperty is not null) && (withBlock.SelProperty.Parameter is not null))
                        withBlock.ParameterId = withBlock.SelProperty.Parameter.Id;
                    else
                    {
                        withBlock.ParameterId = null;
                    }
                    withBlock.SelElemValue = null;
                    withBlock.ElementId = null;
                    withBlock.SelEnumValue = null;
                    withBlock.YesNoValue = false;
                    if ((withBlock.SelProperty is not null) && (withBlock.SelProperty.Parameter is not null) && withBlock.SelProperty.Parameter.Definition.GetDataType() == SpecTypeId.Boolean.YesNo)
                        withBlock.OptValue = Convert.ToInt32(withBlock.YesNoValue).ToString();
                    else
                    {
                        withBlock.OptValue = "";
                    }
                }
            }
        }

        public Element SelElemValue
        {
            get => (Element)GetValue(SelElemValueProperty);
            set => SetValue(SelElemValueProperty, value);
        }

        /// <summary>
        /// Keeps ElementId in step with the chosen element. Clearing the selection nulls it.
        /// </summary>
        private static void OnSelElemValueChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            var poc = (PropertyOptCond)d;
            if (!poc.PropertyOpt.IsLoading)
            {
                if (poc.SelElemValue is not null)
                    poc.ElementId = poc.SelElemValue.Id;
                else
                {
                    poc.ElementId = null;
                }
            }
        }

        public EnumModel SelEnumValue
        {
            get => (EnumModel)GetValue(SelEnumValueProperty);
            set => SetValue(SelEnumValueProperty, value);
        }

        /// <summary>
        /// Stores the enum entry's integer Value as text, so Value 3 becomes "3". Clearing the
        /// selection leaves OptValue unchanged.
        /// </summary>
        private static void OnSelEnumValueChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            var poc = (PropertyOptCond)d;
            if (!poc.PropertyOpt.IsLoading)
            {
                if (poc.SelEnumValue is not null)
                    poc.OptValue = poc.SelEnumValue.Value.ToString();
            }
        }

        public bool YesNoValue
        {
            get => Conversions.ToBoolean(GetValue(YesNoValueProperty));
            set => SetValue(YesNoValueProperty, value);
        }

        /// <summary>
        /// Writes "1" or "0" only when the selected parameter is Yes/No. For any other parameter
        /// the flag does not touch OptValue.
        /// </summary>
        private static void OnYesNoValueChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            Logger.LogDebug(nameof(PropertyOptCond) + "." + nameof(OnYesNoValueChanged));
            var poc = (PropertyOptCond)d;
            if (!poc.PropertyOpt.IsLoading)
            {
                if ((poc.SelProperty is not null) && (poc.SelProperty.Parameter is not null) && poc.SelProperty.Parameter.Definition.GetDataType() == SpecTypeId.Boolean.YesNo)
                    poc.OptValue = Convert.ToInt32(poc.YesNoValue).ToString();
            }
        }

        public string OptValue
        {
            get => Conversions.ToString(GetValue(OptValueProperty));
            set => SetValue(OptValueProperty, value);
        }

        public string ConditionDisplay
        {
            get => Conversions.ToString(GetValue(ConditionDisplayProperty));
            set => SetValue(ConditionDisplayProperty, value);
        }

        /// <summary>
        /// Builds text such as "IF r THEN Mark = A1". For an ElementId parameter, the value part is
        /// the referenced element's name, or "Family: Type" when that element is an ElementType.
        /// The element comes from doc.GetElement when a document is passed, and from SelElemValue
        /// otherwise. Every other storage type shows OptValue as raw text, so an enum choice
        /// appears as its integer. Without a valid ParameterId, the text ends after "THEN ".
        /// </summary>
        public void UpdateConditionDisplay(Document doc = null)
        {
            Logger.LogDebug(nameof(PropertyOptCond) + "." + nameof(UpdateConditionDisplay));
            string CurrentCondition;
            CurrentCondition = "";
            CurrentCondition = "IF " + Rule + " THEN ";
            if (this.ParameterId is not null && this.ParameterId != ElementId.InvalidElementId)
            {
                // The parameter name is read from the option's own element by built-in id, or by
                // matching id for project and shared parameters.
                var TmpParam = this.PropertyOpt.Elem.get_Parameter((BuiltInParameter)this.ParameterId.Value);
                if (TmpParam is null)
                {
                    // When the built-in lookup finds nothing, the element's parameters are scanned
                    // for one whose id equals ParameterId.
                    foreach (Parameter P in this.PropertyOpt.Elem.Parameters)
                    {
                        if (P.Id == this.ParameterId)
                        {
                            TmpParam = P;
                            break;
                        }
                    }
                }
                CurrentCondition += TmpParam.Definition.Name + " = ";
                if (TmpParam.StorageType == StorageType.ElementId)
                {
                    // If no element has been chosen, the text ends after " = ".
                    if (this.ElementId is not null && this.ElementId != ElementId.InvalidElementId)
                    {
                        Element TmpDoc;
                        if (doc is null)
                            TmpDoc = this.SelElemValue;
                        else
                        {
                            TmpDoc = doc.GetElement(this.ElementId);
                        }

                        if (TmpDoc is ElementType ET)
                            CurrentCondition += ET.FamilyName + ": " + ET.Name;
                        else
                        {
                            // If the element cannot be resolved, the null-conditional adds nothing
                            // after " = ".
                            CurrentCondition += TmpDoc?.Name;
                        }
                    }
                }
                else
                {
                    CurrentCondition += this.OptValue;
                }
            }
            this.ConditionDisplay = CurrentCondition;
        }

        // Constructor

        public PropertyOptCond()
        {
            // This constructor leaves PropertyOpt and Rule null, so the change callbacks cannot
            // run until PropertyOpt is assigned.
            OptValue = "";
            ConditionDisplay = "";
        }

        // Constructor

        public PropertyOptCond(PropertyOpt po, string r = "")
        {
            // PropertyOpt is set first so that the callbacks triggered by later property changes
            // can read IsLoading.
            PropertyOpt = po;
            OptValue = "";
            ConditionDisplay = "";
            Rule = r;
        }
    }
}
