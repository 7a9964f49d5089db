/*
 * Groups exported views of one Revit view type, with expand, check and select flags for binding.
 * The group's name is the view type's enum name, and its view collection starts empty for callers
 * to fill. CheckAll pushes the group's check state down to its views but skips disabled ones. A
 * group can therefore show as checked while some of its views are not.
 */
using Autodesk.Revit.DB;
using GarbeRen.Common;
using Microsoft.VisualBasic.CompilerServices;
using System.Collections.ObjectModel;
using System.Windows;

namespace GarbeRen.Revit.Models
{
    public class ExportedViewGroup : DependencyObject
    {
        public static readonly DependencyProperty NameProperty = DependencyProperty.Register("Name", typeof(string), typeof(ExportedViewGroup));
        public static readonly DependencyProperty ViewTypeProperty = DependencyProperty.Register("ViewType", typeof(ViewType), typeof(ExportedViewGroup));
        public static readonly DependencyProperty ExportedViewsProperty = DependencyProperty.Register("ExportedViews", typeof(ObservableCollection<ExportedView>), typeof(ExportedViewGroup));
        public static readonly DependencyProperty IsExpandedProperty = DependencyProperty.Register("IsExpanded", typeof(bool), typeof(ExportedViewGroup));
        public static readonly DependencyProperty IsCheckedProperty = DependencyProperty.Register("IsChecked", typeof(bool), typeof(ExportedViewGroup));
        public static readonly DependencyProperty IsSelectedProperty = DependencyProperty.Register("IsSelected", typeof(bool), typeof(ExportedViewGroup));

        public string Name
        {
            get
            {
                return Conversions.ToString(GetValue(NameProperty));
            }
            set
            {
                SetValue(NameProperty, value);
            }
        }

        public ViewType ViewType
        {
            get
            {
                return (ViewType)Conversions.ToInteger(GetValue(ViewTypeProperty));
            }
            set
            {
                SetValue(ViewTypeProperty, value);
            }
        }

        public ObservableCollection<ExportedView> ExportedViews
        {
            get
            {
                return (ObservableCollection<ExportedView>)GetValue(ExportedViewsProperty);
            }
            set
            {
                SetValue(ExportedViewsProperty, value);
            }
        }

        public bool IsExpanded
        {
            get
            {
                return Conversions.ToBoolean(GetValue(IsExpandedProperty));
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
                return Conversions.ToBoolean(GetValue(IsCheckedProperty));
            }
            set
            {
                SetValue(IsCheckedProperty, value);
            }
        }

        public bool IsSelected
        {
            get
            {
                return Conversions.ToBoolean(GetValue(IsSelectedProperty));
            }
            set
            {
                SetValue(IsSelectedProperty, value);
            }
        }

        /// <summary>
        /// Sets the group flag first, then changes only views whose IsEnabled is true; disabled
        /// views keep whatever IsChecked they had. With three unchecked views where the second is
        /// disabled, CheckAll(true) checks the group and the first and third views only.
        /// ExportedViews must be non-null, which the constructor ensures.
        /// </summary>
        public void CheckAll(bool chk)
        {
            Logger.LogDebug(string.Format("{0}.{1}", "ExportedViewGroup", nameof(CheckAll)));
            this.IsChecked = chk;
            using var enumerator = this.ExportedViews.GetEnumerator();
            while (enumerator.MoveNext())
            {
                var exportedView = enumerator.Current;
                if (exportedView.IsEnabled)
                    exportedView.IsChecked = chk;
            }
        }

        public ExportedViewGroup(ViewType vt)
        {
            // For ViewType.FloorPlan the name becomes "FloorPlan", the enum's own identifier.
            this.Name = vt.ToString();
            this.ViewType = vt;
            // New groups start expanded and unchecked, and IsSelected keeps its default false.
            this.IsExpanded = true;
            this.IsChecked = false;
            this.ExportedViews = new();
        }
    }
}
