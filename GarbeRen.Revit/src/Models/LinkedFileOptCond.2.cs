/*
 * Models one condition of a LinkedFileOpt as WPF dependency properties and turns its selections
 * into a stored parameter id, element id and string value. Changing SelProperty clears the value
 * selections and resets OptValue. Later changes to SelElemValue, SelEnumValue or YesNoValue feed
 * ElementId or OptValue. Every callback is skipped while the owning LinkedFileOpt reports
 * IsLoading, so values being loaded are left as they are. Each callback reads LinkedFileOpt
 * without a null check, so it must be set before any selection changes. UpdateConditionDisplay
 * then reads the stored ids and OptValue to build the ConditionDisplay text.
 */
using System;
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;
using GarbeRen.Revit.Tools;
using GarbeRen.Common.DataVerification;
using System.Windows.Controls;
using System.Windows;

namespace GarbeRen.Revit.Models
{
    public class LinkedFileOptCond : DependencyObject
    {

        /// <summary>
        /// InitialParameter Dependency Property
        /// </summary>
        public static readonly DependencyProperty InitialParameterProperty =
            DependencyProperty.Register("InitialParameter", typeof(Parameter), typeof(LinkedFileOptCond));

        /// <summary>
        /// Id of the chosen parameter, kept in step with SelProperty by OnSelPropertyChanged. It is
        /// a plain field, so changes raise no property notification. Null or InvalidElementId means
        /// no parameter, and UpdateConditionDisplay then stops its text after THEN.
        /// </summary>
        public Autodesk.Revit.DB.ElementId ParameterId;

        /// <summary>
        /// Id of the chosen element value, mirrored from SelElemValue and cleared whenever
        /// SelProperty changes; UpdateConditionDisplay uses it only for parameters whose storage
        /// type is ElementId.
        /// </summary>
        public Autodesk.Revit.DB.ElementId ElementId;

        /// <summary>
        /// InitialOptValue Dependency Property
        /// </summary>
        public static readonly DependencyProperty InitialOptValueProperty =
            DependencyProperty.Register("InitialOptValue", typeof(string), typeof(LinkedFileOptCond));

        /// <summary>
        /// LinkedFileOpt Dependency Property
        /// </summary>
        public static readonly DependencyProperty LinkedFileOptProperty =
            DependencyProperty.Register("LinkedFileOpt", typeof(LinkedFileOpt), typeof(LinkedFileOptCond));

        /// <summary>
        /// Rule Dependency Property
        /// </summary>
        public static readonly DependencyProperty RuleProperty =
            DependencyProperty.Register("Rule", typeof(string), typeof(LinkedFileOptCond));

        /// <summary>
        /// CurrentFilePath Dependency Property
        /// </summary>
        public static readonly DependencyProperty CurrentFilePathProperty =
            DependencyProperty.Register("CurrentFilePath", typeof(string), typeof(LinkedFileOptCond));

        /// <summary>
        /// NewFilePath Dependency Property
        /// </summary>
        public static readonly DependencyProperty NewFilePathProperty =
            DependencyProperty.Register("NewFilePath", typeof(string), typeof(LinkedFileOptCond));

        /// <summary>
        /// SelProperty Dependency Property
        /// </summary>
        public static readonly DependencyProperty SelPropertyProperty =
            DependencyProperty.Register(nameof(SelProperty), typeof(PropertyModel), typeof(LinkedFileOptCond), new FrameworkPropertyMetadata
            (new PropertyChangedCallback(OnSelPropertyChanged)));

        /// <summary>
        /// SelElemValue Dependency Property
        /// </summary>
        public static readonly DependencyProperty SelElemValueProperty =
            DependencyProperty.Register(nameof(SelElemValue), typeof(Autodesk.Revit.DB.Element), typeof(LinkedFileOptCond), new FrameworkPropertyMetadata
            (new PropertyChangedCallback(OnSelElemValueChanged)));

