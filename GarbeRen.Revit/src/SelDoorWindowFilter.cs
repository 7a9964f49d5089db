/*
 * Pick filter that admits elements in the Doors or Windows built-in categories, found by casting
 * the category id to BuiltInCategory; references are refused.
 */
using Autodesk.Revit.DB;
using Autodesk.Revit.UI.Selection;
using Microsoft.VisualBasic.CompilerServices;

namespace GarbeRen.Revit;

public class SelDoorWindowFilter : ISelectionFilter
{
    public SelDoorWindowFilter()
    {
    }

    public bool AllowElement(Element element)
    {
        // An element with a null Category throws NullReferenceException on the next line instead
        // of being refused.
        Category cat = element.Category;
        BuiltInCategory bic = (BuiltInCategory)cat.Id.Value;
        if (bic == global::Autodesk.Revit.DB.BuiltInCategory.OST_Doors || bic == global::Autodesk.Revit.DB.BuiltInCategory.OST_Windows)
        {
            return true;
        }
        else
        {
            return false;
        }
    }

    public bool AllowReference(Reference refer, XYZ point)
    {
        return false;
    }
}
