/*
 * Groups object options and property options into one model whose Children property merges both
 * lists for display. The constructor fills both dependency properties with empty collections, so
 * Children never wraps a null list unless a caller later assigns one.
 */
using System.Collections.ObjectModel;
using System.Windows;
using System.Windows.Data;
using Autodesk.Revit.DB;

namespace GarbeRen.Revit.Models
{
    /// <summary>
    ///  Represents the project options model, including object and property options.
    /// </summary>
    public class ProjectOptions : DependencyObject
    {
        public static DependencyProperty ObjectOptionsProperty = DependencyProperty.Register("ObjectOptions", typeof(ObservableCollection<ObjectOpt>), typeof(ProjectOptions));
        public ObservableCollection<ObjectOpt> ObjectOptions
        {
            get => (ObservableCollection<ObjectOpt>)GetValue(ObjectOptionsProperty);
            set => SetValue(ObjectOptionsProperty, value);
        }

        public static DependencyProperty PropertyOptionsProperty = DependencyProperty.Register("PropertyOptions", typeof(ObservableCollection<PropertyOpt>), typeof(ProjectOptions));
        public ObservableCollection<PropertyOpt> PropertyOptions
        {
            get => (ObservableCollection<PropertyOpt>)GetValue(PropertyOptionsProperty);
            set => SetValue(PropertyOptionsProperty, value);
        }

        /// <summary>
        /// Builds a new CompositeCollection on every read, with ObjectOptions items first and
        /// PropertyOptions items after. The CollectionContainers follow later adds and removes in
        /// both collections, but a result already handed out keeps pointing at the old collections
        /// if either property is reassigned.
        /// </summary>
        public System.Collections.IList Children
        {
            get
            {
                var cc1 = new CollectionContainer();
                cc1.Collection = ObjectOptions;
                var cc2 = new CollectionContainer();
                cc2.Collection = PropertyOptions;
                var cc3 = new CompositeCollection();
                cc3.Add(cc1);
                cc3.Add(cc2);
                return cc3;
            }
        }

        public ProjectOptions()
        {
            ObjectOptions = new ObservableCollection<ObjectOpt>();
            PropertyOptions = new ObservableCollection<PropertyOpt>();
        }
    }
}
