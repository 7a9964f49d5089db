/*
 * Serves as the abstract base for a Revit file in solved results, holding its view groups and
 * bindable name, cloud-model, enabled, expanded and checked flags. The local and cloud file types
 * derive from it and override Name with storage registered on their own types. CheckAll applies
 * one checked value to the file and down through its view groups to their views. A file or view
 * whose IsEnabled is false keeps its checked state.
 */
using System.Collections.ObjectModel;
using System.Windows;
using Log = GarbeRen.Logging.Logger;

namespace GarbeRen.Revit.Models;

public abstract class SolvedRevitFile : DependencyObject
{
    /// <summary>
    /// Private to this class, so derived types cannot reach this Name storage and register their
    /// own Name property instead.
    /// </summary>
    static DependencyProperty NameProperty = DependencyProperty.Register("Name", typeof(string), typeof(SolvedRevitFile));
    static DependencyProperty IsCloudModelProperty = DependencyProperty.Register("IsCloudModel", typeof(bool), typeof(SolvedRevitFile));
    public static DependencyProperty ViewGroupsProperty = DependencyProperty.Register("ViewGroups", typeof(ObservableCollection<ViewGroup>), typeof(SolvedRevitFile));
    public static DependencyProperty IsEnabledProperty = DependencyProperty.Register("IsEnabled", typeof(bool), typeof(SolvedRevitFile));
    public static DependencyProperty IsExpandedProperty = DependencyProperty.Register("IsExpanded", typeof(bool), typeof(SolvedRevitFile));
    public static DependencyProperty IsCheckedProperty = DependencyProperty.Register("IsChecked", typeof(bool), typeof(SolvedRevitFile));
    public virtual string Name
    {
        get { return (string)GetValue(NameProperty); }
        set { SetValue(NameProperty, value); }
    }
    public virtual bool IsCloudModel
    {
        get { return (bool)GetValue(IsCloudModelProperty); }
        set { SetValue(IsCloudModelProperty, value); }
    }
    public ObservableCollection<ViewGroup> ViewGroups
    {
        get { return (ObservableCollection<ViewGroup>)GetValue(ViewGroupsProperty); }
        set { SetValue(ViewGroupsProperty, value); }
    }
    public bool IsEnabled
    {
        get { return (bool)GetValue(IsEnabledProperty); }
        set { SetValue(IsEnabledProperty, value); }
    }
    public bool IsExpanded
    {
        get { return (bool)GetValue(IsExpandedProperty); }
        set { SetValue(IsExpandedProperty, value); }
    }
    public bool IsChecked
    {
        get { return (bool)GetValue(IsCheckedProperty); }
        set { SetValue(IsCheckedProperty, value); }
    }
    /// <summary>
    /// Sets the file's own flag only when it is enabled, but still walks its groups: every view
    /// group takes the value, while views change only when enabled.
    /// </summary>
    public void CheckAll(bool chk)
    {
        Log.LogDebug($"{nameof(SolvedRevitFile)}.{nameof(CheckAll)}");

        if (IsEnabled) IsChecked = chk;
        foreach (ViewGroup vg in ViewGroups)
        {
            vg.IsChecked = chk;
            foreach (ViewModel v in vg.Views)
            {
                if (v.IsEnabled) v.IsChecked = chk;
            }
        }
    }
    /// <summary>
    /// Runs before any derived constructor, so every file starts expanded and enabled with an empty
    /// view group list.
    /// </summary>
    public SolvedRevitFile()
    {
        IsExpanded = true;
        IsEnabled = true;
        ViewGroups = [];
    }
}
