/*
 * Groups the results for one OptSet: plain view groups, exported view groups, solved Revit files
 * and CAD links, together with tree flags for expanding and checking. CheckAll and ExpandAll push
 * one flag from this node down through the files, their view groups and the exported view groups;
 * CheckAll also covers the plain view groups. A child or view whose IsEnabled is false keeps its
 * checked state, while view groups are always set. CAD links are never touched by either method.
 * The constructor creates every collection empty but leaves OptionSet unassigned.
 */
using GarbeRen.Common.Models;
using System.Collections.ObjectModel;
using System.Windows;
using Log = GarbeRen.Logging.Logger;

namespace GarbeRen.Revit.Models;

public class SolvedOptionSet : DependencyObject
{
    public static DependencyProperty OptionSetProperty = DependencyProperty.Register("OptionSet", typeof(OptSet), typeof(SolvedOptionSet));
    public static DependencyProperty ViewGroupsProperty = DependencyProperty.Register("ViewGroups", typeof(ObservableCollection<ViewGroup>), typeof(SolvedOptionSet));
    public static DependencyProperty ExportedViewGroupsProperty = DependencyProperty.Register("ExportedViewGroups", typeof(ObservableCollection<ExportedViewGroup>), typeof(SolvedOptionSet));
    public static DependencyProperty SolvedRevitFilesProperty = DependencyProperty.Register("SolvedRevitFiles", typeof(ObservableCollection<SolvedRevitFile>), typeof(SolvedOptionSet));
    public static DependencyProperty CADLinksProperty = DependencyProperty.Register("CADLinks", typeof(ObservableCollection<CADLinkModel>), typeof(SolvedOptionSet));
    public static DependencyProperty IsExpandedProperty = DependencyProperty.Register("IsExpanded", typeof(bool), typeof(SolvedOptionSet));
    /// <summary>
    /// A plain bool, unlike the nullable flags on the sheet groups, so this node is only ever
    /// checked or unchecked.
    /// </summary>
    public static DependencyProperty IsCheckedProperty = DependencyProperty.Register("IsChecked", typeof(bool), typeof(SolvedOptionSet));
    public OptSet OptionSet
    {
        get { return (OptSet)GetValue(OptionSetProperty); }
        set { SetValue(OptionSetProperty, value); }
    }
    public ObservableCollection<ViewGroup> ViewGroups
    {
        get { return (ObservableCollection<ViewGroup>)GetValue(ViewGroupsProperty); }
        set { SetValue(ViewGroupsProperty, value); }
    }
    public ObservableCollection<ExportedViewGroup> ExportedViewGroups
    {
        get { return (ObservableCollection<ExportedViewGroup>)GetValue(ExportedViewGroupsProperty); }
        set { SetValue(ExportedViewGroupsProperty, value); }
    }
    public ObservableCollection<SolvedRevitFile> SolvedRevitFiles
    {
        get { return (ObservableCollection<SolvedRevitFile>)GetValue(SolvedRevitFilesProperty); }
        set { SetValue(SolvedRevitFilesProperty, value); }
    }
    public ObservableCollection<CADLinkModel> CADLinks
    {
        get { return (ObservableCollection<CADLinkModel>)GetValue(CADLinksProperty); }
        set { SetValue(CADLinksProperty, value); }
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
    /// Checks or unchecks this set and the items below it, one collection after another. Example
    /// with chk true and a disabled file holding one group of two views, only one of them enabled:
    /// the file keeps its state, the group becomes checked, the enabled view becomes checked and
    /// the disabled view is unchanged.
    /// </summary>
    public void CheckAll(bool chk)
    {
        Log.LogDebug($"{nameof(SolvedOptionSet)}.{nameof(CheckAll)}");

        IsChecked = chk;
        foreach (var refFile in SolvedRevitFiles)
        {
            // A disabled file is skipped here, but the loop below still reaches its view groups
            // and views.
            if (refFile.IsEnabled) refFile.IsChecked = chk;
            foreach (var vg in refFile.ViewGroups)
            {
                // View groups have no enabled test, so they take the new value even when every
                // view inside is disabled.
                vg.IsChecked = chk;
                foreach (var v in vg.Views)
                {
                    if (v.IsEnabled) v.IsChecked = chk;
                }
            }
        }
        foreach (var eg in ExportedViewGroups)
        {
            eg.IsChecked = chk;
            foreach (var ev in eg.ExportedViews)
            {
                // Exported views follow the same enabled rule as file views; their groups are
                // always set.
                if (ev.IsEnabled) ev.IsChecked = chk;
            }
        }
        foreach (var vg in ViewGroups)
        {
            vg.IsChecked = chk;
            // Sets the group's flag here and then hands the views under it to CheckAllViews with
            // the same value.
            vg.CheckAllViews(chk, false);
        }
    }
    /// <summary>
    /// Expands or collapses this node, every solved file, each file's view groups and every
    /// exported view group. The plain ViewGroups collection and the CAD links keep their current
    /// state.
    /// </summary>
    public void ExpandAll(bool exp)
    {
        Log.LogDebug($"{nameof(SolvedOptionSet)}.{nameof(ExpandAll)}");

        IsExpanded = exp;
        foreach (var rf in SolvedRevitFiles)
        {
            rf.IsExpanded = exp;
            foreach (var vg in rf.ViewGroups)
            {
                vg.IsExpanded = exp;
            }
        }
        foreach (var eg in ExportedViewGroups)
        {
            eg.IsExpanded = exp;
        }
    }
    /// <summary>
    /// IsChecked keeps the dependency property default of false, and OptionSet stays null until a
    /// caller assigns it.
    /// </summary>
    public SolvedOptionSet()
    {
        IsExpanded = true;
        ViewGroups = [];
        ExportedViewGroups = [];
        SolvedRevitFiles = [];
        CADLinks = [];
    }
}
