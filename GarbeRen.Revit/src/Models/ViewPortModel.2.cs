/*
 * Wraps a Revit Viewport as a WPF dependency object, so its display name, owning sheet and
 * tree-item state can be bound and raise change notifications. The constructor fills every
 * property from the viewport except IsSelected, which keeps the registered default of false. The
 * name is resolved in two steps: the element name is taken first, then replaced by the displayed
 * value of a parameter named "View Name" when the viewport has one.
 */
using System.Windows;
using Autodesk.Revit.DB;

namespace GarbeRen.Revit.Models
{
    public class ViewPortModel : DependencyObject
    {

        public static DependencyProperty ViewPortProperty = DependencyProperty.Register("ViewPort", typeof(Viewport), typeof(ViewPortModel));
        public Viewport ViewPort
        {
            get { return (Viewport)GetValue(ViewPortProperty); }
            set { SetValue(ViewPortProperty, value); }
        }

        public static readonly DependencyProperty NameProperty = DependencyProperty.Register("Name", typeof(string), typeof(ViewPortModel));
        public string Name
        {
            get { return (string)GetValue(NameProperty); }
            set { SetValue(NameProperty, value); }
        }

        public static readonly DependencyProperty SheetIdProperty = DependencyProperty.Register("SheetId", typeof(ElementId), typeof(ViewPortModel));
        public ElementId SheetId
        {
            get { return (ElementId)GetValue(SheetIdProperty); }
            set { SetValue(SheetIdProperty, value); }
        }

        public static DependencyProperty IsExpandedProperty = DependencyProperty.Register("IsExpanded", typeof(bool), typeof(ViewPortModel));
        public bool IsExpanded
        {
            get { return (bool)GetValue(IsExpandedProperty); }
            set { SetValue(IsExpandedProperty, value); }
        }

        public static DependencyProperty IsMatchedSearchProperty = DependencyProperty.Register("IsMatchedSearch", typeof(bool), typeof(ViewPortModel));
        public bool IsMatchedSearch
        {
            get { return (bool)GetValue(IsMatchedSearchProperty); }
            set { SetValue(IsMatchedSearchProperty, value); }
        }

        public static DependencyProperty IsSelectedProperty = DependencyProperty.Register("IsSelected", typeof(bool), typeof(ViewPortModel));
        public bool IsSelected
        {
            get { return (bool)GetValue(IsSelectedProperty); }
            set { SetValue(IsSelectedProperty, value); }
        }


        public ViewPortModel(Viewport vp)
        {
            ViewPort = vp;
            // The element name is the fallback, so Name is filled even when the lookup below finds
            // nothing.
            Name = vp.Name;

            Parameter p = vp.LookupParameter("View Name");
            // LookupParameter returns null when no parameter has that name; only then does the
            // element name stay.
            if (p != null) Name = p.AsValueString();

            SheetId = vp.SheetId;
            // Both flags start true. Left unset, they would read false, the default for a bool
            // dependency property registered without metadata.
            IsExpanded = true;
            IsMatchedSearch = true;
        }

    }
}
