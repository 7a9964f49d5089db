/*
 * Pick filter that admits only elements in the OST_CLines built-in category, found by casting the
 * category id to BuiltInCategory; references are refused.
 */
using Autodesk.Revit.DB;
using Autodesk.Revit.UI.Selection;
using Microsoft.VisualBasic.CompilerServices;

namespace GarbeRen.Revit;

public class SelReferencePlaneFilter : ISelectionFilter
{
    public SelReferencePlaneFilter()
    {
    }

    public bool AllowElement(Element element)
    {
        // A null Category makes the next line throw rather than return false.
        Category cat = element.Category;
        BuiltInCategory bic = (BuiltInCategory)cat.Id.Value;
        if (bic == global::Autodesk.Revit.DB.BuiltInCategory.OST_CLines)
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
