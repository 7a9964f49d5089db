/*
 * Represents the top level of a two-level sheet tree as a WPF DependencyObject, so its name,
 * children and expanded, checked and selected flags can be bound and raise change notifications.
 * Its children are SheetSubsortGroup nodes, each holding ViewSheetModel sheets. A select-all call
 * runs down the tree: this group sets the flag on each subsort, and each subsort passes the same
 * call on to its sheets. The constructor gives every instance an empty child collection, so the
 * loops can run before any children are added.
 */
using System.Collections.ObjectModel;
using System.Windows;
using Log = GarbeRen.Logging.Logger;

namespace GarbeRen.Revit.Models;

public class SheetSortGroup : DependencyObject
{
    public static DependencyProperty NameProperty = DependencyProperty.Register("Name", typeof(string), typeof(SheetSortGroup));
    public static DependencyProperty SheetSubsortsProperty = DependencyProperty.Register("SheetSubsorts", typeof(ObservableCollection<SheetSubsortGroup>), typeof(SheetSortGroup));
    public static DependencyProperty IsExpandedProperty = DependencyProperty.Register("IsExpanded", typeof(bool), typeof(SheetSortGroup));
    /// <summary>
    /// Declared as bool? so the value can be null as well as true or false; the constructor starts
    /// it at false, not null.
    /// </summary>
    public static DependencyProperty IsCheckedProperty = DependencyProperty.Register("IsChecked", typeof(bool?), typeof(SheetSortGroup));
    public static DependencyProperty IsSelectedProperty = DependencyProperty.Register("IsSelected", typeof(bool), typeof(SheetSortGroup));
    public string Name
    {
        get { return (string)GetValue(NameProperty); }
        set { SetValue(NameProperty, value); }
    }
    public ObservableCollection<SheetSubsortGroup> SheetSubsorts
    {
        get { return (ObservableCollection<SheetSubsortGroup>)GetValue(SheetSubsortsProperty); }
        set { SetValue(SheetSubsortsProperty, value); }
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
        Log.LogDebug($"{nameof(SheetSortGroup)}.{nameof(CheckAllSheets)}");
        foreach (var view in SheetSubsorts)
        {
        }
    }
    /// <summary>
    /// Sets IsSelected on every direct subsort and has each one apply the same flag to its own
    /// sheets; this group's own IsSelected is not changed.
    /// </summary>
    public void SelAllSets(bool sel)
    {
        Log.LogDebug($"{nameof(SheetSortGroup)}.{nameof(SelAllSets)}");
        RecursiveSelAllSets(sel);
    }
    void RecursiveSelAllSets(bool sel)
    {
        Log.LogDebug($"{nameof(SheetSortGroup)}.{nameof(RecursiveSelAllSets)}");
        // Each subsort is marked before it is told to select its sheets, so a subsort's flag is
        // set even when it holds no sheets.
        foreach (SheetSubsortGroup subsortGroup in SheetSubsorts)
        {
            subsortGroup.IsSelected = sel;
            subsortGroup.SelAllSets(sel);
        }
    }
    /// <summary>
    /// Starts expanded and unchecked with an empty subsort collection, so SelAllSets on a new group
    /// returns without changing anything.
    /// </summary>
    public SheetSortGroup(string _name)
    {
        Name = _name;
        SheetSubsorts = [];
        IsExpanded = true;
        IsChecked = false;
    }
}
