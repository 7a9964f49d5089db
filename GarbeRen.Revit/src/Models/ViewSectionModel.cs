/*
 * Pairs a section view with one element in the Viewers category whose name equals the view's name,
 * exposing both for binding. The search runs once in the constructor.
 */
using System.Windows;
using Autodesk.Revit.DB;
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;
namespace GarbeRen.Revit.Models
{
    public class ViewSectionModel : DependencyObject
    {
        public static DependencyProperty ViewProperty = DependencyProperty.Register("View", typeof(View), typeof(ViewSectionModel));

        public static DependencyProperty ViewerProperty = DependencyProperty.Register("Viewer", typeof(Element), typeof(ViewSectionModel));
        public static DependencyProperty MarkerProperty = DependencyProperty.Register("Marker", typeof(XYZ), typeof(ViewSectionModel));

        public View View
        {
            get => (View)GetValue(ViewProperty);
            set => SetValue(ViewProperty, value);
        }

        public Element Viewer
        {
            get => (Element)GetValue(ViewerProperty);
            set => SetValue(ViewerProperty, value);
        }

        public XYZ Marker
        {
            get => (XYZ)GetValue(MarkerProperty);
            set => SetValue(MarkerProperty, value);
        }

        public ViewSectionModel(ViewSection vs)
        {
            View = vs;
            // The category filter narrows the view's dependent elements to Viewers only, so other
            // dependents are never compared by name.
            var filter = new ElementCategoryFilter(BuiltInCategory.OST_Viewers);

            foreach (var depId in vs.GetDependentElements(filter))
            {
                var depElem = vs.Document.GetElement(depId);
                // The `?? ""` makes a null name compare equal to an empty one. The loop keeps the
                // first match and stops; when nothing matches, Viewer stays null.
                if ((depElem.Name ?? "") == (vs.Name ?? ""))
                {
                    Viewer = depElem;
                    break;
                }
            }
        }
    }
}
