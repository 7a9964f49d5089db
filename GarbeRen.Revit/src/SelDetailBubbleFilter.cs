using Autodesk.Revit.DB;
using Autodesk.Revit.UI.Selection;
using Microsoft.VisualBasic.CompilerServices;
using Newtonsoft.Json;

namespace GarbeRen.Revit;

public class SelDetailBubbleFilter : ISelectionFilter
{
    public SelDetailBubbleFilter() { }

    public bool AllowElement(Element elem)
    {
        Category cat = elem.Category;
        BuiltInCategory bic = (BuiltInCategory)cat.Id.Value;
        // Both tests must hold: a generic annotation whose name is exactly
        // "DetailBubble(GarbeRen)", compared case-sensitively; other generic annotations are
        // refused.
        if (elem.Name == "DetailBubble(GarbeRen)" && bic == global::Autodesk.Revit.DB.BuiltInCategory.OST_GenericAnnotation)
        {
            return true;
        }
        else
        {
            return false;
        }
    }

    public bool AllowReference(Reference reference, XYZ position)
    {
        return false;
    }
}
