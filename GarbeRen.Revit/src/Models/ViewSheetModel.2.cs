/*
 * Holds a Revit sheet as a bindable tree node: the sheet, its id value, a display title, child
 * view and viewport collections, selection and expansion flags, and sort strings. Both
 * constructors set Name, Number, SheetSort and SheetSubsort to empty strings, and neither copies
 * those values from the sheet. The parameterless constructor leaves ViewSheet null, ViewSheetId 0
 * and ViewPorts null. SelAllSets pushes one selection value down to every entry in Views.
 */
using System.Collections.ObjectModel;
using System.Windows;
using Autodesk.Revit.DB;

namespace GarbeRen.Revit.Models
{
    public class ViewSheetModel : DependencyObject
    {

        public ViewSheet ViewSheet
        {
            get { return (ViewSheet)GetValue(ViewSheetProperty); }
            set { SetValue(ViewSheetProperty, value); }
        }

        public static DependencyProperty ViewSheetProperty = DependencyProperty.Register("ViewSheet", typeof(ViewSheet), typeof(ViewSheetModel));

        /// <summary>
        /// Stores the id's numeric Value, not the ElementId, so it can be bound or compared as a
        /// plain long.
        /// </summary>
        public long ViewSheetId
        {
            get { return (long)GetValue(ViewSheetIdProperty); }
            set { SetValue(ViewSheetIdProperty, value); }
        }

        public static DependencyProperty ViewSheetIdProperty = DependencyProperty.Register("ViewSheetId", typeof(long), typeof(ViewSheetModel));

        public string ViewSheetTitle
        {
            get { return (string)GetValue(ViewSheetTitleProperty); }
            set { SetValue(ViewSheetTitleProperty, value); }
        }

        public static DependencyProperty ViewSheetTitleProperty = DependencyProperty.Register("ViewSheetTitle", typeof(string), typeof(ViewSheetModel));

        public ObservableCollection<ViewModel> Views
        {
            get { return (ObservableCollection<ViewModel>)GetValue(ViewsProperty); }
            set { SetValue(ViewsProperty, value); }
        }

        public static DependencyProperty ViewsProperty = DependencyProperty.Register("Views", typeof(ObservableCollection<ViewModel>), typeof(ViewSheetModel));

        public bool IsSelected
        {
            get { return (bool)GetValue(IsSelectedProperty); }
            set { SetValue(IsSelectedProperty, value); }
        }

        public static DependencyProperty IsSelectedProperty = DependencyProperty.Register("IsSelected", typeof(bool), typeof(ViewSheetModel));

        public bool IsExpanded
        {
            get { return (bool)GetValue(IsExpandedProperty); }
            set { SetValue(IsExpandedProperty, value); }
        }

        public static DependencyProperty IsExpandedProperty = DependencyProperty.Register("IsExpanded", typeof(bool), typeof(ViewSheetModel));



        public string Name
        {
            get { return (string)GetValue(NameProperty); }
            set { SetValue(NameProperty, value); }
        }

        public static readonly DependencyProperty NameProperty = DependencyProperty.Register("Name", typeof(string), typeof(ViewSheetModel));

        public string Number
        {
            get { return (string)GetValue(NumberProperty); }
            set { SetValue(NumberProperty, value); }
        }

        public static readonly DependencyProperty NumberProperty = DependencyProperty.Register("Number", typeof(string), typeof(ViewSheetModel));

        public string SheetSort
        {
            get { return (string)GetValue(SheetSortProperty); }
            set { SetValue(SheetSortProperty, value); }
        }

        public static readonly DependencyProperty SheetSortProperty = DependencyProperty.Register("SheetSort", typeof(string), typeof(ViewSheetModel));

        public string SheetSubsort
        {
            get { return (string)GetValue(SheetSubsortProperty); }
            set { SetValue(SheetSubsortProperty, value); }
        }

        public static readonly DependencyProperty SheetSubsortProperty = DependencyProperty.Register("SheetSubsort", typeof(string), typeof(ViewSheetModel));

        public SheetSubsortGroup SheetSubsortGroup
        {
            get { return (SheetSubsortGroup)GetValue(SheetSubsortGroupProperty); }
            set { SetValue(SheetSubsortGroupProperty, value); }
        }

        public static readonly DependencyProperty SheetSubsortGroupProperty = DependencyProperty.Register("SheetSubsortGroup", typeof(SheetSubsortGroup), typeof(ViewSheetModel));


        public ObservableCollection<ViewPortModel> ViewPorts
        {
            get { return (ObservableCollection<ViewPortModel>)GetValue(ViewPortsProperty); }
            set { SetValue(ViewPortsProperty, value); }
        }

        public static readonly DependencyProperty ViewPortsProperty = DependencyProperty.Register("ViewPorts", typeof(ObservableCollection<ViewPortModel>), typeof(ViewSheetModel));


        /// <summary>
        /// Logs entry, then applies sel to every ViewModel directly in Views. It throws if Views
        /// has been set to null.
        /// </summary>
        public void SelAllSets(bool sel)
        {
            Logger.LogDebug(string.Format("{0}.{1}", nameof(ViewSheetModel), nameof(SelAllSets)));
            RecursiveSelAllSets(this, sel);
        }

        /// <summary>
        /// Acts on the model passed in, which need not be this one. It visits only the direct
        /// members of vsm.Views and does not descend further.
        /// </summary>
        private void RecursiveSelAllSets(ViewSheetModel vsm, bool sel)
        {
            Logger.LogDebug(string.Format("{0}.{1}", nameof(ViewSheetModel), nameof(RecursiveSelAllSets)));
            foreach (ViewModel vm in vsm.Views)
            {
                vm.IsSelected = sel;
            }
        }


        /// <summary>
        /// With no sheet, ViewPorts stays null. A caller that adds viewports to this instance must
        /// assign a collection first.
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

        public ViewSheetModel(ViewSheet vs)
        {
            // The strings start empty rather than null, so bound text and string operations see
            // "".
            ViewSheetTitle = "";
            Name = "";
            Number = "";
            SheetSort = "";
            SheetSubsort = "";

            ViewSheet = vs;
            // The numeric Value is copied once; it does not follow the sheet later.
            ViewSheetId = vs.Id.Value;

            // Drawing sheets get "number - name". For example, number "A101" and name "Plan" give
            // "A101 - Plan". Any other view type shows only its name.
            if (vs.ViewType == ViewType.DrawingSheet) ViewSheetTitle = vs.SheetNumber + " - " + vs.Name;
            else
            {
                ViewSheetTitle = vs.Name;
            }

            // Both collections start empty here, unlike in the parameterless constructor, where
            // ViewPorts is left null.
            Views = new ObservableCollection<ViewModel>();
            ViewPorts = new ObservableCollection<ViewPortModel>();
        }

    }
}
