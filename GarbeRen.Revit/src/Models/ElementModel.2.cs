/*
 * Bindable snapshot of a Revit element: the constructor copies the element, its numeric id and its
 * name into WPF dependency properties, while the parameterless constructor leaves them all unset
 * for callers to fill.
 */
using Autodesk.Revit.DB;
using Microsoft.VisualBasic.CompilerServices;
using System.Windows;

namespace GarbeRen.Revit.Models
{
    public class ElementModel : DependencyObject
    {
        public static readonly DependencyProperty ElementProperty = DependencyProperty.Register("Element", typeof(Element), typeof(ElementModel));
        public static readonly DependencyProperty ElementIdProperty = DependencyProperty.Register("ElementId", typeof(long), typeof(ElementModel));
        public static readonly DependencyProperty ElementNameProperty = DependencyProperty.Register("Name", typeof(string), typeof(ElementModel));

        public Element Element
        {
            get
            {
                return (Element)GetValue(ElementProperty);
            }
            set
            {
                SetValue(ElementProperty, value);
            }
        }

        public long ElementId
        {
            get
            {
                return Conversions.ToLong(GetValue(ElementIdProperty));
            }
            set
            {
                SetValue(ElementIdProperty, value);
            }
        }

        public string ElementName
        {
            get
            {
                return Conversions.ToString(GetValue(ElementNameProperty));
            }
            set
            {
                SetValue(ElementNameProperty, value);
            }
        }

        /// <summary>
        /// e must be non-null. The id and name are copied once, so a later rename of the element
        /// does not show here until a new model is built.
        /// </summary>
        public ElementModel(Element e)
        {
            Element = e;
            ElementId = e.Id.Value;
            ElementName = e.Name;
        }

        /// <summary>
        /// Leaves Element null and ElementId at 0, the long default of its dependency property.
        /// </summary>
        public ElementModel()
        {
        }
    }
}