        /// <summary>
        /// SelEnumValue Dependency Property
        /// </summary>
        public static readonly DependencyProperty SelEnumValueProperty =
            DependencyProperty.Register(nameof(SelEnumValue), typeof(EnumModel), typeof(LinkedFileOptCond), new FrameworkPropertyMetadata
            (new PropertyChangedCallback(OnSelEnumValueChanged)));

        /// <summary>
        /// YesNoValue Dependency Property
        /// </summary>
        public static readonly DependencyProperty YesNoValueProperty =
            DependencyProperty.Register("YesNoValue", typeof(bool), typeof(LinkedFileOptCond), new FrameworkPropertyMetadata
            (new PropertyChangedCallback(OnYesNoValueChanged)));

        /// <summary>
        /// OptValue Dependency Property
        /// </summary>
        public static readonly DependencyProperty OptValueProperty =
            DependencyProperty.Register("OptValue", typeof(string), typeof(LinkedFileOptCond));

        /// <summary>
        /// ConditionDisplay Dependency Property
        /// </summary>
        public static readonly DependencyProperty ConditionDisplayProperty =
            DependencyProperty.Register(nameof(ConditionDisplay), typeof(string), typeof(LinkedFileOptCond));
        #region Properties

        public Autodesk.Revit.DB.Parameter InitialParameter
        {
            get
            {
                return (Autodesk.Revit.DB.Parameter)GetValue(InitialParameterProperty);
            }

            set
            {
                SetValue(InitialParameterProperty, value);
            }
        }

        public string InitialOptValue
        {
            get
            {
                return (string)GetValue(InitialOptValueProperty);
            }

            set
            {
                SetValue(InitialOptValueProperty, value);
            }
        }

        public LinkedFileOpt LinkedFileOpt
        {
            get
            {
                return (LinkedFileOpt)GetValue(LinkedFileOptProperty);
            }

            set
            {
                SetValue(LinkedFileOptProperty, value);
            }
        }

        /// <summary>
        /// Rule Property - get or sets Rule Dependency Property value
        /// </summary>
        public string Rule
        {
            get
            {
                return (string)GetValue(RuleProperty);
            }

            set
            {
                SetValue(RuleProperty, value);
            }
        }

        /// <summary>
        /// CurrentFilePath Property - get or sets CurrentFilePath Dependency Property value
        /// </summary>
        public string CurrentFilePath
        {
            get
            {
                return (string)GetValue(CurrentFilePathProperty);
            }

            set
            {
                SetValue(CurrentFilePathProperty, value);
            }
        }

        /// <summary>
        /// NewFilePath Property - get or sets NewFilePath Dependency Property value
        /// </summary>
        public string NewFilePath
        {
            get
            {
                return (string)GetValue(NewFilePathProperty);
            }

            set
            {
                SetValue(NewFilePathProperty, value);
            }
        }

        /// <summary>
        /// SelProperty Property - get or sets SelProperty Dependency Property value
        /// </summary>
        public PropertyModel SelProperty
        {
            get
            {
                return (PropertyModel)GetValue(SelPropertyProperty);
            }

            set
            {
                SetValue(SelPropertyProperty, value);
            }
        }

