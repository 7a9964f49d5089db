/*
 * Groups the results for one option set: the OptSet itself, loose view groups, exported view
 * groups, solved Revit files and CAD links, all as WPF dependency properties for a bound tree.
 * CheckAll and ExpandAll walk the nested collections and apply one flag at every level they visit,
 * so a single call from a parent check box or expand command updates the whole branch. Both
 * methods loop over the collections directly and rely on the constructor having created them.
 */
using GarbeRen.Common.Models;
using System.Collections.ObjectModel;
using System.Windows;

namespace GarbeRen.Revit.Models
{
    public class SolvedOptionSet : DependencyObject
    {
        /// <summary>
        /// OptionSet is not set by the constructor, so it stays null until a caller assigns it.
        /// </summary>
        public static DependencyProperty OptionSetProperty = DependencyProperty.Register("OptionSet", typeof(OptSet), typeof(SolvedOptionSet));

        public static DependencyProperty ViewGroupsProperty = DependencyProperty.Register("ViewGroups", typeof(ObservableCollection<ViewGroup>), typeof(SolvedOptionSet));

        public static DependencyProperty ExportedViewGroupsProperty = DependencyProperty.Register("ExportedViewGroups", typeof(ObservableCollection<ExportedViewGroup>), typeof(SolvedOptionSet));


        public static DependencyProperty SolvedRevitFilesProperty = DependencyProperty.Register("SolvedRevitFiles", typeof(ObservableCollection<SolvedRevitFile>), typeof(SolvedOptionSet));

        public static DependencyProperty CADLinksProperty = DependencyProperty.Register("CADLinks", typeof(ObservableCollection<CADLinkModel>), typeof(SolvedOptionSet));


        public static DependencyProperty IsExpandedProperty = DependencyProperty.Register("IsExpanded", typeof(bool), typeof(SolvedOptionSet));


        /// <summary>
        /// A plain bool here, unlike the nullable check state on the sheet groups, so this node has
        /// no mixed state.
        /// </summary>
        public static DependencyProperty IsCheckedProperty = DependencyProperty.Register("IsChecked", typeof(bool), typeof(SolvedOptionSet));

        public OptSet OptionSet
        {
            get
            {
                return (OptSet)GetValue(OptionSetProperty);
            }
            set
            {
                SetValue(OptionSetProperty, value);
            }
        }

        public ObservableCollection<ViewGroup> ViewGroups
        {
            get
            {
                return (ObservableCollection<ViewGroup>)GetValue(ViewGroupsProperty);
            }
            set
            {
                SetValue(ViewGroupsProperty, value);
            }
        }


        public ObservableCollection<ExportedViewGroup> ExportedViewGroups
        {
            get
            {
                return (ObservableCollection<ExportedViewGroup>)GetValue(ExportedViewGroupsProperty);
            }
            set
            {
                SetValue(ExportedViewGroupsProperty, value);
            }
        }

        public ObservableCollection<SolvedRevitFile> SolvedRevitFiles
        {
            get
            {
                return (ObservableCollection<SolvedRevitFile>)GetValue(SolvedRevitFilesProperty);
            }
            set
            {
                SetValue(SolvedRevitFilesProperty, value);
            }
        }

        public ObservableCollection<CADLinkModel> CADLinks
        {
            get
            {
                return (ObservableCollection<CADLinkModel>)GetValue(CADLinksProperty);
            }
            set
            {
                SetValue(CADLinksProperty, value);
            }
        }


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


        public bool IsChecked
        {
            get
            {
                return (bool)GetValue(IsCheckedProperty);
            }
            set
            {
                SetValue(IsCheckedProperty, value);
            }
        }


        /// <summary>
        /// Files and views whose IsEnabled is false keep their current check, while view groups and
        /// exported view groups are set every time; disabled items stay as they are while their
        /// parent still changes.
        /// </summary>
        public void CheckAll(bool chk)
        {
            Logger.LogDebug($"{nameof(SolvedOptionSet)}.{nameof(CheckAll)}");

            IsChecked = chk;

            // Each file is handled inline rather than through SolvedRevitFile.CheckAll, with the
            // same rules: the file only if enabled, every group, then the enabled views.
            foreach (SolvedRevitFile file in SolvedRevitFiles)
            {
                if (file.IsEnabled) file.IsChecked = chk;
                foreach (ViewGroup vg in file.ViewGroups)
                {
                    vg.IsChecked = chk;
                    foreach (ViewModel view in vg.Views)
                        if (view.IsEnabled) view.IsChecked = chk;

                }
            }
            foreach (ExportedViewGroup evg in ExportedViewGroups)
            {
                evg.IsChecked = chk;
                foreach (ExportedView ev in evg.ExportedViews)
                    if (ev.IsEnabled) ev.IsChecked = chk;
            }
            foreach (ViewGroup vg in ViewGroups)
            {
                vg.IsChecked = chk;
                // Unlike the file groups above, the loose view groups leave the per-view step to
                // ViewGroup.CheckAllViews.
                vg.CheckAllViews(chk, false);
            }
        }

        /// <summary>
        /// Sets IsExpanded on this node, every file, each file's view groups and every exported
        /// view group; the loose ViewGroups and CADLinks collections are not visited.
        /// </summary>
        public void ExpandAll(bool exp)
        {
            Logger.LogDebug($"{nameof(SolvedOptionSet)}.{nameof(ExpandAll)}");

            IsExpanded = exp;

            foreach (SolvedRevitFile file in SolvedRevitFiles)
            {
                file.IsExpanded = exp;
                foreach (ViewGroup vg in file.ViewGroups)
                    vg.IsExpanded = exp;
            }
            foreach (ExportedViewGroup evg in ExportedViewGroups)
                evg.IsExpanded = exp;
        }

        /// <summary>
        /// IsChecked is left at false, the type default, and IsExpanded starts true so the set
        /// opens expanded.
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
}
