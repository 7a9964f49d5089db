/*
 * Describes one entry in a list of option tools for a WPF view: its kind, a readable label for
 * that kind, a condition string, the Revit elements it applies to and the elements flagged with
 * errors. All state sits in dependency properties, so bindings see changes. The parameterised
 * constructor derives the label from the kind once, and later changes to Type do not refresh
 * TypeDisplay. Both constructors start with IsChecked true.
 */
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Windows;
using Autodesk.Revit.DB;
using Microsoft.VisualBasic.CompilerServices;

namespace GarbeRen.Revit.Models
{
    public class OptionTool : DependencyObject
    {
        public static DependencyProperty IsCheckedProperty = DependencyProperty.Register("IsChecked", typeof(bool), typeof(OptionTool));
        public static DependencyProperty TypeProperty = DependencyProperty.Register("Type", typeof(OptionToolType), typeof(OptionTool));
        public static DependencyProperty TypeDisplayProperty = DependencyProperty.Register("TypeDisplay", typeof(string), typeof(OptionTool));
        public static DependencyProperty ConditionProperty = DependencyProperty.Register("Condition", typeof(string), typeof(OptionTool));
        public static DependencyProperty ElemsProperty = DependencyProperty.Register("Elems", typeof(ObservableCollection<Element>), typeof(OptionTool));
        public static DependencyProperty ErrorElemsProperty = DependencyProperty.Register("ErrorElems", typeof(ObservableCollection<Element>), typeof(OptionTool));
        public static DependencyProperty HasErrorsProperty = DependencyProperty.Register("HasErrors", typeof(bool), typeof(OptionTool));

        public bool IsChecked
        {
            get { return Conversions.ToBoolean(GetValue(IsCheckedProperty)); }
            set { SetValue(IsCheckedProperty, value); }
        }
        public OptionToolType Type
        {
            get { return (OptionToolType)Conversions.ToInteger(GetValue(TypeProperty)); }
            set { SetValue(TypeProperty, value); }
        }
        public string TypeDisplay
        {
            get { return Conversions.ToString(GetValue(TypeDisplayProperty)); }
            set { SetValue(TypeDisplayProperty, value); }
        }
        public string Condition
        {
            get { return Conversions.ToString(GetValue(ConditionProperty)); }
            set { SetValue(ConditionProperty, value); }
        }
        public ObservableCollection<Element> Elems
        {
            get { return (ObservableCollection<Element>)GetValue(ElemsProperty); }
            set { SetValue(ElemsProperty, value); }
        }
        public ObservableCollection<Element> ErrorElems
        {
            get { return (ObservableCollection<Element>)GetValue(ErrorElemsProperty); }
            set { SetValue(ErrorElemsProperty, value); }
        }
        public bool HasErrors
        {
            get { return Conversions.ToBoolean(GetValue(HasErrorsProperty)); }
            set { SetValue(HasErrorsProperty, value); }
        }

        /// <summary>
        /// Type, ErrorElems and HasErrors are not assigned here and keep their registered defaults,
        /// so ErrorElems stays null unless a caller sets it.
        /// </summary>
        public OptionTool()
        {
            IsChecked = true;
            TypeDisplay = "";
            Condition = "";
            Elems = new ObservableCollection<Element>();
        }

        /// <summary>
        /// Copies both lists into new observable collections, so later edits to the caller's lists
        /// are not seen here. A null _Elems makes the ObservableCollection constructor throw.
        /// </summary>
        public OptionTool(OptionToolType _Type, string _Condition, List<Element> _Elems, bool _HasErrors, List<Element> _ErrorElems = null)
        {
            IsChecked = true;
            Type = _Type;
            // Reads Type back from the property just set and maps each known kind to a fixed
            // label; for example, OptionToolType.WorksetOption gives "Workset Option". Any kind
            // not in this chain gets "Unknown".
            if (Type == OptionToolType.ObjectOption)
                TypeDisplay = "Object Option";
            else if (Type == OptionToolType.PropertyOption)
                TypeDisplay = "Property Option";
            else if (Type == OptionToolType.TextOption)
                TypeDisplay = "Text Option";
            else if (Type == OptionToolType.TransformOption)
                TypeDisplay = "Transform Option";
            else if (Type == OptionToolType.ScopeBoxOption)
                TypeDisplay = "Scope Box Option";
            else if (Type == OptionToolType.GlobalParameterOption)
                TypeDisplay = "Global Parameter Option";
            else if (Type == OptionToolType.ExtOpeningAutoDim)
                TypeDisplay = "Ext Opg Auto Dim";
            else if (Type == OptionToolType.WorksetOption)
                TypeDisplay = "Workset Option";
            else if (Type == OptionToolType.IntAutoDimLine)
                TypeDisplay = "Int Auto Dim Line";
            else if (Type == OptionToolType.IntAutoDimWallOverride)
                TypeDisplay = "Int Auto Dim Override";
            else if (Type == OptionToolType.LinkedFileOption)
                TypeDisplay = "Linked File Option";
            else
            {
                TypeDisplay = "Unknown";
            }
            Condition = _Condition;
            Elems = new ObservableCollection<Element>(_Elems);
            // ErrorElems stays null when no error list is passed, so readers must check for null
            // before iterating it.
            if (_ErrorElems != null)
                ErrorElems = new ObservableCollection<Element>(_ErrorElems);
            // HasErrors comes straight from the argument and is not computed from ErrorElems. A
            // caller may pass true without supplying an error list.
            HasErrors = _HasErrors;
        }
    }
}
