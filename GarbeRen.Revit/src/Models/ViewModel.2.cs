/*
 * Extends a view entry with a sheet name and a three-state check flag whose setter raises a
 * property-change notification only when the value differs, so reassigning the same value stays
 * silent.
 */
using System.ComponentModel;
using System.Runtime.CompilerServices;
using GarbeRen.Common.Models;

namespace GarbeRen.Revit.Models
{
    public class ViewModel : RevitModelBase, INotifyPropertyChanged
    {
        public string ViewSheetName { get; set; }


        private bool? isChecked;
        public bool? IsChecked
        {
            get => isChecked;
            set
            {
                if (value != isChecked)
                {
                    isChecked = value;
                    OnPropertyChanged(nameof(IsChecked));
                }
            }
        }
    }
}
