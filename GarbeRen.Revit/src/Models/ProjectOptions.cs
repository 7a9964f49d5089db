/*
 * Keeps two observable lists of options, one of ObjectOpt and one of PropertyOpt, as WPF
 * dependency properties so bindings can track them. The constructor gives each list an empty
 * collection. Children joins whatever two collections are current into one CompositeCollection, so
 * a single tree or list control can show both kinds of option as one sequence, ObjectOpt items
 * first.
 */
using System.Collections;
using System.Collections.ObjectModel;
using System.Windows;
using System.Windows.Data;

using Autodesk.Revit.DB;

namespace GarbeRen.Revit.Models
{
    public class ProjectOptions : DependencyObject
    {
        // Register dependency properties

        public static DependencyProperty ObjectOptionsProperty = DependencyProperty.Register("ObjectOptions", typeof(ObservableCollection<ObjectOpt>), typeof(ProjectOptions));

        public static DependencyProperty PropertyOptionsProperty = DependencyProperty.Register("PropertyOptions", typeof(ObservableCollection<PropertyOpt>), typeof(ProjectOptions));        

        // Properties

        public ObservableCollection<ObjectOpt> ObjectOptions
        {
            get => (ObservableCollection<ObjectOpt>)GetValue(ObjectOptionsProperty);
            set => SetValue(ObjectOptionsProperty, value);
        }

        public ObservableCollection<PropertyOpt> PropertyOptions
        {
            get => (ObservableCollection<PropertyOpt>)GetValue(PropertyOptionsProperty);
            set => SetValue(PropertyOptionsProperty, value);
        }

        /// <summary>
        /// A new CompositeCollection is built on every read. Items added to or removed from the
        /// existing collections appear through the CollectionContainers, but a collection assigned
        /// later is only seen by bindings that read Children again.
        /// </summary>
        public IList Children        {
            get
            {
                CollectionContainer ObjectContainer = new CollectionContainer
                {
                    Collection = ObjectOptions
                };
                CollectionContainer PropertyContainer = new CollectionContainer
                {
                    Collection = PropertyOptions
                };

                CompositeCollection MainCollection = new CompositeCollection
                {
                    ObjectContainer,
                    PropertyContainer
                };

                return MainCollection;
            }
        }

        public ProjectOptions()
        {
            ObjectOptions = new ObservableCollection<ObjectOpt>();
            PropertyOptions = new ObservableCollection<PropertyOpt>();
        }
    }
}
