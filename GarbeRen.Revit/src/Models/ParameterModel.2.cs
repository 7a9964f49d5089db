/*
 * Copies a Revit Parameter's id, name and storage type into dependency properties for WPF display.
 * The constructor reads the values once, so they do not follow later changes to the parameter.
 */
using Autodesk.Revit.DB;
using System.Windows;

namespace GarbeRen.Revit.Models
{
    public class ParameterModel : DependencyObject
    {
        #region Properties
        public static DependencyProperty IdProperty = DependencyProperty.Register("Id", typeof(long), typeof(ParameterModel));
        public static DependencyProperty NameProperty = DependencyProperty.Register("Name", typeof(string), typeof(ParameterModel));
        public static DependencyProperty StorageTypeProperty = DependencyProperty.Register("StorageType", typeof(StorageType), typeof(ParameterModel));

        public long Id
        {
            get { return (long)GetValue(IdProperty); }
            set { SetValue(IdProperty, value); }
        }

        public string Name
        {
            get { return (string)GetValue(NameProperty); }
            set { SetValue(NameProperty, value); }
        }

        public StorageType StorageType
        {
            // The stored StorageType is unboxed as int and converted back to the enum. An instance
            // built with the parameterless constructor reads the enum's zero value here, along
            // with an Id of 0 and a null Name.
            get { return (StorageType)(int)GetValue(StorageTypeProperty); }
            set { SetValue(StorageTypeProperty, value); }
        }
        #endregion

        #region Constructors
        public ParameterModel() { }

        public ParameterModel(Parameter param)
        {
            Id = param.Id.Value;
            Name = param.Definition.Name;
            StorageType = param.StorageType;
        }
        #endregion
    }
}
