/*
 * Middle node of the sheet tree, grouping ViewSheetModel sheets under one name inside a
 * SheetSortGroup. Name, sheets, expansion, check and selection live in WPF dependency properties
 * for binding. SelAllSets sets IsSelected on every sheet and then calls each sheet's own
 * SelAllSets, so the flag keeps travelling below this level.
 */
using Autodesk.Revit.DB;
using System.Collections.ObjectModel;
using System.Windows;

namespace GarbeRen.Revit.Models
{
    public class SheetSubsortGroup : DependencyObject
    {

        /// <summary>
        /// These are registered against SheetSubsortGroup, so they are separate properties from the
        /// same-named ones on SheetSortGroup.
        /// </summary>
        public static DependencyProperty NameProperty = DependencyProperty.Register("Name", typeof(string), typeof(SheetSubsortGroup));

        public static DependencyProperty SheetsProperty = DependencyProperty.Register("Sheets", typeof(ObservableCollection<ViewSheetModel>), typeof(SheetSubsortGroup));


        public static DependencyProperty IsExpandedProperty = DependencyProperty.Register("IsExpanded", typeof(bool), typeof(SheetSubsortGroup));

        /// <summary>
        /// Nullable to allow an indeterminate check box state in the bound view.
        /// </summary>
        public static DependencyProperty IsCheckedProperty = DependencyProperty.Register("IsChecked", typeof(bool?), typeof(SheetSubsortGroup));

        public static DependencyProperty IsSelectedProperty = DependencyProperty.Register("IsSelected", typeof(bool), typeof(SheetSubsortGroup));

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

        /// <summary>
        /// Swapping the whole collection notifies bindings, and RecursiveSelAllSets walks whichever
        /// collection is current when it is called.
        /// </summary>
        public ObservableCollection<ViewSheetModel> Sheets
        {
            get
            {
                return (ObservableCollection<ViewSheetModel>)GetValue(SheetsProperty);
            }
            set
            {
                SetValue(SheetsProperty, value);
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

        public void CheckAllSheets(bool @checked)
        {
            Logger.LogDebug($"{nameof(SheetSubsortGroup)}.{nameof(CheckAllSheets)}");
            foreach (var sheet in Sheets)
            {

            }
        }

        public void SelAllSets(bool sel)
        {
            Logger.LogDebug($"{nameof(SheetSubsortGroup)}.{nameof(SelAllSets)}");

            RecursiveSelAllSets(sel);
        }

        void RecursiveSelAllSets(bool sel)
        {
            Logger.LogDebug($"{nameof(SheetSubsortGroup)}.{nameof(RecursiveSelAllSets)}");

            // The sheet's IsSelected is set before its own SelAllSets runs, so the sheet and
            // whatever it holds end up with the same flag.
            foreach (ViewSheetModel sheet in Sheets)
            {
                sheet.IsSelected = sel;
                sheet.SelAllSets(sel);
            }
        }

        public SheetSubsortGroup(string _name)
        {

            Name = _name;
            Sheets = [];
            // New subsorts start expanded and unchecked, and IsSelected stays at its type default
            // of false.
            IsExpanded = true;
            IsChecked = false;
        }
    }
}
