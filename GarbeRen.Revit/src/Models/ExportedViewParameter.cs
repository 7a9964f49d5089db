/*
 * Holds one parameter value of an exported view as WPF dependency properties: an id, a name, a
 * Revit storage type, and three typed value slots for a double, an int and a string. There is no
 * constructor, so every property starts at its dependency property default: 0 for the numbers,
 * null for the strings. Nothing here ties StorageType to the slots, and unused slots keep those
 * defaults.
 */
using Autodesk.Revit.DB;
using System.Windows;

namespace GarbeRen.Revit.Models;

public class ExportedViewParameter : DependencyObject
{
    public static DependencyProperty IdProperty = DependencyProperty.Register(nameof(Id), typeof(int), typeof(ExportedViewParameter));
    public int Id
    {
        get { return (int)GetValue(IdProperty); }
        set { SetValue(IdProperty, value); }
    }
    public static DependencyProperty NameProperty = DependencyProperty.Register(nameof(Name), typeof(string), typeof(ExportedViewParameter));
    public string Name
    {
        get { return (string)GetValue(NameProperty); }
        set { SetValue(NameProperty, value); }
    }
    /// <summary>
    /// With no value set, StorageType reads as the enum member whose number is 0.
    /// </summary>
    public static DependencyProperty StorageTypeProperty = DependencyProperty.Register(nameof(StorageType), typeof(StorageType), typeof(ExportedViewParameter));
    public StorageType StorageType
    {
        get { return (StorageType)GetValue(StorageTypeProperty) ; }
        set { SetValue(StorageTypeProperty, value); }
    }
    /// <summary>
    /// The double is stored exactly as assigned; no unit conversion happens here.
    /// </summary>
    public static DependencyProperty AsDoubleProperty = DependencyProperty.Register(nameof(AsDouble), typeof(double), typeof(ExportedViewParameter));
    public double AsDouble
    {
        get { return (double)GetValue(AsDoubleProperty) ; }
        set { SetValue(AsDoubleProperty, value); }
    }
    public static DependencyProperty AsIntegerProperty = DependencyProperty.Register(nameof(AsInteger), typeof(int), typeof(ExportedViewParameter));
    public int AsInteger
    {
        get { return (int)GetValue(AsIntegerProperty) ; }
        set { SetValue(AsIntegerProperty, value); }
    }
    public static DependencyProperty AsStringProperty = DependencyProperty.Register(nameof(AsString), typeof(string), typeof(ExportedViewParameter));
    public string AsString
    {
        get { return (string)GetValue(AsStringProperty) ; }
        set { SetValue(AsStringProperty, value); }
    }
}
