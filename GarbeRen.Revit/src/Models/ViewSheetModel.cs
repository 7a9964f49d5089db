/*
 * Bindable wrapper for a Revit ViewSheet. It holds a display title, the numeric id, naming and
 * sort strings, and two child lists: views as ViewModel items and viewports as ViewPortModel
 * items. Both constructors leave the lists empty. SelAllSets pushes a single selection state down
 * to every item in Views; ViewPorts and the sheet's own IsSelected are left unchanged. The
 * parameterless constructor builds an entry with no sheet behind it and does not create ViewPorts,
 * so on such an instance ViewPorts stays null.
 */
using System.Collections.ObjectModel;
using System.Reflection;
using System.Windows;
using Autodesk.Revit.DB;
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;
namespace GarbeRen.Revit.Models
{
    public class ViewSheetModel : DependencyObject
    {
        public static DependencyProperty ViewSheetProperty = DependencyProperty.Register("ViewSheet", typeof(ViewSheet), typeof(ViewSheetModel));
        /// <summary>
        /// The id is held as a plain long rather than an ElementId, so it can be compared or shown
        /// without any Revit object.
        /// </summary>
        public static DependencyProperty ViewSheetIdProperty = DependencyProperty.Register("ViewSheetId", typeof(long), typeof(ViewSheetModel));
        /// <summary>
        /// The title is composed once in the constructor from the sheet number and name.
        /// </summary>
        public static DependencyProperty ViewSheetTitleProperty = DependencyProperty.Register("ViewSheetTitle", typeof(string), typeof(ViewSheetModel));
        public static DependencyProperty ViewsProperty = DependencyProperty.Register("Views", typeof(ObservableCollection<ViewModel>), typeof(ViewSheetModel));
        public static DependencyProperty IsSelectedProperty = DependencyProperty.Register("IsSelected", typeof(bool), typeof(ViewSheetModel));

        public static DependencyProperty IsExpandedProperty = DependencyProperty.Register("IsExpanded", typeof(bool), typeof(ViewSheetModel));

        public static readonly DependencyProperty NameProperty =
            DependencyProperty.Register("Name", typeof(string), typeof(ViewSheetModel));

        public static readonly DependencyProperty NumberProperty =
            DependencyProperty.Register("Number", typeof(string), typeof(ViewSheetModel));

        public static readonly DependencyProperty SheetSortProperty =
            DependencyProperty.Register("SheetSort", typeof(string), typeof(ViewSheetModel));

        public static readonly DependencyProperty SheetSubsortProperty =
            DependencyProperty.Register("SheetSubsort", typeof(string), typeof(ViewSheetModel));

        public static readonly DependencyProperty SheetSubsortGroupProperty =
            DependencyProperty.Register("SheetSubsortGroup", typeof(SheetSubsortGroup), typeof(ViewSheetModel));

        public static readonly DependencyProperty ViewPortsProperty =
            DependencyProperty.Register("ViewPorts", typeof(ObservableCollection<ViewPortModel>), typeof(ViewSheetModel));

        public ViewSheet ViewSheet
        {
            get
            {
                return (ViewSheet)GetValue(ViewSheetProperty);
            }

            set
            {
                SetValue(ViewSheetProperty, value);
            }
        }

        public long ViewSheetId
        {
            get
            {
                // The property is registered as long with no metadata, so an unset id reads as 0.
                return (long)Conversions.ToLong(GetValue(ViewSheetIdProperty));
            }

            set
            {
                SetValue(ViewSheetIdProperty, value);
            }
        }

        public string ViewSheetTitle
        {
            get
            {
                return (string)Conversions.ToString(GetValue(ViewSheetTitleProperty));
            }

            set
            {
                SetValue(ViewSheetTitleProperty, value);
            }
        }

        public ObservableCollection<ViewModel> Views
        {
            get
            {
                return (ObservableCollection<ViewModel>)GetValue(ViewsProperty);
            }

            set
            {
                SetValue(ViewsProperty, value);
            }
        }

