/*
 * Describes one Revit option tool result for a WPF view as dependency properties: its kind, a
 * display label, a condition text, the Revit elements it covers, any elements in error and a check
 * flag. The full constructor turns the OptionToolType into a readable label by comparing it
 * against a fixed chain of values, then copies the given element lists into new
 * ObservableCollections. The parameterless constructor sets only the check flag, blank texts and
 * an empty Elems list.
 */
using Autodesk.Revit.DB;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Windows;

namespace GarbeRen.Revit.Models
{
    public class OptionTool : DependencyObject
    {
        #region Properties
        public static DependencyProperty IsCheckedProperty = DependencyProperty.Register("IsChecked", typeof(bool), typeof(OptionTool));
        public static DependencyProperty TypeProperty = DependencyProperty.Register("Type", typeof(OptionToolType), typeof(OptionTool));
        public static DependencyProperty TypeDisplayProperty = DependencyProperty.Register("TypeDisplay", typeof(string), typeof(OptionTool));
        public static DependencyProperty ConditionProperty = DependencyProperty.Register("Condition", typeof(string), typeof(OptionTool));
        public static DependencyProperty ElemsProperty = DependencyProperty.Register("Elems", typeof(ObservableCollection<Element>), typeof(OptionTool));
        public static DependencyProperty ErrorElemsProperty = DependencyProperty.Register("ErrorElems", typeof(ObservableCollection<Element>), typeof(OptionTool));
        public static DependencyProperty HasErrorsProperty = DependencyProperty.Register("HasErrors", typeof(bool), typeof(OptionTool));

        public bool IsChecked
        {
            get { return (bool)GetValue(IsCheckedProperty); }
            set { SetValue(IsCheckedProperty, value); }
        }

        public OptionToolType Type
        {
            // GetValue returns the stored enum boxed; the getter unboxes it as int and converts it
            // back to OptionToolType. If no value was ever set, the property system supplies the
            // enum's zero value.
            get { return (OptionToolType)(int)GetValue(TypeProperty); }
            set { SetValue(TypeProperty, value); }
        }

        public string TypeDisplay
        {
            get { return (string)GetValue(TypeDisplayProperty); }
            set { SetValue(TypeDisplayProperty, value); }
        }

        public string Condition
        {
            get { return (string)GetValue(ConditionProperty); }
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
            get { return (bool)GetValue(HasErrorsProperty); }
            set { SetValue(HasErrorsProperty, value); }
        }
        #endregion

        #region Constructors
        /// <summary>
        /// Leaves Type at its default, HasErrors false and ErrorElems null, so code that reads
        /// ErrorElems must allow for null.
        /// </summary>
        public OptionTool()
        {
            IsChecked = true;
            TypeDisplay = "";
            Condition = "";
            Elems = new ObservableCollection<Element>();
        }

        public OptionTool(OptionToolType _Type, string _Condition, List<Element> _Elems, bool _HasErrors, List<Element> _ErrorElems = null)
        {
            IsChecked = true;
            Type = _Type;

            // Each known type maps to its own label; for example, ScopeBoxOption gives "Scope Box
            // Option". Any value other than the eleven compared here falls through to "Unknown".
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
            // The elements are copied into a new collection, so later changes to the caller's list
            // do not show up here; a null _Elems makes the ObservableCollection constructor throw.
            Elems = new ObservableCollection<Element>(_Elems);
            // ErrorElems is created only when a list is passed and otherwise stays null. HasErrors
            // is stored as given and is not worked out from whether any error elements exist.
            if (_ErrorElems != null)
                ErrorElems = new ObservableCollection<Element>(_ErrorElems);
            HasErrors = _HasErrors;
        }
        #endregion
    }
}
