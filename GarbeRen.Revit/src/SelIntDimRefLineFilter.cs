/*
 * Pick filter that admits DetailLine and DetailNurbSpline elements by runtime type and refuses
 * references. Any other element, model lines included, is rejected.
 */
using Autodesk.Revit.DB;
using Autodesk.Revit.UI.Selection;
using Microsoft.VisualBasic.CompilerServices;

namespace GarbeRen.Revit;

public class SelIntDimRefLineFilter : ISelectionFilter
{
    public SelIntDimRefLineFilter()
    {
    }

    public bool AllowElement(Element element)
    {
        if (element is DetailLine)
        {
            return true;
        }
        else if (element is DetailNurbSpline)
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
