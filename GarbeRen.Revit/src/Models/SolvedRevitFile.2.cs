/*
 * Abstract base for a solved Revit model file in a tree view: it stores a display name, a cloud
 * flag, view groups and enabled, expanded and checked state as WPF dependency properties.
 * Subclasses override Name to back it with their own property. CheckAll pushes one check value
 * down to the file, its view groups and their views.
 */
using System.Collections.ObjectModel;
using System.Windows;

namespace GarbeRen.Revit.Models
{
    public abstract class SolvedRevitFile : DependencyObject
    {
        /// <summary>
        /// Private, so subclasses cannot reach it, and they register their own Name property
        /// instead.
        /// </summary>
        private static DependencyProperty NameProperty = DependencyProperty.Register("Name", typeof(string), typeof(SolvedRevitFile));

        private static DependencyProperty IsCloudModelProperty = DependencyProperty.Register("IsCloudModel", typeof(bool), typeof(SolvedRevitFile));

        public static DependencyProperty ViewGroupsProperty = DependencyProperty.Register("ViewGroups", typeof(ObservableCollection<ViewGroup>), typeof(SolvedRevitFile));


        /// <summary>
        /// IsEnabled gates CheckAll: a disabled file and disabled views keep their check state when
        /// the parent is toggled.
        /// </summary>
        public static DependencyProperty IsEnabledProperty = DependencyProperty.Register("IsEnabled", typeof(bool), typeof(SolvedRevitFile));

        public static DependencyProperty IsExpandedProperty = DependencyProperty.Register("IsExpanded", typeof(bool), typeof(SolvedRevitFile));

        public static DependencyProperty IsCheckedProperty = DependencyProperty.Register("IsChecked", typeof(bool), typeof(SolvedRevitFile));

        public virtual string Name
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

        public virtual bool IsCloudModel
        {
            get
            {
                return (bool)GetValue(IsCloudModelProperty);
            }
            set
            {
                SetValue(IsCloudModelProperty, value);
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

        public bool IsEnabled
        {
            get
            {
                return (bool)GetValue(IsEnabledProperty);
            }
            set
            {
                SetValue(IsEnabledProperty, value);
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

        public void CheckAll(bool chk)
        {
            Logger.LogDebug($"{nameof(SolvedRevitFile)}.{nameof(CheckAll)}");
            // Example: with IsEnabled false and chk true, the file stays unchecked while every
            // view group is checked, along with each enabled view under it.
            if (IsEnabled) IsChecked = chk;
            foreach (ViewGroup vg in ViewGroups)
            {
                vg.IsChecked = chk;
                foreach (ViewModel view in vg.Views)
                    if (view.IsEnabled) view.IsChecked = chk;
            }
        }


        /// <summary>
        /// Runs before any subclass constructor, so derived files start expanded and enabled, with
        /// an empty ViewGroups that CheckAll can loop over.
        /// </summary>
        public SolvedRevitFile()
        {
            IsExpanded = true;
            IsEnabled = true;
            ViewGroups = [];
        }
    }
}
