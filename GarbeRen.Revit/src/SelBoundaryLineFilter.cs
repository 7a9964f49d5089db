/*
 * Revit pick filter that admits only DetailLine and ModelLine elements, tested by runtime type.
 * AllowReference returns false, so no reference such as a face or edge can be picked.
 */
using Autodesk.Revit.DB;
using Autodesk.Revit.UI.Selection;
using Microsoft.VisualBasic.CompilerServices;

namespace GarbeRen.Revit;

public class SelBoundaryLineFilter : ISelectionFilter
{
    public SelBoundaryLineFilter()
    {
    }

    public bool AllowElement(Element element)
    {
        if (element is DetailLine)
        {
            return true;
        }
        else if (element is ModelLine)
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
