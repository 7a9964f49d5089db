/*
 * Data context for one review tab, pairing the unit tab it summarises with the options picked
 * there. ReviewSubmitTabViewModel fills SelectedOptions by replacing the whole collection with the
 * OptSel entries marked selected in the unit tab's option groups.
 */
using GarbeRen.Common.Models;
using System.Collections.ObjectModel;
using System.Windows;

namespace GarbeRen.Revit.ViewModels
{
    /// <summary>
    /// This class is the datasource for the unit tab fields
    /// </summary>
    public class ReviewTabViewModel : DependencyObject
    {
        /// <summary>
        /// No default value is registered, so this stays null until set. The review-and-submit code
        /// reads SelOptsControl through it.
        /// </summary>
        public static readonly DependencyProperty UnitTabViewModelDataProperty = DependencyProperty.Register("UnitTabViewModelData", typeof(UnitTabViewModel), typeof(ReviewTabViewModel));

        /// <summary>
        /// Also null until first assigned. It is replaced as a whole, not cleared, each time the
        /// selection is rebuilt.
        /// </summary>
        public static readonly DependencyProperty SelectedOptionsProperty = DependencyProperty.Register("SelectedOptions", typeof(ObservableCollection<OptSel>), typeof(ReviewTabViewModel));

        public UnitTabViewModel UnitTabViewModelData
        {
            get
            {
                return (UnitTabViewModel)(object)GetValue(UnitTabViewModelDataProperty);
            }

            set
            {
                SetValue(UnitTabViewModelDataProperty, value);
            }
        }

        public ObservableCollection<OptSel> SelectedOptions
        {
            get
            {
                return (ObservableCollection<OptSel>)GetValue(SelectedOptionsProperty);
            }

            set
            {
                SetValue(SelectedOptionsProperty, value);
            }
        }
    }
}
