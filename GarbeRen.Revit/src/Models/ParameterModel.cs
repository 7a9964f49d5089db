/*
 * Copies a Revit parameter's id, definition name and storage type into dependency properties so a
 * WPF view can bind to them.
 */
using System.Windows;
using Autodesk.Revit.DB;
using Microsoft.VisualBasic.CompilerServices;

namespace GarbeRen.Revit.Models
{
    public class ParameterModel : DependencyObject
    {
        public static DependencyProperty IdProperty = DependencyProperty.Register("Id", typeof(long), typeof(ParameterModel));
        public static DependencyProperty NameProperty = DependencyProperty.Register("Name", typeof(string), typeof(ParameterModel));
        public static DependencyProperty StorageTypeProperty = DependencyProperty.Register("StorageType", typeof(StorageType), typeof(ParameterModel));
        public long Id
        {
            get { return Conversions.ToLong(GetValue(IdProperty)); }
            set { SetValue(IdProperty, value); }
        }
        public string Name
        {
            get { return Conversions.ToString(GetValue(NameProperty)); }
            set { SetValue(NameProperty, value); }
        }
        public StorageType StorageType
        {
            get { return (StorageType)Conversions.ToInteger(GetValue(StorageTypeProperty)); }
            set { SetValue(StorageTypeProperty, value); }
        }
        public ParameterModel() { }
        /// <summary>
        /// Reads the three values once from param, so the model does not follow later changes to
        /// the parameter, and a null param throws on the first member access. The parameterless
        /// constructor leaves all three at their registered defaults.
        /// </summary>
        public ParameterModel(Parameter param)
        {
            Id = param.Id.Value;
            Name = param.Definition.Name;
            StorageType = param.StorageType;
        }
    }
}