        public bool IsSelected
        {
            get
            {
                return (bool)Conversions.ToBoolean(GetValue(IsSelectedProperty));
            }

            set
            {
                SetValue(IsSelectedProperty, value);
            }
        }

        public bool IsExpanded
        {
            get
            {
                return (bool)Conversions.ToBoolean(GetValue(IsExpandedProperty));
            }

            set
            {
                SetValue(IsExpandedProperty, value);
            }
        }

        public string Name
        {
            get
            {
                return (string)Conversions.ToString(GetValue(NameProperty));
            }

            set
            {
                SetValue(NameProperty, value);
            }
        }

        public string Number
        {
            get
            {
                return (string)Conversions.ToString(GetValue(NumberProperty));
            }

            set
            {
                SetValue(NumberProperty, value);
            }
        }

        public string SheetSort
        {
            get
            {
                return (string)Conversions.ToString(GetValue(SheetSortProperty));
            }

            set
            {
                SetValue(SheetSortProperty, value);
            }
        }

        public string SheetSubsort
        {
            get
            {
                return (string)Conversions.ToString(GetValue(SheetSubsortProperty));
            }

            set
            {
                SetValue(SheetSubsortProperty, value);
            }
        }

        public SheetSubsortGroup SheetSubsortGroup
        {
            get
            {
                return (SheetSubsortGroup)GetValue(SheetSubsortGroupProperty);
            }

            set
            {
                SetValue(SheetSubsortGroupProperty, value);
            }
        }

        public ObservableCollection<ViewPortModel> ViewPorts
        {
            get
            {
                return (ObservableCollection<ViewPortModel>)GetValue(ViewPortsProperty);
            }

            set
            {
                SetValue(ViewPortsProperty, value);
            }
        }

        /// <summary>
        /// Logs the method name at debug level, then sets IsSelected on each view of this sheet to
        /// sel. For example, sel = false clears every view's selection.
        /// </summary>
        public void SelAllSets(bool sel)
        {
            Logger.LogDebug($"{GetType().Name}.{MethodBase.GetCurrentMethod().Name}");
            RecursiveSelAllSets(this, sel);
        }

        /// <summary>
        /// Walks only the direct Views of vsm, one level deep. Both constructors create Views, so
        /// the loop always has a collection to walk.
        /// </summary>
        private void RecursiveSelAllSets(ViewSheetModel vsm, bool sel)
        {
            Logger.LogDebug($"{GetType().Name}.{MethodBase.GetCurrentMethod().Name}");
            foreach (var view in vsm.Views)
                view.IsSelected = sel;
        }

        /// <summary>
        /// Placeholder entry: ViewSheet is null and ViewSheetId reads 0. The strings are set to
        /// empty rather than left unset, so readers get text.
        /// </summary>
        public ViewSheetModel()
        {
            Views = new ObservableCollection<ViewModel>();
            ViewSheetTitle = "";
            Name = "";
            Number = "";
            SheetSort = "";
            SheetSubsort = "";
        }

        /// <summary>
        /// The string properties are reset first, so Name, Number, SheetSort and SheetSubsort stay
        /// empty; only the title carries sheet data.
        /// </summary>
        public ViewSheetModel(ViewSheet vs)
        {
            ViewSheetTitle = "";
            Name = "";
            Number = "";
            SheetSort = "";
            SheetSubsort = "";
            ViewSheet = vs;
            // ElementId.Value is the id as a 64-bit integer, matching the long type of the
            // property.
            ViewSheetId = vs.Id.Value;
            // Only drawing sheets get the number prefix. For example, number "A101" and name
            // "Ground Floor" give "A101 - Ground Floor"; any other ViewType shows just the name.
            if (vs.ViewType == ViewType.DrawingSheet)
            {
                ViewSheetTitle = vs.SheetNumber + " - " + vs.Name;
            }
            else
            {
                ViewSheetTitle = vs.Name;
            }

            // Both lists start empty here.
            Views = new ObservableCollection<ViewModel>();
            ViewPorts = new ObservableCollection<ViewPortModel>();
        }
    }
}
