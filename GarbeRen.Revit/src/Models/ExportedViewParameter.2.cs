/*
 * Bindable copy of one parameter of an exported view: an id, a name, a Revit StorageType, and
 * three value slots for a double, an integer and a string. Nothing in this class ties StorageType
 * to the slot that holds the value; that is left to the code that fills and reads it.
 * ExportedView.Clone shares these instances between a view and its copy, so a change to one is
 * seen by both.
 */
using Autodesk.Revit.DB;
using Microsoft.VisualBasic.CompilerServices;
using System.Windows;

namespace GarbeRen.Revit.Models
{
    public class ExportedViewParameter : DependencyObject
    {
        public static readonly DependencyProperty IdProperty = DependencyProperty.Register("Id", typeof(int), typeof(ExportedViewParameter));
        public static readonly DependencyProperty NameProperty = DependencyProperty.Register("Name", typeof(string), typeof(ExportedViewParameter));
        public static readonly DependencyProperty StorageTypeProperty = DependencyProperty.Register("StorageType", typeof(StorageType), typeof(ExportedViewParameter));
        public static readonly DependencyProperty AsDoubleProperty = DependencyProperty.Register("AsDouble", typeof(double), typeof(ExportedViewParameter));
        public static readonly DependencyProperty AsIntegerProperty = DependencyProperty.Register("AsInteger", typeof(int), typeof(ExportedViewParameter));
        public static readonly DependencyProperty AsStringProperty = DependencyProperty.Register("AsString", typeof(string), typeof(ExportedViewParameter));

        public int Id
        {
            get
            {
                return Conversions.ToInteger(GetValue(IdProperty));
            }
            set
            {
                SetValue(IdProperty, value);
            }
        }

        public string Name
        {
            get
            {
                return Conversions.ToString(GetValue(NameProperty));
            }
            set
            {
                SetValue(NameProperty, value);
            }
        }

        /// <summary>
        /// The enum is stored boxed and read back through an integer, so an unset value reads as
        /// the StorageType whose numeric value is 0.
        /// </summary>
        public StorageType StorageType
        {
            get
            {
                return (StorageType)Conversions.ToInteger(GetValue(StorageTypeProperty));
            }
            set
            {
                SetValue(StorageTypeProperty, value);
            }
        }

        /// <summary>
        /// A value-type slot that was never set reads as 0, so a zero here does not by itself mean
        /// the parameter held zero.
        /// </summary>
        public double AsDouble
        {
            get
            {
                return Conversions.ToDouble(GetValue(AsDoubleProperty));
            }
            set
            {
                SetValue(AsDoubleProperty, value);
            }
        }

        public int AsInteger
        {
            get
            {
                return Conversions.ToInteger(GetValue(AsIntegerProperty));
            }
            set
            {
                SetValue(AsIntegerProperty, value);
            }
        }

        public string AsString
        {
            get
            {
                return Conversions.ToString(GetValue(AsStringProperty));
            }
            set
            {
                SetValue(AsStringProperty, value);
            }
        }

        /// <summary>
        /// Leaves every property at its dependency-property default; callers assign the fields
        /// afterwards.
        /// </summary>
        public ExportedViewParameter()
        {
        }
    }
}
