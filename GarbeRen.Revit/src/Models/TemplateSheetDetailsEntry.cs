/*
 * Defines one bindable name and value pair, shown as a row under a template sheet details
 * category.
 */
using System.Windows;

namespace GarbeRen.Revit.Models;

public class TemplateSheetDetailsEntry : DependencyObject
{
    public static DependencyProperty NameProperty =
        DependencyProperty.Register(nameof(Name), typeof(string), typeof(TemplateSheetDetailsEntry));

    public static DependencyProperty ValueProperty =
        DependencyProperty.Register(nameof(Value), typeof(string), typeof(TemplateSheetDetailsEntry));

    public string Name
    {
        get => (string)GetValue(NameProperty);
        set => SetValue(NameProperty, value);
    }

    public string Value
    {
        get => (string)GetValue(ValueProperty);
        set => SetValue(ValueProperty, value);
    }

    /// <summary>
    /// Both values are stored as given, with no checks or changes.
    /// </summary>
    public TemplateSheetDetailsEntry(string _name, string _value)
    {
        Name = _name;
        Value = _value;
    }
}
