/*
 * Wraps one Revit Parameter together with the values a condition may choose for it: referenced
 * elements from ProjectTools.GetParameterElementValues and enum entries from
 * ProjectTools.GetParameterEnumValues. PropertyOpt.PrepareForEdit sets Varies when the selected
 * elements disagree on the value, and PropertyOptCond looks up its stored ElementId or enum value
 * in these two lists. Both constructors leave the two collections non-null, so those lookups can
 * enumerate them without null checks.
 */
using System;
using System.Collections.ObjectModel;
using System.Windows;

using Autodesk.Revit.DB;

namespace GarbeRen.Revit.Models
{
    public class PropertyModel : DependencyObject
    {
        public static DependencyProperty ParameterProperty = DependencyProperty.Register("Parameter", typeof(Parameter), typeof(PropertyModel));

        /// <summary>
        /// Defaults to false until PrepareForEdit finds an element whose value differs.
        /// </summary>
        public static DependencyProperty VariesProperty = DependencyProperty.Register("Varies", typeof(bool), typeof(PropertyModel));

        public static DependencyProperty ElementValuesProperty = DependencyProperty.Register("ElementValues", typeof(ObservableCollection<Element>), typeof(PropertyModel));

        public static DependencyProperty EnumValuesProperty = DependencyProperty.Register("EnumValues", typeof(ObservableCollection<EnumModel>), typeof(PropertyModel));

        public Parameter Parameter
        {
            get { return (Parameter)GetValue(ParameterProperty); }
            set { SetValue(ParameterProperty, value); }
        }

        public bool Varies
        {
            get { return (bool)GetValue(VariesProperty); }
            set { SetValue(VariesProperty, value); }
        }

        public ObservableCollection<Element> ElementValues
        {
            get { return (ObservableCollection<Element>)GetValue(ElementValuesProperty); }
            set { SetValue(ElementValuesProperty, value); }
        }

        public ObservableCollection<EnumModel> EnumValues
        {
            get { return (ObservableCollection<EnumModel>)GetValue(EnumValuesProperty); }
            set { SetValue(EnumValuesProperty, value); }
        }

        // Constructor
        
        public PropertyModel()
        {
            ElementValues = new ObservableCollection<Element>();
            EnumValues = new ObservableCollection<EnumModel>();
        }

        //Constructor

        public PropertyModel(Document doc, Parameter p)
        {
            // Parameter is assigned first, so it is kept even if a lookup throws. If the element
            // lookup fails, the enum lookup never runs. The catch then gives each collection that
            // is still null an empty one: for example, a failure in GetParameterElementValues
            // leaves both lists empty, and a failure only in GetParameterEnumValues keeps the
            // element values.
            try
            {
                Parameter = p;
                ElementValues = new ObservableCollection<Element>(ProjectTools.GetParameterElementValues(doc, p));
                EnumValues = new ObservableCollection<EnumModel>(ProjectTools.GetParameterEnumValues(p));
            }
            catch (Exception ex)
            {
                Logger.LogWarning(ex);
                if (ElementValues == null)
                {
                    ElementValues = new ObservableCollection<Element>();
                }
                if (EnumValues == null)
                {
                    EnumValues = new ObservableCollection<EnumModel>();
                }
            }
        }
    }
}
