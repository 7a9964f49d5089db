/*
 * Holds the header, content element and selected flag for one tab in the review and submit tab
 * row. Each setter stores the value and then raises a change notice through the inherited
 * RaisePropertyChanged. ReviewSubmitTabViewModel sets IsSelected when its selected tab changes and
 * expects Content to be a ReviewTabContent.
 */
using GarbeRen.Revit.Helpers;
using System.Windows;

namespace GarbeRen.Revit.ViewModels
{
    /// <summary>
    /// This class is for the review and submit tab view models
    /// </summary>
    public class TabViewModel : ObjectBase
    {
        private string _header;

        private UIElement _content;

        private bool _isSelected;

        public string Header
        {
            get
            {
                return _header;
            }

            set
            {
                _header = value;
                RaisePropertyChanged("Header");
            }
        }

        public UIElement Content
        {
            get
            {
                return _content;
            }

            set
            {
                // The notice is raised even when the new value equals the old one.
                _content = value;
                RaisePropertyChanged("Content");
            }
        }

        public bool IsSelected
        {
            get
            {
                return _isSelected;
            }

            // ReviewSubmitTabViewModel sets this for every tab on each selection change, so no two
            // tabs are left selected.
            set
            {
                _isSelected = value;
                RaisePropertyChanged("IsSelected");
            }
        }
    }
}
