using Autodesk.Revit.DB;

namespace GarbeRen.Revit;

/// <summary>
/// Plan-box geometry used when elements are assigned to the scope boxes of a plan.
/// </summary>
public static class SheetAssembler
{
    /// <summary>
    /// True when the two boxes overlap in plan (X and Y); boxes that only touch count as
    /// overlapping. A missing box overlaps nothing.
    /// </summary>
    public static bool BoxesOverlapInclusive(BoundingBoxXYZ a, BoundingBoxXYZ b)
    {
        if (a == null || b == null) return false;
        return a.Min.X <= b.Max.X && b.Min.X <= a.Max.X
            && a.Min.Y <= b.Max.Y && b.Min.Y <= a.Max.Y;
    }
}
