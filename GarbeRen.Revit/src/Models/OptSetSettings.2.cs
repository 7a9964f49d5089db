/*
 * Holds an OptSet and a collection of ViewGroup items for export as WPF dependency properties, so
 * bindings see when either value is replaced. The constructor stores the given OptSet as passed
 * and starts ExportViewGroups as an empty collection, so a new instance never has a null
 * collection; callers then add to it or replace it.
 */
using GarbeRen.Common.Models;
using System.Collections.ObjectModel;
using System.Windows;

namespace GarbeRen.Revit.Models
{
    public class OptSetSettings : DependencyObject
    {
        #region Properties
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
        #endregion

        #region Constructors
        public OptSetSettings(OptSet ost)
        {
            OptSet = ost;
            ExportViewGroups = new ObservableCollection<ViewGroup>();
        }
        #endregion
    }
}
