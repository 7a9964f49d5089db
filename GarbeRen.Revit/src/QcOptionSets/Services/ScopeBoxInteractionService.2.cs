using Autodesk.Revit.DB;
using GarbeRen.Revit.Helpers;
using GarbeRen.Revit.Models;

namespace GarbeRen.Revit.QcOptionSets.Services;

/// <summary>
/// Service-layer methods for Q-C Option Sets v1 scope-box interaction detection.
/// Builds VirtualScopeBoxes from scope-box options and orchestrates interaction detection.
/// </summary>
internal class ScopeBoxInteractionService
{
    /// <summary>
    /// The value is in feet, which are Revit's internal length units.
    /// </summary>
    private const double DefaultToleranceFeet = 2.0; // 2-foot default

    /// <summary>
    /// Runs the full scope box interaction detection pipeline for the given document:
    /// collects scope box options, builds virtual scope boxes, and detects interactions
    /// using bounding-box approach. Uses a 2-foot tolerance by default.
    /// </summary>
    internal static ScopeBoxInteractionDetector.InteractionDetectionResult DetectInteractions(Document doc,
        double toleranceFeet = DefaultToleranceFeet)
    {
        Logger.LogDebug($"{nameof(ScopeBoxInteractionService)}.{nameof(DetectInteractions)}");

        var scopeBoxOptions = OptionTools.GetScopeBoxOptions(doc);
        // Only scope box options with a non-null scope box are collected, so that null is
        // never passed on to the element collector.
        var allScopeBoxControls = scopeBoxOptions.Where(sbo => sbo.ScopeBox is not null).Select(sbo => sbo.ScopeBox).ToList();
        var virtuals = BuildVirtualScopeBoxes(doc, scopeBoxOptions, allScopeBoxControls);
        return ScopeBoxInteractionDetector.DetectInteractions(virtuals, toleranceFeet);
    }

    /// <summary>
    /// Builds VirtualScopeBox entries from scope-box options: one VSB per
    /// (ScopeBoxOpt × unique-Condition). Conditions with empty Rule, or scope boxes with no
    /// conditions, are skipped. Available to test.
    /// </summary>
    internal static List<ScopeBoxInteractionDetector.VirtualScopeBox> BuildVirtualScopeBoxes(
        Document doc,
        List<ScopeBoxOpt> scopeBoxOptions,
        List<Element> allScopeBoxes)
    {
        Logger.LogDebug($"{nameof(ScopeBoxInteractionService)}.{nameof(BuildVirtualScopeBoxes)}");

        var vsbs = new List<ScopeBoxInteractionDetector.VirtualScopeBox>();

        foreach (var sbOpt in scopeBoxOptions)
        {
            if (sbOpt.ScopeBox is null)
                continue;

            if (sbOpt.Conditions == null || sbOpt.Conditions.Count == 0)
                continue;

            // Exclusive elements are the same set regardless of which condition moves —
            // collect once per scope box, then build one VSB per condition.
            var exclusiveIds = ScopeBoxElementCollector.GetExclusiveElementsInsideScopeBox(
                doc,
                sbOpt.ScopeBox,
                allScopeBoxes);

            // A scope box with no exclusive elements produces no virtual boxes at all, so it can
            // never be reported as interacting.
            if (exclusiveIds.Count == 0)
                continue;

            // Element boxes are collected once per scope box, untranslated. Each condition below
            // applies its own delta to the same list.
            var elementBoxesByLevel = CollectElementBoundingBoxesByLevel(doc, exclusiveIds);

            for (int cIndex = 0; cIndex < sbOpt.Conditions.Count; cIndex++)
            {
                var cond = sbOpt.Conditions[cIndex];
                // A whitespace-only rule is skipped, but cIndex still advances. ConditionIndex
                // therefore keeps the position in the original Conditions list, and the indices
                // can have gaps.
                if (string.IsNullOrWhiteSpace(cond.Rule))
                    continue;

                var delta = ComputeDelta(cond);
                var translatedByLevel = ScopeBoxInteractionDetector.ComputeTranslatedUnionBoundingBoxByLevel(
                    elementBoxesByLevel,
                    delta.X,
                    delta.Y,
                    delta.Z);

                vsbs.Add(new ScopeBoxInteractionDetector.VirtualScopeBox
                {
                    ScopeBoxId = sbOpt.ScopeBox.Id.Value,
                    ScopeBoxName = sbOpt.ScopeBox.Name,
                    ConditionIndex = cIndex,
                    Rule = cond.Rule.Trim(),
                    Delta = delta,
                    ExclusiveElementIds = exclusiveIds.Select(eid => eid.Value).ToList(),
                    TranslatedBoundingBoxesByLevel = translatedByLevel
                });
            }
        }
        return vsbs;
    }

    /// <summary>
    /// Computes the translation delta from a condition's XYZ pair. Returns (0,0,0) if
    /// either point is null (a missing point is treated as zero translation).
    /// </summary>
    internal static (double X, double Y, double Z) ComputeDelta(ScopeBoxOptCond cond)
    {
        Logger.LogDebug($"{nameof(ScopeBoxInteractionService)}.{nameof(ComputeDelta)}");

        // If either point is missing, the delta is zero, so the elements are tested where they
        // already stand.
        if (cond.xyzFrom is null || cond.xyzTo is null)
            return (0, 0, 0);

        // Z is forced to zero, so placements move only in plan. Elements keep their levels and
        // heights, which keeps the per-level grouping valid. For example, moving from (0,0,5) to
        // (10,3,9) gives a delta of (10,3,0).
        return (
            cond.xyzTo.X - cond.xyzFrom.X,
            cond.xyzTo.Y - cond.xyzFrom.Y,
            0.0);
    }

    /// <summary>
    /// Collects (levelId, six-dim bbox) pairs for each non-Option-Label element. Filters
    /// out elements that cannot be found or have no bounding box.
    /// </summary>
    internal static List<(long levelId, ScopeBoxInteractionDetector.BoundingBoxSixDimensions box)> CollectElementBoundingBoxesByLevel(
        Document doc,
        List<ElementId> elementIds)
    {
        Logger.LogDebug($"{nameof(ScopeBoxInteractionService)}.{nameof(CollectElementBoundingBoxesByLevel)}");

        var result = new List<(long, ScopeBoxInteractionDetector.BoundingBoxSixDimensions)>();
        if (elementIds == null || elementIds.Count == 0)
            return result;

        foreach (var eid in elementIds)
        {
            var elem = doc.GetElement(eid);
            if (elem == null)
                continue;

            // Option label elements are left out so that they do not enlarge the level envelopes.
            if (OptionLabelElementFilter.IsOptionLabelElement(elem))
                continue;

            // Passing a null view asks for the model bounding box rather than a view-specific one.
            var bBox = elem.get_BoundingBox(null);
            if (bBox == null)
                continue;

            // An element with no host level gives ElementId.InvalidElementId here. All such
            // elements then share one invalid-level group and can be compared with each other.
            long levelId = elem.LevelId.Value;

            result.Add((levelId, new ScopeBoxInteractionDetector.BoundingBoxSixDimensions(
                bBox.Min.X, bBox.Min.Y, bBox.Min.Z,
                bBox.Max.X, bBox.Max.Y, bBox.Max.Z)));
        }
        return result;
    }
}
