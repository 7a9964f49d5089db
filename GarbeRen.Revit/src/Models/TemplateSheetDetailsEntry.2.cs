/*
 * One name-value pair stored as dependency properties for WPF binding. Both getters convert the
 * stored value to a string.
 */
using System.Windows;
using Microsoft.VisualBasic.CompilerServices;

namespace GarbeRen.Revit.Models;

public class TemplateSheetDetailsEntry : DependencyObject
{
    public static DependencyProperty NameProperty =
        DependencyProperty.Register("Name", typeof(string), typeof(TemplateSheetDetailsEntry));

    public static DependencyProperty ValueProperty =
        DependencyProperty.Register("Value", typeof(string), typeof(TemplateSheetDetailsEntry));

    public string Name
    {
        get => Conversions.ToString(GetValue(NameProperty));
        set => SetValue(NameProperty, value);
    }

    public string Value
    {
        get => Conversions.ToString(GetValue(ValueProperty));
        set => SetValue(ValueProperty, value);
    }

    /// <summary>
    /// Both values are set once here, and bindings can change them later.
    /// </summary>
    public TemplateSheetDetailsEntry(string _name, string _value)
    {
        Name = _name;
        Value = _value;
    }
}
