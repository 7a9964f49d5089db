/*
 * Groups SolveLog records under a name, with WPF-bindable expand, check and selection state for a
 * tree or grouped list. A new group starts expanded, unchecked and with an empty log collection.
 * CheckAllSolveLogs pushes a single checked value down to every contained log's IsChecked. The
 * group's own IsChecked is stored independently, and nothing in this class derives it from the
 * children.
 */
using GarbeRen.Common;
using System.Collections.ObjectModel;
using System.Windows;

namespace GarbeRen.Revit.Models
{
    public class SolveLogGroup : DependencyObject
    {
        public static DependencyProperty NameProperty =
            DependencyProperty.Register("Name", typeof(string), typeof(SolveLogGroup));
        public string Name
        {
            get { return (string)GetValue(NameProperty); }
            set { SetValue(NameProperty, value); }
        }

        public static DependencyProperty SolveLogsProperty =
            DependencyProperty.Register("SolveLogs", typeof(ObservableCollection<SolveLog>), typeof(SolveLogGroup));
        /// <summary>
        /// Starts as an empty, non-null collection. If it is replaced with null, CheckAllSolveLogs
        /// throws when it loops over it.
        /// </summary>
        public ObservableCollection<SolveLog> SolveLogs
        {
            get { return (ObservableCollection<SolveLog>)GetValue(SolveLogsProperty); }
            set { SetValue(SolveLogsProperty, value); }
        }

        public static DependencyProperty IsExpandedProperty =
            DependencyProperty.Register("IsExpanded", typeof(bool), typeof(SolveLogGroup));
        public bool IsExpanded
        {
            get { return (bool)GetValue(IsExpandedProperty); }
            set { SetValue(IsExpandedProperty, value); }
        }

        public static DependencyProperty IsCheckedProperty =
            DependencyProperty.Register("IsChecked", typeof(bool?), typeof(SolveLogGroup));
        /// <summary>
        /// Nullable, so it can hold an indeterminate state. It is set only by the constructor
        /// (false) or by outside callers.
        /// </summary>
        public bool? IsChecked
        {
            get { return (bool?)GetValue(IsCheckedProperty); }
            set { SetValue(IsCheckedProperty, value); }
        }

        public static DependencyProperty IsSelectedProperty =
            DependencyProperty.Register("IsSelected", typeof(bool), typeof(SolveLogGroup));
        public bool IsSelected
        {
            get { return (bool)GetValue(IsSelectedProperty); }
            set { SetValue(IsSelectedProperty, value); }
        }

        /// <summary>
        /// Every log ends up with true or false, never null, and an empty group does nothing. The
        /// group's own IsChecked is not changed here, so callers must keep it in step themselves.
        /// </summary>
        public void CheckAllSolveLogs(bool @checked)
        {
            Logger.LogDebug($"{nameof(SolveLogGroup)}.{nameof(CheckAllSolveLogs)}");
            foreach (var record in SolveLogs) record.IsChecked = @checked;
        }

        /// <summary>
        /// IsExpanded starts true, so a new group shows its logs at once when bound.
        /// </summary>
        public SolveLogGroup(string _name)
        {
            Name = _name;
            IsExpanded = true;
            IsChecked = false;
            SolveLogs = new ObservableCollection<SolveLog>();
        }
    }
}
