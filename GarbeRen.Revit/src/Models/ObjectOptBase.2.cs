/*
 * Base for option objects that hold one Revit Element in Elem and a collection of Elements in
 * Elems, both as WPF dependency properties that derived classes such as ObjectOpt inherit. Neither
 * property has metadata or a change callback, so values are returned exactly as set.
 */
using System.Collections.ObjectModel;
using Autodesk.Revit.DB;
using System.Windows;

namespace GarbeRen.Revit.Models
{
    public class ObjectOptBase : DependencyObject
    {
        #region Dependency Properties

        /// <summary>
        /// Element Dependency Property
        /// </summary>
        public static readonly DependencyProperty ElemProperty =
            DependencyProperty.Register("Elem", typeof(Element), typeof(ObjectOptBase));

        /// <summary>
        /// Elems Dependency Property
        /// </summary>
        public static readonly DependencyProperty ElemsProperty =
            DependencyProperty.Register("Elems", typeof(ObservableCollection<Element>), typeof(ObjectOptBase));
        #endregion
        
        #region Properties
        public Element Elem
        {
            get
            {
                return (Element)GetValue(ElemProperty);
            }

            set
            {
                SetValue(ElemProperty, value);
            }
        }

        /// <summary>
        /// Elems Property - get or sets Elems Dependency Property value
        /// </summary>
        public ObservableCollection<Element> Elems
        {
            get
            {
                return (ObservableCollection<Element>)GetValue(ElemsProperty);
            }

            set
            {
                SetValue(ElemsProperty, value);
            }
        }

        #endregion

        /// <summary>
        /// Gives every instance its own empty Elems collection. The registered default is null, and
        /// a collection set as the metadata default would be one instance shared by all objects.
        /// Elem is left null.
        /// </summary>
        public ObjectOptBase()
        {
            Elems = new ObservableCollection<Element>();
        }
    }
}
