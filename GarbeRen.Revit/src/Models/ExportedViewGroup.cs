/*
 * Groups export entries that share a Revit view type under one expandable, checkable node for a
 * WPF tree or list. The group's name is the view type's enum text. CheckAll pushes the group's
 * check state down to its members.
 */
using Autodesk.Revit.DB;
using System.Collections.ObjectModel;
using System.Windows;

namespace GarbeRen.Revit.Models;

public class ExportedViewGroup : DependencyObject
{
    public static DependencyProperty NameProperty = DependencyProperty.Register(nameof(Name), typeof(string), typeof(ExportedViewGroup));
    public string Name
    {
        get { return (string)GetValue(NameProperty); }
        set { SetValue(NameProperty, value); }
    }
    public static DependencyProperty ViewTypeProperty = DependencyProperty.Register(nameof(ViewType), typeof(ViewType), typeof(ExportedViewGroup));
    public ViewType ViewType
    {
        get { return (ViewType)GetValue(ViewTypeProperty); }
        set { SetValue(ViewTypeProperty, value); }
    }
    public static DependencyProperty ExportedViewsProperty = DependencyProperty.Register(nameof(ExportedViews), typeof(ObservableCollection<ExportedView>), typeof(ExportedViewGroup));
    public ObservableCollection<ExportedView> ExportedViews
    {
        get { return (ObservableCollection<ExportedView>)GetValue(ExportedViewsProperty); }
        set { SetValue(ExportedViewsProperty, value); }
    }
    public static DependencyProperty IsExpandedProperty = DependencyProperty.Register(nameof(IsExpanded), typeof(bool), typeof(ExportedViewGroup));
    public bool IsExpanded
    {
        get { return (bool)GetValue(IsExpandedProperty); }
        set { SetValue(IsExpandedProperty, value); }
    }
    public static DependencyProperty IsCheckedProperty = DependencyProperty.Register(nameof(IsChecked), typeof(bool), typeof(ExportedViewGroup));
    public bool IsChecked
    {
        get { return (bool)GetValue(IsCheckedProperty); }
        set { SetValue(IsCheckedProperty, value); }
    }
    public static DependencyProperty IsSelectedProperty = DependencyProperty.Register(nameof(IsSelected), typeof(bool), typeof(ExportedViewGroup));
    public bool IsSelected
    {
        get { return (bool)GetValue(IsSelectedProperty); }
        set { SetValue(IsSelectedProperty, value); }
    }
    public void CheckAll(bool chk)
    {
        Logger.LogDebug($"{nameof(ExportedViewGroup)}.{nameof(CheckAll)}");
        // The group flag is set even when no member is enabled. Disabled members keep their own
        // IsChecked, so after CheckAll(true) the group can read as checked while some members are
        // not.
        this.IsChecked = chk;
        // Assumes ExportedViews is not null. The constructor supplies an empty collection, so an
        // empty group only changes its own flag.
        foreach (ExportedView item in this.ExportedViews)
        {
            if (item.IsEnabled)
                item.IsChecked = chk;
        }
    }
    /// <summary>
    /// Starts expanded and unchecked with no entries; IsSelected keeps its default of false.
    /// </summary>
    public ExportedViewGroup(ViewType vt)
    {
        this.Name = vt.ToString();
        this.ViewType = vt;
        this.IsExpanded = true;
        this.IsChecked = false;
        this.ExportedViews = new ObservableCollection<ExportedView>();
    }
}
