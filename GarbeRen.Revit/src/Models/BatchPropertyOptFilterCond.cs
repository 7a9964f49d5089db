/*
 * Holds one condition of a batch property filter (a chosen property, an equal/not-equal flag and a
 * comparison value) as WPF dependency properties the UI can bind to. Each value property has a
 * change callback. Unless the owning filter reports IsLoading, that callback updates the plain id
 * fields and the string OptValue to match the chosen objects, then calls the owner's
 * UpdateFilterDisplay. Choosing a new SelProperty clears the element, enum and yes/no choices, so
 * a value picked for the old property is not kept. Every callback reads BatchPropertyOptFilter, so
 * the owner must be set before any other property is written.
 */
using Autodesk.Revit.DB;
using System;
using System.Windows;
using Newtonsoft.Json;
using GarbeRen.Common;
using Autodesk.Revit.DB.ExtensibleStorage;

namespace GarbeRen.Revit.Models
{
    /// <summary>
    /// The filter condition description. It includes property/parameter, operator and value.
    /// </summary>
    public class BatchPropertyOptFilterCond : DependencyObject
    {
        /// <summary>
        /// Id of the selected property's Revit parameter, written by OnSelPropertyChanged. It is a
        /// plain field, so writing it raises no callback and no display refresh.
        /// </summary>
        public ElementId ParameterId;
        /// <summary>
        /// Id of SelElemValue, set by OnSelElemValueChanged and cleared when SelProperty changes.
        /// Like ParameterId, it is a plain field with no callback.
        /// </summary>
        public ElementId ElementId;
        public static DependencyProperty InitialParameterProperty =
            DependencyProperty.Register("InitialParameter", typeof(Autodesk.Revit.DB.Parameter), typeof(BatchPropertyOptFilterCond));
        public Autodesk.Revit.DB.Parameter InitialParameter
        {
            get { return (Autodesk.Revit.DB.Parameter)GetValue(InitialParameterProperty); }
            set { SetValue(InitialParameterProperty, value); }
        }

        public static DependencyProperty InitialOptValueProperty =
            DependencyProperty.Register("InitialOptValue", typeof(string), typeof(BatchPropertyOptFilterCond));
        public string InitialOptValue
        {
            // Convert.ToString turns an unset (null) value into an empty string, so this getter
            // never returns null.
            get { return System.Convert.ToString(GetValue(InitialOptValueProperty)); }
            set { SetValue(InitialOptValueProperty, value); }
        }

        public static DependencyProperty GUIDProperty =
            DependencyProperty.Register("GUID", typeof(Guid), typeof(BatchPropertyOptFilterCond));
        public Guid GUID
        {
            get { return (Guid)(GetValue(GUIDProperty)); }
            set { SetValue(GUIDProperty, value); }
        }

        public static DependencyProperty BatchPropertyOptFilterProperty =
            DependencyProperty.Register("BatchPropertyOptFilter", typeof(BatchPropertyOptFilter), typeof(BatchPropertyOptFilterCond));
        public BatchPropertyOptFilter BatchPropertyOptFilter
        {
            get { return (BatchPropertyOptFilter)GetValue(BatchPropertyOptFilterProperty); }
            set { SetValue(BatchPropertyOptFilterProperty, value); }
        }

        public static DependencyProperty SelPropertyProperty =
            DependencyProperty.Register("SelProperty", typeof(PropertyModel), typeof(BatchPropertyOptFilterCond), 
                     new FrameworkPropertyMetadata(OnSelPropertyChanged));
        public PropertyModel SelProperty
        {
            get { return (PropertyModel)GetValue(SelPropertyProperty); }
            set { SetValue(SelPropertyProperty, value); }
        }
        /// <summary>
        /// Skips all work while the owner is loading, so restored values are not wiped. Otherwise
        /// it records the new parameter id, resets every value choice to a neutral state and
        /// refreshes the display.
        /// </summary>
        private static void OnSelPropertyChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            Logger.LogDebug($"{nameof(BatchPropertyOptFilterCond)}.{nameof(OnSelPropertyChanged)}");
            var cond = (BatchPropertyOptFilterCond)d;
            if (cond.BatchPropertyOptFilter.IsLoading == false)
            {
                if ((cond.SelProperty != null) && (cond.SelProperty.Parameter != null)) cond.ParameterId = cond.SelProperty.Parameter.Id;
                else cond.ParameterId = null;

                // Each reset fires its own callback if the value changes, and that callback may
                // also refresh the display. ElementId is cleared directly as well, because
                // OnSelElemValueChanged does not run when SelElemValue was already null.
                cond.SelElemValue = null;
                cond.ElementId = null;
                cond.SelEnumValue = null;
                cond.YesNoValue = false;
                // YesNoValue was just set to false, so a YesNo parameter gets OptValue "0"
                // (Convert.ToInt32(false)). Any other data type, or no parameter, gets "".
                if ((cond.SelProperty != null) && (cond.SelProperty.Parameter != null) && (cond.SelProperty.Parameter.Definition.GetDataType() == SpecTypeId.Boolean.YesNo)) 
                    cond.OptValue = System.Convert.ToInt32(cond.YesNoValue).ToString(); else cond.OptValue = "";
                cond.BatchPropertyOptFilter.UpdateFilterDisplay();
            }
        }

