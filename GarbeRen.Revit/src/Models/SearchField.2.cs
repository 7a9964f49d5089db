/*
 * Pairs an internal field name with the name shown to users, both as bindable dependency
 * properties.
 */
using System.Windows;
using Microsoft.VisualBasic.CompilerServices;

namespace GarbeRen.Revit.Models;

public class SearchField : DependencyObject
{
    public static DependencyProperty FieldNameProperty =
        DependencyProperty.Register("FieldName", typeof(string), typeof(SearchField));

    public static DependencyProperty DisplayNameProperty =
        DependencyProperty.Register("DisplayName", typeof(string), typeof(SearchField));

    public string FieldName
    {
        get { return Conversions.ToString(GetValue(FieldNameProperty)); }
        set { SetValue(FieldNameProperty, value); }
    }

    public string DisplayName
    {
        get { return Conversions.ToString(GetValue(DisplayNameProperty)); }
        set { SetValue(DisplayNameProperty, value); }
    }


    /// <summary>
    /// Both values are set only here, and there is no parameterless constructor, so every instance
    /// is built with both strings.
    /// </summary>
    public SearchField(string _FieldName, string _DisplayName)
    {
        FieldName = _FieldName;
        DisplayName = _DisplayName;
    }
}
