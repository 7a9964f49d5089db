/*
 * A named group of name-value entries for WPF data binding. Both the name and the entry list are
 * dependency properties.
 */
using System.Collections.ObjectModel;
using System.Windows;
using Microsoft.VisualBasic.CompilerServices;

namespace GarbeRen.Revit.Models;

public class TemplateSheetDetailsCategory : DependencyObject
{
    public static DependencyProperty NameProperty =
        DependencyProperty.Register("Name", typeof(string), typeof(TemplateSheetDetailsCategory));

    public static DependencyProperty EntriesProperty =
        DependencyProperty.Register("Entries", typeof(ObservableCollection<TemplateSheetDetailsEntry>),
            typeof(TemplateSheetDetailsCategory));

    public string Name
    {
        get => Conversions.ToString(GetValue(NameProperty));
        set => SetValue(NameProperty, value);
    }

    public ObservableCollection<TemplateSheetDetailsEntry> Entries
    {
        get => (ObservableCollection<TemplateSheetDetailsEntry>)GetValue(EntriesProperty);
        set => SetValue(EntriesProperty, value);
    }

    public TemplateSheetDetailsCategory(string _name)
    {
        Name = _name;
        // Each category gets its own empty collection, so entries added to one category do not
        // appear in another.
        Entries = new ObservableCollection<TemplateSheetDetailsEntry>();
    }
}
