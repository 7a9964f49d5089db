/*
 * Wraps a Revit Viewport as a WPF dependency object so that a UI can bind to its display name, its
 * sheet id and three tree-state flags. The constructor fills every property once from the
 * viewport. Nothing in this class watches the model afterwards, so the values keep what they were
 * at construction. The boolean getters go through the Visual Basic Conversions helpers, and
 * because the properties are registered without metadata, an unset flag reads as false.
 */
using System.Windows;
using Autodesk.Revit.DB;
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;
namespace GarbeRen.Revit.Models
{
    public class ViewPortModel : DependencyObject
    {
        public static DependencyProperty ViewPortProperty = DependencyProperty.Register("ViewPort", typeof(Viewport), typeof(ViewPortModel));

        public static readonly DependencyProperty NameProperty =
            DependencyProperty.Register("Name", typeof(string), typeof(ViewPortModel));

        public static readonly DependencyProperty SheetIdProperty =
            DependencyProperty.Register("SheetId", typeof(ElementId), typeof(ViewPortModel));

        /// <summary>
        /// These flags are registered without a default value, so each starts false until set; the
        /// constructor explicitly turns IsExpanded and IsMatchedSearch on.
        /// </summary>
        public static DependencyProperty IsExpandedProperty = DependencyProperty.Register("IsExpanded", typeof(bool), typeof(ViewPortModel));
        public static DependencyProperty IsMatchedSearchProperty = DependencyProperty.Register("IsMatchedSearch", typeof(bool), typeof(ViewPortModel));
        public static DependencyProperty IsSelectedProperty = DependencyProperty.Register("IsSelected", typeof(bool), typeof(ViewPortModel));

        public Viewport ViewPort
        {
            get
            {
                return (Viewport)GetValue(ViewPortProperty);
            }

            set
            {
                SetValue(ViewPortProperty, value);
            }
        }

        public string Name
        {
            get
            {
                return (string)Conversions.ToString(GetValue(NameProperty));
            }

            set
            {
                SetValue(NameProperty, value);
            }
        }

        public ElementId SheetId
        {
            get
            {
                return (ElementId)GetValue(SheetIdProperty);
            }

            set
            {
                SetValue(SheetIdProperty, value);
            }
        }

        public bool IsExpanded
        {
            get
            {
                return (bool)Conversions.ToBoolean(GetValue(IsExpandedProperty));
            }

            set
            {
                SetValue(IsExpandedProperty, value);
            }
        }

        public bool IsMatchedSearch
        {
            get
            {
                return (bool)Conversions.ToBoolean(GetValue(IsMatchedSearchProperty));
            }

            set
            {
                SetValue(IsMatchedSearchProperty, value);
            }
        }

        public bool IsSelected
        {
            get
            {
                return (bool)Conversions.ToBoolean(GetValue(IsSelectedProperty));
            }

            set
            {
                SetValue(IsSelectedProperty, value);
            }
        }

        public ViewPortModel(Viewport vp)
        {
            ViewPort = vp;
            // Name starts as the viewport element's own name and is replaced just below when a
            // "View Name" parameter exists.
            Name = vp.Name;
            // LookupParameter matches by parameter name as text and returns null when no parameter
            // has that name, in which case Name keeps vp.Name.
            var paramViewNameTwo = vp.LookupParameter("View Name");
            if (paramViewNameTwo is object)
                Name = paramViewNameTwo.AsValueString();
            // Keeping the sheet id lets callers relate the viewport to its sheet without fetching
            // the element again.
            SheetId = vp.SheetId;
            // New items start expanded and counted as matching, so before any search is applied
            // every viewport is treated as a hit.
            IsExpanded = true;
            IsMatchedSearch = true;
        }
    }
}
