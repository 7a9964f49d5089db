/*
 * Holds a named, bindable group of section-view models for a WPF tree. The constructor sets the
 * name, marks the group expanded and gives it an empty ObservableCollection. Views is therefore
 * never null after construction, and items added to it raise collection-change notifications to
 * bound controls.
 */
using System.Collections.ObjectModel;
using System.Windows;

namespace GarbeRen.Revit.Models
{
    public class ViewSectionGroup : DependencyObject
    {

        public string Name
        {
            get { return (string)GetValue(NameProperty); }
            set { SetValue(NameProperty, value); }
        }

        public static DependencyProperty NameProperty = DependencyProperty.Register("Name", typeof(string), typeof(ViewSectionGroup));

        public ObservableCollection<ViewSectionModel> Views
        {
            get { return (ObservableCollection<ViewSectionModel>)GetValue(ViewsProperty); }
            set { SetValue(ViewsProperty, value); }
        }

        public static DependencyProperty ViewsProperty = DependencyProperty.Register("Views", typeof(ObservableCollection<ViewSectionModel>), typeof(ViewSectionGroup));

        public bool IsExpanded
        {
            get { return (bool)GetValue(IsExpandedProperty); }
            set { SetValue(IsExpandedProperty, value); }
        }

        public static DependencyProperty IsExpandedProperty = DependencyProperty.Register("IsExpanded", typeof(bool), typeof(ViewSectionGroup));

        public ViewSectionGroup(string _name)
        {
            Name = _name;
            IsExpanded = true;
            // If Views is replaced later, the change goes through SetValue, so bindings pick up
            // the new collection. Handlers attached to the old collection stay on the old
            // collection.
            Views = new ObservableCollection<ViewSectionModel>();
        }

    }
}
