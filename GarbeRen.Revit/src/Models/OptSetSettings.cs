/*
 * Pairs an OptSet with a list of view groups to export, held as WPF dependency properties so a
 * view can bind to both and is told when either one is replaced.
 */
using System.Collections.ObjectModel;
using System.Windows;
using GarbeRen.Common.Models;

namespace GarbeRen.Revit.Models
{
    public class OptSetSettings : DependencyObject
    {
        public static DependencyProperty OptSetProperty = DependencyProperty.Register("OptSet", typeof(OptSet), typeof(OptSetSettings));
        public static DependencyProperty ExportViewGroupsProperty = DependencyProperty.Register("ExportViewGroups", typeof(ObservableCollection<ViewGroup>), typeof(OptSetSettings));

        public OptSet OptSet
        {
            get { return (OptSet)GetValue(OptSetProperty); }
            set { SetValue(OptSetProperty, value); }
        }

        public ObservableCollection<ViewGroup> ExportViewGroups
        {
            get { return (ObservableCollection<ViewGroup>)GetValue(ExportViewGroupsProperty); }
            set { SetValue(ExportViewGroupsProperty, value); }
        }

        /// <summary>
        /// The OptSet passed in is stored as given. The export list always starts empty and
        /// non-null, so callers can add groups without a null check.
        /// </summary>
        public OptSetSettings(OptSet ost)
        {
            OptSet = ost;
            ExportViewGroups = new ObservableCollection<ViewGroup>();
        }
    }
}
