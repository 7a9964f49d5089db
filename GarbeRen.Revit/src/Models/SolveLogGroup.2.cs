/*
 * Groups SolveLog entries under a name for a WPF view, with bindable expansion, check and
 * selection state. A new group starts expanded, unchecked and holding an empty collection;
 * CheckAllSolveLogs pushes one check state down to every log it contains.
 */
using System.Collections.ObjectModel;
using System.Windows;
using GarbeRen.Common;

namespace GarbeRen.Revit.Models;

public class SolveLogGroup : DependencyObject
{
    public static DependencyProperty NameProperty = DependencyProperty.Register("Name", typeof(string), typeof(SolveLogGroup));
    public string Name
    {
        get
        {
            return (string)GetValue(NameProperty);
        }
        set
        {
            SetValue(NameProperty, value);
        }
    }

    public static DependencyProperty SolveLogsProperty = DependencyProperty.Register("SolveLogs", typeof(ObservableCollection<SolveLog>), typeof(SolveLogGroup));
    public ObservableCollection<SolveLog> SolveLogs
    {
        get
        {
            return (ObservableCollection<SolveLog>)GetValue(SolveLogsProperty);
        }
        set
        {
            SetValue(SolveLogsProperty, value);
        }
    }

    public static DependencyProperty IsExpandedProperty = DependencyProperty.Register("IsExpanded", typeof(bool), typeof(SolveLogGroup));
    public bool IsExpanded
    {
        get
        {
            return (bool)GetValue(IsExpandedProperty);
        }
        set
        {
            SetValue(IsExpandedProperty, value);
        }
    }

    /// <summary>
    /// Typed bool? like SolveLog.IsChecked; nothing in this class derives it from the logs' values,
    /// so group and log states change together only where a caller makes them.
    /// </summary>
    public static DependencyProperty IsCheckedProperty = DependencyProperty.Register("IsChecked", typeof(bool?), typeof(SolveLogGroup));
    public bool? IsChecked
    {
        get
        {
            return (bool?)GetValue(IsCheckedProperty);
        }
        set
        {
            SetValue(IsCheckedProperty, value);
        }
    }

    public static DependencyProperty IsSelectedProperty = DependencyProperty.Register("IsSelected", typeof(bool), typeof(SolveLogGroup));
    public bool IsSelected
    {
        get
        {
            return (bool)GetValue(IsSelectedProperty);
        }
        set
        {
            SetValue(IsSelectedProperty, value);
        }
    }

    /// <summary>
    /// Sets IsChecked on each log to the given value but leaves the group's own IsChecked
    /// unchanged. The constructor creates SolveLogs, but if a caller later replaces it with null,
    /// this loop throws NullReferenceException.
    /// </summary>
    public void CheckAllSolveLogs(bool @checked)
    {
        Logger.LogDebug($"{nameof(SolveLogGroup)}.{nameof(CheckAllSolveLogs)}");
        foreach (var sl in SolveLogs)
        {
            sl.IsChecked = @checked;
        }
    }

    /// <summary>
    /// Starts expanded, with IsChecked false rather than null, IsSelected false from its
    /// registration default, and an empty log collection ready for Add.
    /// </summary>
    public SolveLogGroup(string _name)
    {
        Name = _name;
        IsExpanded = true;
        IsChecked = false;
        SolveLogs = new ObservableCollection<SolveLog>();
    }
}
