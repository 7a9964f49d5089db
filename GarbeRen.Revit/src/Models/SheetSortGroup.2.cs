/*
 * Top node of a sheet tree whose children are SheetSubsortGroup items, each holding ViewSheetModel
 * sheets. Its values are WPF dependency properties, so a bound tree view sees changes to name,
 * expansion, check and selection state. SelAllSets pushes a selection flag down through every
 * subsort to each sheet, and the group's own IsSelected is not changed by it.
 */
using System.Collections.ObjectModel;
using System.Windows;

namespace GarbeRen.Revit.Models
{
    public class SheetSortGroup : DependencyObject
    {
        /// <summary>
        /// None of these registrations supplies metadata, so until the constructor runs each
        /// property holds its type's default: null for the name and the collection, false for the
        /// bools.
        /// </summary>
        public static DependencyProperty NameProperty = DependencyProperty.Register("Name", typeof(string), typeof(SheetSortGroup));

        public static DependencyProperty SheetSubsortsProperty = DependencyProperty.Register("SheetSubsorts", typeof(ObservableCollection<SheetSubsortGroup>), typeof(SheetSortGroup));


        public static DependencyProperty IsExpandedProperty = DependencyProperty.Register("IsExpanded", typeof(bool), typeof(SheetSortGroup));

        /// <summary>
        /// Nullable so a bound check box can show a third, mixed state.
        /// </summary>
        public static DependencyProperty IsCheckedProperty = DependencyProperty.Register("IsChecked", typeof(bool?), typeof(SheetSortGroup));

        public static DependencyProperty IsSelectedProperty = DependencyProperty.Register("IsSelected", typeof(bool), typeof(SheetSortGroup));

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
        /// Replacing the collection through this setter raises a property change, while adds and
        /// removes are reported by the ObservableCollection itself.
        /// </summary>
        public ObservableCollection<SheetSubsortGroup> SheetSubsorts
        {
            get
            {
                return (ObservableCollection<SheetSubsortGroup>)GetValue(SheetSubsortsProperty);
            }
            set
            {
                SetValue(SheetSubsortsProperty, value);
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
            Logger.LogDebug($"{nameof(SheetSortGroup)}.{nameof(CheckAllSheets)}");
            foreach (var subsort in SheetSubsorts)
            {

            }
        }

        public void SelAllSets(bool sel)
        {
            Logger.LogDebug($"{nameof(SheetSortGroup)}.{nameof(SelAllSets)}");

            RecursiveSelAllSets(sel);
        }

        void RecursiveSelAllSets(bool sel)
        {
            Logger.LogDebug($"{nameof(SheetSortGroup)}.{nameof(RecursiveSelAllSets)}");

            // Each subsort gets the flag first and then repeats the same step over its own sheets,
            // so one call reaches two levels down.
            foreach (SheetSubsortGroup subsort in SheetSubsorts)
            {
                subsort.IsSelected = sel;
                subsort.SelAllSets(sel);
            }
        }

        public SheetSortGroup(string _name)
        {

            Name = _name;
            // Each group gets its own empty collection, so the loops in SelAllSets run zero times
            // on a fresh group instead of meeting null.
            SheetSubsorts = [];
            IsExpanded = true;
            IsChecked = false;
        }
    }
}
