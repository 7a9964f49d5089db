/*
 * Pick filter that admits only DetailLine elements, tested by runtime type, and refuses every
 * reference.
 */
using Autodesk.Revit.DB;
using Autodesk.Revit.UI.Selection;
using Microsoft.VisualBasic.CompilerServices;

namespace GarbeRen.Revit;

public class SelDetailLineFilter : ISelectionFilter
{
    public SelDetailLineFilter()
    {
    }

    public bool AllowElement(Element element)
    {
        if (element is DetailLine)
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
