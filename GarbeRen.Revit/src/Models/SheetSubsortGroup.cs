/*
 * Represents the second level of the sheet tree as a WPF DependencyObject, holding ViewSheetModel
 * sheets under a named group with bindable expanded, checked and selected flags. A parent
 * SheetSortGroup reaches these sheets by setting this group's IsSelected and then calling
 * SelAllSets. That call sets each sheet's IsSelected and calls the sheet's own SelAllSets with the
 * same value. The constructor creates an empty sheet collection, so the loops can run on a new
 * group.
 */
using System.Collections.ObjectModel;
using System.Windows;
using Log = GarbeRen.Logging.Logger;

namespace GarbeRen.Revit.Models;

public class SheetSubsortGroup : DependencyObject
{
    public static DependencyProperty NameProperty = DependencyProperty.Register("Name", typeof(string), typeof(SheetSubsortGroup));
    public static DependencyProperty SheetsProperty = DependencyProperty.Register("Sheets", typeof(ObservableCollection<ViewSheetModel>), typeof(SheetSubsortGroup));
    public static DependencyProperty IsExpandedProperty = DependencyProperty.Register("IsExpanded", typeof(bool), typeof(SheetSubsortGroup));
    /// <summary>
    /// Declared as bool? so the value can be null as well as true or false; the constructor starts
    /// it at false.
    /// </summary>
    public static DependencyProperty IsCheckedProperty = DependencyProperty.Register("IsChecked", typeof(bool?), typeof(SheetSubsortGroup));
    public static DependencyProperty IsSelectedProperty = DependencyProperty.Register("IsSelected", typeof(bool), typeof(SheetSubsortGroup));
    public string Name
    {
        get { return (string)GetValue(NameProperty); }
        set { SetValue(NameProperty, value); }
    }
    public ObservableCollection<ViewSheetModel> Sheets
    {
        get { return (ObservableCollection<ViewSheetModel>)GetValue(SheetsProperty); }
        set { SetValue(SheetsProperty, value); }
    }
    public bool IsExpanded
    {
        get { return (bool)GetValue(IsExpandedProperty); }
        set { SetValue(IsExpandedProperty, value); }
    }
    public bool? IsChecked
    {
        get { return (bool?)GetValue(IsCheckedProperty); }
        set { SetValue(IsCheckedProperty, value); }
    }
    public bool IsSelected
    {
        get { return (bool)GetValue(IsSelectedProperty); }
        set { SetValue(IsSelectedProperty, value); }
    }
    public void CheckAllSheets(bool _checked)
    {
        Log.LogDebug($"{nameof(SheetSubsortGroup)}.{nameof(CheckAllSheets)}");
        foreach (var sheet in Sheets)
        {
        }
    }
    /// <summary>
    /// Applies the selection flag to every sheet in Sheets, not to this group; the parent sets this
    /// group's IsSelected before calling here.
    /// </summary>
    public void SelAllSets(bool sel)
    {
        Log.LogDebug($"{nameof(SheetSubsortGroup)}.{nameof(SelAllSets)}");
        RecursiveSelAllSets(sel);
    }
    void RecursiveSelAllSets(bool sel)
    {
        Log.LogDebug($"{nameof(SheetSubsortGroup)}.{nameof(RecursiveSelAllSets)}");
        // Each sheet's IsSelected is set first, then the sheet is asked to apply the same flag
        // further down through its own SelAllSets.
        foreach (ViewSheetModel sheet in Sheets)
        {
            sheet.IsSelected = sel;
            sheet.SelAllSets(sel);
        }
    }
    /// <summary>
    /// Starts expanded and unchecked with an empty sheet collection.
    /// </summary>
    public SheetSubsortGroup(string _name)
    {
        Name = _name;
        Sheets = [];
        IsExpanded = true;
        IsChecked = false;
    }
}
