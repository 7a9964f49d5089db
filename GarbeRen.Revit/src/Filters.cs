/*
 * Defines Revit selection filters that limit interactive picking to one kind of element each:
 * doors with windows, text notes, scope boxes, the OST_CLines category, walls, Revit links,
 * DWG-named categories, detail bubbles, and several line types. Revit calls AllowElement for each
 * candidate during a pick. Every filter here returns false from AllowReference, so only whole
 * elements pass, never faces, edges or other sub-element references. Category-based filters cast
 * the category id value to BuiltInCategory and compare it. The line filters test the element's
 * runtime type instead, and SelObjectOptionFilter accepts any element.
 */
using Autodesk.Revit.DB;
using Autodesk.Revit.UI.Selection;
using System;

namespace GarbeRen.Revit {
    public class SelDoorWindowFilter : ISelectionFilter
    {
        public SelDoorWindowFilter() { }
        public bool AllowElement(Element element)
        {
            var cat = element.Category;
            // A built-in category's id value casts directly to BuiltInCategory; a user-defined
            // category gives a value outside the named members, which just fails every comparison
            // below.
            var id = (BuiltInCategory)cat.Id.Value;
            // Doors and windows are accepted together, so one multi-pick can mix both categories.
            if (id == BuiltInCategory.OST_Doors || id == BuiltInCategory.OST_Windows)
                return true;

            return false;
        }
        public bool AllowReference(Reference refer, XYZ point)
        {
            // Rejecting every reference keeps the filter element-only.
            return false;
        }
    }

    public class SelObjectOptionFilter : ISelectionFilter
    {
        public SelObjectOptionFilter() { }
        public bool AllowElement(Element element)
        {
            // Every element passes, so this filter only adds the element-only rule to a pick.
            return true;
        }

        public bool AllowReference(Reference refer, XYZ point)
        {
            return false;
        }
    }

    public class SelTextOptionFilter : ISelectionFilter
    {
        public SelTextOptionFilter() { }
        
        public bool AllowElement(Element element)
        {

            var cat = element.Category;
            var id = (BuiltInCategory)cat.Id.Value;
            if (id == BuiltInCategory.OST_TextNotes)
                return true;

            return false;
        }
        public bool AllowReference(Reference refer, XYZ point)
        {
            return false;
        }
    }
    public class SelScopeBoxFilter : ISelectionFilter
    {
        public SelScopeBoxFilter() { }

        public bool AllowElement(Element element)
        {

            var cat = element.Category;
            var id = (BuiltInCategory)cat.Id.Value;
            if (id == BuiltInCategory.OST_VolumeOfInterest)
                return true;

            return false;
        }
        public bool AllowReference(Reference refer, XYZ point)
        {
            return false;
        }
    }

    public class SelReferencePlaneFilter : ISelectionFilter
    {
        public SelReferencePlaneFilter() { }

        public bool AllowElement(Element element)
        {
            var cat = element.Category;
            var id = (BuiltInCategory)cat.Id.Value;
            if (id == BuiltInCategory.OST_CLines)
                return true;

            return false;
        }
        public bool AllowReference(Reference refer, XYZ point)
        {
            return false;
        }
    }

    public class SelDetailLineFilter : ISelectionFilter
    {
        public SelDetailLineFilter() { }

        public bool AllowElement(Element element)
        {
            // Tested by type rather than category, so only DetailLine instances pass; detail arcs,
            // detail splines and model lines fail the check.
            if (element is DetailLine)
                return true;

            return false;
        }

        public bool AllowReference(Reference refer, XYZ point)
        {

            return false;
        }
    }

    public class SelBoundaryLineFilter : ISelectionFilter
    {
        public SelBoundaryLineFilter() { }

        public bool AllowElement(Element element)
        {
            // Accepts straight detail lines and straight model lines alike; other curve shapes
            // fail both type tests.
            return element is DetailLine || element is ModelLine;
        }

        public bool AllowReference(Reference refer, XYZ point)
        {

            return false;
        }
    }

    // Detail line or detail NURBS spline; model lines are excluded.
    public class SelIntDimRefLineFilter : ISelectionFilter
    {
        public SelIntDimRefLineFilter() { }
        public bool AllowElement(Element element)
        {
            if (element is DetailLine || element is DetailNurbSpline)
                return true;
            return false;
        }
        public bool AllowReference(Reference refer, XYZ point) { return false; }
    }

    public class SelWallFilter : ISelectionFilter
    {
        public SelWallFilter() { }

        public bool AllowElement(Element element)
        {

            var cat = element.Category;
            var id = (BuiltInCategory)cat.Id.Value;
            if (id == BuiltInCategory.OST_Walls)
                return true;

            return false;
        }
        public bool AllowReference(Reference refer, XYZ point)
        {
            return false;
        }
    }

    public class SelLinkFilter : ISelectionFilter
    {
        public SelLinkFilter() { }

        public bool AllowElement(Element element)
        {
            var cat = element.Category;
            var id = (BuiltInCategory)cat.Id.Value;
            // OST_RvtLinks = -2001352
            if (id == BuiltInCategory.OST_RvtLinks)
                return true;

            return false;
        }
        public bool AllowReference(Reference refer, XYZ point)
        {
            return false;
        }
    }

    public class SelCADLinkFilter : ISelectionFilter
    {
        public SelCADLinkFilter() { }

        public bool AllowElement(Element element)
        {

            var cat = element.Category;
            var id = (BuiltInCategory)cat.Id.Value;
            // Matches on the category name rather than the id; a null name is rejected, and the
            // ordinal EndsWith is case-sensitive, so a name ending in .DWG does not match.
            if (cat.Name != null && cat.Name.EndsWith(".dwg", StringComparison.Ordinal))
                return true;

            return false;
        }
        public bool AllowReference(Reference refer, XYZ point)
        {
            return false;
        }
    }

    public class SelDetailBubbleFilter : ISelectionFilter
    {
        public SelDetailBubbleFilter() { }
        public bool AllowElement(Element elem)
        {

            var cat = elem.Category;
            var id = (BuiltInCategory)cat.Id.Value;
            // Both tests must hold: the name must equal the string exactly, case included, and the
            // category must be generic annotation, so a same-named element of another category is
            // rejected.
            if (elem.Name == "DetailBubble(GarbeRen)" && id == BuiltInCategory.OST_GenericAnnotation)
                return true;

            return false;
        }

        public bool AllowReference(Reference reference, XYZ position)
        {
            return false;
        }
    }
}
