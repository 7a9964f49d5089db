/*
 * Holds a display name paired with an integer value as WPF dependency properties, so either one
 * can be bound.
 */
using System;
using System.Windows;

namespace GarbeRen.Revit.Models;

public class EnumModel : DependencyObject
{
    public static DependencyProperty NameProperty = DependencyProperty.Register(nameof(Name), typeof(string), typeof(EnumModel));
    public String Name
    {
        get { return (String)this.GetValue(NameProperty); }
        set { SetValue(NameProperty, value); }
    }

    public static DependencyProperty ValueProperty = DependencyProperty.Register(nameof(Value), typeof(int), typeof(EnumModel));
    public int Value
    {
        get { return (int)this.GetValue(ValueProperty); }
        set { SetValue(ValueProperty, value); }
    }
    /// <summary>
    /// The default entry gets an empty name rather than null, and a value of 0.
    /// </summary>
    public EnumModel()
    {
        this.Name = "";
        this.Value = 0;
    }
    public EnumModel(string _name, int _value)
    {
        this.Name = _name;
        this.Value = _value;
    }
}
