/*
 * Pairs a Revit section view with the viewer element that shows it as a marker in other views. The
 * constructor scans the view's dependent elements in the Viewers category and keeps the first one
 * whose name equals the view's name. If none matches, Viewer stays null. Marker is registered here
 * but never set by this code.
 */
using System.Windows;
using Autodesk.Revit.DB;

namespace GarbeRen.Revit.Models
{
    public class ViewSectionModel : DependencyObject
    {

        public View View
        {
            get { return (View)GetValue(ViewProperty); }
            set { SetValue(ViewProperty, value); }
        }

        public static DependencyProperty ViewProperty = DependencyProperty.Register("View", typeof(View), typeof(ViewSectionModel));

        public Element Viewer
        {
            get { return (Element)GetValue(ViewerProperty); }
            set { SetValue(ViewerProperty, value); }
        }

        public static DependencyProperty ViewerProperty = DependencyProperty.Register("Viewer", typeof(Element), typeof(ViewSectionModel));

        public XYZ Marker
        {
            get { return (XYZ)GetValue(MarkerProperty); }
            set { SetValue(MarkerProperty, value); }
        }

        public static DependencyProperty MarkerProperty = DependencyProperty.Register("Marker", typeof(XYZ), typeof(ViewSectionModel));


        public ViewSectionModel(ViewSection vs)
        {
            View = vs;

            // The category filter limits GetDependentElements to viewer elements, so the name test
            // below is never run against unrelated dependents.
            ElementCategoryFilter vf = new ElementCategoryFilter(BuiltInCategory.OST_Viewers);
            foreach (ElementId elid in vs.GetDependentElements(vf))
            {
                Element el = vs.Document.GetElement(elid);
                // Only the name links a viewer to its section. The break keeps the first match
                // when several viewers share that name.
                if (el.Name == vs.Name)
                {
                    Viewer = el;
                    break;
                }
            }
        }

    }
}
