/*
 * Pick filter that accepts every element without any check and refuses every reference, so whole
 * elements of any kind can be picked.
 */
using Autodesk.Revit.DB;
using Autodesk.Revit.UI.Selection;
using Microsoft.VisualBasic.CompilerServices;

namespace GarbeRen.Revit;

public class SelObjectOptionFilter : ISelectionFilter
{
    public SelObjectOptionFilter()
    {
    }

    public bool AllowElement(Element element)
    {
        return true;
    }

    public bool AllowReference(Reference refer, XYZ point)
    {
        return false;
    }
}
