/*
 * Defines a named, bindable group of template sheet detail entries for WPF. The entry list is an
 * observable collection, so bound views update as entries are added or removed.
 */
using System.Collections.ObjectModel;
using System.Windows;

namespace GarbeRen.Revit.Models;

public class TemplateSheetDetailsCategory : DependencyObject
{
    public static DependencyProperty NameProperty =
        DependencyProperty.Register(nameof(Name), typeof(string), typeof(TemplateSheetDetailsCategory));

    public static DependencyProperty EntriesProperty =
        DependencyProperty.Register(
            nameof(Entries),
            typeof(ObservableCollection<TemplateSheetDetailsEntry>),
            typeof(TemplateSheetDetailsCategory));

    public string Name
    {
        get => (string)GetValue(NameProperty);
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
        // Each category starts with its own empty entry list, ready for entries to be added.
        Entries = new ObservableCollection<TemplateSheetDetailsEntry>();
    }
}
