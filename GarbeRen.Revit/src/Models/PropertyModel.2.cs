/*
 * Holds one Revit parameter together with the values it may take: the elements it can point at and
 * its enumerated choices. The document-based constructor asks ProjectTools for both lists.
 * PropertyOpt.PrepareForEdit later sets Varies when the parameter's value differs across the
 * elements being edited.
 */
using System;
using System.Collections.ObjectModel;
using System.Windows;
using Autodesk.Revit.DB;
using GarbeRen.Revit.Logging;

namespace GarbeRen.Revit.Models
{
    /// <summary>
    /// Represents a parameter model, including its parameter, variation, element values, and enum values.
    /// </summary>
    public class PropertyModel : DependencyObject
    {
        public static DependencyProperty ParameterProperty = DependencyProperty.Register("Parameter", typeof(Parameter), typeof(PropertyModel));
        public Parameter Parameter
        {
            get => (Parameter)GetValue(ParameterProperty);
            set => SetValue(ParameterProperty, value);
        }

        /// <summary>
        /// Set to true by PropertyOpt.PrepareForEdit when at least one edited element holds a
        /// different value; nothing in this class resets it to false.
        /// </summary>
        public static DependencyProperty VariesProperty = DependencyProperty.Register("Varies", typeof(bool), typeof(PropertyModel));
        public bool Varies
        {
            get => (bool)GetValue(VariesProperty);
            set => SetValue(VariesProperty, value);
        }

        public static DependencyProperty ElementValuesProperty = DependencyProperty.Register("ElementValues", typeof(ObservableCollection<Element>), typeof(PropertyModel));
        public ObservableCollection<Element> ElementValues
        {
            get => (ObservableCollection<Element>)GetValue(ElementValuesProperty);
            set => SetValue(ElementValuesProperty, value);
        }

        public static DependencyProperty EnumValuesProperty = DependencyProperty.Register("EnumValues", typeof(ObservableCollection<EnumModel>), typeof(PropertyModel));
        public ObservableCollection<EnumModel> EnumValues
        {
            get => (ObservableCollection<EnumModel>)GetValue(EnumValuesProperty);
            set => SetValue(EnumValuesProperty, value);
        }

        /// <summary>
        /// Leaves Parameter null and both value lists empty, for instances that are filled in
        /// afterwards.
        /// </summary>
        public PropertyModel()
        {
            ElementValues = new ObservableCollection<Element>();
            EnumValues = new ObservableCollection<EnumModel>();
        }

        /// <summary>
        /// Parameter is assigned before the lookups so it survives a failure. If either
        /// ProjectTools call throws, the warning is logged and whichever list was not yet built
        /// becomes empty, so callers can enumerate both without null checks. For example, if only
        /// the enum lookup fails, ElementValues keeps its loaded elements and EnumValues is empty.
        /// </summary>
        public PropertyModel(Document doc, Parameter p)
        {
            try
            {
                Parameter = p;
                ElementValues = new ObservableCollection<Element>(ProjectTools.GetParameterElementValues(doc, p));
                EnumValues = new ObservableCollection<EnumModel>(ProjectTools.GetParameterEnumValues(p));
            }
            catch (Exception ex)
            {
                Exception exception1 = ex;
                GarbeRen.Revit.Logging.Logger.LogWarning(exception1);
                if (ElementValues == null) ElementValues = new ObservableCollection<Element>();
                if (EnumValues == null) EnumValues = new ObservableCollection<EnumModel>();
            }
        }
    }
}