        /// <summary>
        /// Runs after SelProperty's effective value changes. Any value picked for the old parameter
        /// no longer applies, so it records the new ParameterId, clears the element, enum and
        /// Yes/No selections and then writes a fresh OptValue.
        /// </summary>
        private static void OnSelPropertyChanged
        (DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            Logger.LogDebug($"{nameof(LinkedFileOptCond)}.{nameof(OnSelPropertyChanged)}");

            // If we're loading the model, none of this matters, we're already setting values
            LinkedFileOptCond lfoc = (LinkedFileOptCond)d;
            if (lfoc.LinkedFileOpt.IsLoading == false)
            {
                if (lfoc.SelProperty != null && lfoc.SelProperty.Parameter != null)
                {
                    lfoc.ParameterId = lfoc.SelProperty.Parameter.Id;
                }

                else
                {
                    // Clearing SelProperty, or picking an entry that has no Revit Parameter,
                    // leaves no parameter id.
                    lfoc.ParameterId = null;
                }

                // Setting SelElemValue to null fires OnSelElemValueChanged only if it held an
                // element, and that callback also nulls ElementId; the next line clears ElementId
                // directly for the case where SelElemValue was already null.
                lfoc.SelElemValue = null;
                lfoc.ElementId = null;
                // A null SelEnumValue makes OnSelEnumValueChanged leave OptValue alone, so
                // OptValue is written explicitly below.
                lfoc.SelEnumValue = null;
                // WPF calls the change callback only when the value actually differs, so if
                // YesNoValue was already false OnYesNoValueChanged does not run; the explicit
                // OptValue write below covers both cases.
                lfoc.YesNoValue = false;
                // A Yes/No parameter starts at "0", the text of Convert.ToInt32 on the just-reset
                // false value. Any other type, or no parameter, starts with an empty value.
                if (lfoc.SelProperty != null && (lfoc.SelProperty.Parameter != null) &&
                    lfoc.SelProperty.Parameter.Definition.GetDataType() == SpecTypeId.Boolean.YesNo)
                {
                    lfoc.OptValue = Convert.ToInt32(lfoc.YesNoValue).ToString();
                }

                else
                {
                    lfoc.OptValue = "";
                }

            }

        }

        /// <summary>
        /// SelElemValue Property - get or sets SelElemValue Dependency Property value
        /// </summary>
        public Autodesk.Revit.DB.Element SelElemValue
        {
            get
            {
                return (Autodesk.Revit.DB.Element)GetValue(SelElemValueProperty);
            }

            set
            {
                SetValue(SelElemValueProperty, value);
            }
        }

        /// <summary>
        /// Keeps ElementId equal to the selected element's id, or null when the selection is
        /// cleared. OptValue is not touched, because element-valued conditions are displayed from
        /// ElementId.
        /// </summary>
        private static void OnSelElemValueChanged
        (DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            Logger.LogDebug($"{nameof(LinkedFileOptCond)}.{nameof(OnSelElemValueChanged)}");

            // If we're loading the model, none of this matters, we're already setting values
            LinkedFileOptCond lfoc = (LinkedFileOptCond)d;
            if (lfoc.LinkedFileOpt.IsLoading == false)
            {
                if (lfoc.SelElemValue != null)
                {
                    lfoc.ElementId = lfoc.SelElemValue.Id;
                }

                else
                {
                    lfoc.ElementId = null;
                }

            }

        }

        /// <summary>
        /// SelEnumValue Property - get or sets SelEnumValue Dependency Property value
        /// </summary>
        public EnumModel SelEnumValue
        {
            get
            {
                return (EnumModel)GetValue(SelEnumValueProperty);
            }

            set
            {
                SetValue(SelEnumValueProperty, value);
            }
        }

        /// <summary>
        /// Copies the selected enum entry's Value into OptValue as text. Clearing the selection
        /// leaves OptValue unchanged; OnSelPropertyChanged resets it separately.
        /// </summary>
        private static void OnSelEnumValueChanged
        (DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            LinkedFileOptCond lfoc = (LinkedFileOptCond)d;
            // If we're loading the model, none of this matters, we're already setting values
            if (lfoc.LinkedFileOpt.IsLoading == false)
            {
                if (lfoc.SelEnumValue != null)
                {
                    lfoc.OptValue = lfoc.SelEnumValue.Value.ToString();
                }

            }

        }

        /// <summary>
        /// YesNoValue Property - get or sets YesNoValue Dependency Property value
        /// </summary>
        public bool YesNoValue
        {
            get
            {
                return (bool)GetValue(YesNoValueProperty);
            }

            set
            {
                SetValue(YesNoValueProperty, value);
            }
        }

        /// <summary>
        /// Writes "1" for true and "0" for false into OptValue, but only while the selected
        /// parameter is a Yes/No type; for any other type, toggling YesNoValue leaves OptValue as
        /// it is.
        /// </summary>
        private static void OnYesNoValueChanged
        (DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            Logger.LogDebug($"{nameof(LinkedFileOptCond)}.{nameof(OnYesNoValueChanged)}");

            // If we're loading the model, none of this matters, we're already setting values
            LinkedFileOptCond lfoc = (LinkedFileOptCond)d;
            if (lfoc.LinkedFileOpt.IsLoading == false)
            {
                if (lfoc.SelProperty != null && lfoc.SelProperty.Parameter != null &&
                    lfoc.SelProperty.Parameter.Definition.GetDataType() == SpecTypeId.Boolean.YesNo)
                {
                    lfoc.OptValue = Convert.ToInt32(lfoc.YesNoValue).ToString();
                }

            }

        }