        public static DependencyProperty SelElemValueProperty =
            DependencyProperty.Register("SelElemValue", typeof(Element), typeof(BatchPropertyOptFilterCond), 
                     new FrameworkPropertyMetadata(OnSelElemValueChanged));
        public Element SelElemValue
        {
            get { return (Element)GetValue(SelElemValueProperty); }
            set { SetValue(SelElemValueProperty, value); }
        }
        private static void OnSelElemValueChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            Logger.LogDebug($"{nameof(BatchPropertyOptFilterCond)}.{nameof(OnSelElemValueChanged)}");
            var cond = (BatchPropertyOptFilterCond)d;
            if (cond.BatchPropertyOptFilter.IsLoading == false)
            {
                // ElementId follows the picked element, or becomes null when the pick is cleared.
                if (cond.SelElemValue != null) cond.ElementId = cond.SelElemValue.Id;
                else cond.ElementId = null;
                cond.BatchPropertyOptFilter.UpdateFilterDisplay();
            }
        }
        
        public static DependencyProperty SelEnumValueProperty =
            DependencyProperty.Register("SelEnumValue", typeof(EnumModel), typeof(BatchPropertyOptFilterCond),
                new FrameworkPropertyMetadata(OnSelEnumValueChanged));
        public EnumModel SelEnumValue
        {
            get { return (EnumModel)GetValue(SelEnumValueProperty); }
            set { SetValue(SelEnumValueProperty, value); }
        }
        private static void OnSelEnumValueChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            Logger.LogDebug($"{nameof(BatchPropertyOptFilterCond)}.{nameof(OnSelEnumValueChanged)}");
            var cond = (BatchPropertyOptFilterCond)d;
            if (cond.BatchPropertyOptFilter.IsLoading == false)
            {
                // When the enum choice is cleared (null), OptValue keeps its previous text.
                if (cond.SelEnumValue != null) cond.OptValue = cond.SelEnumValue.Value.ToString();
                cond.BatchPropertyOptFilter.UpdateFilterDisplay();
            }
        }

        public static DependencyProperty YesNoValueProperty =
            DependencyProperty.Register("YesNoValue", typeof(Boolean), typeof(BatchPropertyOptFilterCond), 
                     new FrameworkPropertyMetadata(OnYesNoValueChanged));
        public bool YesNoValue
        {
            // Convert.ToBoolean of an unset (null) value gives false.
            get { return System.Convert.ToBoolean(GetValue(YesNoValueProperty)); }
            set { SetValue(YesNoValueProperty, value);}
        }
        private static void OnYesNoValueChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            Logger.LogDebug($"{nameof(BatchPropertyOptFilterCond)}.{nameof(OnYesNoValueChanged)}");
            var cond = (BatchPropertyOptFilterCond)d;
            if (cond.BatchPropertyOptFilter.IsLoading == false)
            {
                // OptValue is written only for YesNo parameters, where true gives "1" and false
                // gives "0". For other types the flag changes nothing but the display.
                if ((cond.SelProperty != null) && (cond.SelProperty.Parameter != null) && (cond.SelProperty.Parameter.Definition.GetDataType() == SpecTypeId.Boolean.YesNo))
                    cond.OptValue = System.Convert.ToInt32(cond.YesNoValue).ToString();
                cond.BatchPropertyOptFilter.UpdateFilterDisplay();
            }
        }

        public static DependencyProperty OptValueProperty =
            DependencyProperty.Register("OptValue", typeof(string), typeof(BatchPropertyOptFilterCond),
                new FrameworkPropertyMetadata(OnOptValueChanged));
        public string OptValue
        {
            get { return System.Convert.ToString(GetValue(OptValueProperty)); }
            set { SetValue(OptValueProperty, value); }
        }

        /// <summary>
        /// Any change to the value text only triggers a display refresh.
        /// </summary>
        private static void OnOptValueChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            var cond = (BatchPropertyOptFilterCond)d;
            if (cond.BatchPropertyOptFilter.IsLoading == false) 
                cond.BatchPropertyOptFilter.UpdateFilterDisplay();
        }

        public static DependencyProperty IsEqualProperty =
            DependencyProperty.Register("IsEqual", typeof(bool), typeof(BatchPropertyOptFilterCond), 
                      new FrameworkPropertyMetadata(OnIsEqualChanged));
        public bool IsEqual
        {
            get { return System.Convert.ToBoolean(GetValue(IsEqualProperty)); }
            set { SetValue(IsEqualProperty, value); }
        }

        private static void OnIsEqualChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            Logger.LogDebug($"{nameof(BatchPropertyOptFilterCond)}.{nameof(OnIsEqualChanged)}");
            var cond = (BatchPropertyOptFilterCond)d;
            if (cond.BatchPropertyOptFilter.IsLoading == false)
                cond.BatchPropertyOptFilter.UpdateFilterDisplay();
        }

        public BatchPropertyOptFilterCond(BatchPropertyOptFilter bpof)
        {
            // Must come first: the writes below fire callbacks that read BatchPropertyOptFilter.
            BatchPropertyOptFilter = bpof;
            GUID = Guid.NewGuid();
            // "" and true differ from the registered defaults (null and false), so both callbacks
            // fire here. If the owner is not loading, each one refreshes its display.
            OptValue = "";
            IsEqual = true;
        }
    }
}
