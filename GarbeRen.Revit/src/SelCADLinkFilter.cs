/*
 * Pick filter that admits an element only when its category name matches the Like pattern "*.dwg";
 * references are refused.
 */
using Autodesk.Revit.DB;
using Autodesk.Revit.UI.Selection;
using Microsoft.VisualBasic.CompilerServices;

namespace GarbeRen.Revit;

public class SelCADLinkFilter : ISelectionFilter
{
    public SelCADLinkFilter()
    {
    }

    public bool AllowElement(Element element)
    {
        Category cat = element.Category;
        BuiltInCategory bic = (BuiltInCategory)cat.Id.Value;
        // Binary comparison is case-sensitive, so a name ending in ".DWG" does not match.
        if (LikeOperator.LikeString(cat.Name, "*.dwg", global::Microsoft.VisualBasic.CompareMethod.Binary))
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