        /// <summary>
        /// OptValue Property - get or sets OptValue Dependency Property value
        /// </summary>
        public string OptValue
        {
            get
            {
                return (string)GetValue(OptValueProperty);
            }

            set
            {
                SetValue(OptValueProperty, value);
            }
        }

        /// <summary>
        /// ConditionDisplay Property - get or sets ConditionDisplay Dependency Property value
        /// </summary>
        public string ConditionDisplay
        {
            get
            {
                return (string)GetValue(ConditionDisplayProperty);
            }

            set
            {
                SetValue(ConditionDisplayProperty, value);
            }
        }

        #endregion

        public void UpdateConditionDisplay(Document doc = null)
        {
            Logger.LogDebug($"{nameof(LinkedFileOptCond)}.{nameof(UpdateConditionDisplay)}");

            string strCond = "";

            // A null Rule concatenates as empty text, giving "IF  THEN ".
            strCond = "IF " + Rule + " THEN ";
            if (ParameterId != null && ParameterId != Autodesk.Revit.DB.ElementId.InvalidElementId)
            {
                // The id is first tried as a built-in parameter of LinkedFileOpt.Elem; when that
                // returns null, the loop below matches the id against each of the element's
                // parameters.
                var param = LinkedFileOpt.Elem.get_Parameter((BuiltInParameter)ParameterId.Value);
                if (param == null)
                {
                    // A linear scan in which the first parameter whose Id equals ParameterId is
                    // taken.
                    foreach (Parameter p in LinkedFileOpt.Elem.Parameters)
                    {
                        if (p.Id == ParameterId)
                        {
                            param = p;
                            break;
                        }
                    }
                }
                strCond += param.Definition.Name + " = ";
                // Parameters that store an ElementId are shown by the referenced element's name;
                // every other storage type shows OptValue as stored text.
                if (param.StorageType == StorageType.ElementId)
                {
                    // With no element chosen, nothing follows the " = ".
                    if (ElementId != null && ElementId != Autodesk.Revit.DB.ElementId.InvalidElementId)
                    {
                        // Without a document the in-memory SelElemValue is used. With one, the
                        // element is fetched again from ElementId, so SelElemValue does not need
                        // to be set.
                        var element = doc == null ? SelElemValue : doc.GetElement(ElementId);
                        // Element types are shown as "Family: Type"; any other element shows only
                        // its Name.
                        var elemType = element as ElementType;
                        if ((elemType != null))
                        {
                            strCond += $"{elemType.FamilyName}: {elemType.Name}";
                        }

                        else
                        {
                            strCond += element.Name;
                        }

                    }

                }

                else
                {
                    // Yes/No parameters arrive here as "0" or "1", and enum choices as their Value
                    // text.
                    strCond += OptValue;
                }

            }

            // The text is assembled in a local and assigned once, so bindings see one change
            // rather than each partial string.
            ConditionDisplay = strCond;
        }

        /// <summary>
        /// String results start empty instead of the null dependency-property default.
        /// LinkedFileOpt stays null here and has to be assigned before any selection property
        /// changes.
        /// </summary>
        public LinkedFileOptCond()
        {
            OptValue = "";
            ConditionDisplay = "";
        }

        /// <summary>
        /// LinkedFileOpt is assigned first. OptValue, ConditionDisplay and Rule have no change
        /// callbacks, so their order among themselves does not matter.
        /// </summary>
        public LinkedFileOptCond(LinkedFileOpt po, string r = "")
        {
            this.LinkedFileOpt = po;

            OptValue = "";
            ConditionDisplay = "";
            Rule = r;
        }
    }
}
