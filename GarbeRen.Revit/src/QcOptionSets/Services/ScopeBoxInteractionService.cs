/*
 * Builds the virtual scope boxes for a Revit document and hands them to
 * ScopeBoxInteractionDetector. For each scope box option with conditions, it gathers the elements
 * returned for that scope box and takes their model bounding boxes by level once. It then makes
 * one virtual box per non-blank condition by shifting those boxes by the condition's from-to
 * offset.
 */
using System.Collections.Generic;
using System.Linq;
using GarbeRen.Revit.Helpers;
using GarbeRen.Revit.Models;

namespace GarbeRen.Revit.QcOptionSets.Services;

internal class ScopeBoxInteractionService
{
    /// <summary>
    /// Default gap in feet below which shifted boxes count as interacting.
    /// </summary>
    private const double DefaultToleranceFeet = 2.0;

    public ScopeBoxInteractionService() { }

    internal static ScopeBoxInteractionDetector.InteractionDetectionResult DetectInteractions(
        Autodesk.Revit.DB.Document doc,
        double toleranceFeet = DefaultToleranceFeet)
    {
        Logger.LogDebug($"{nameof(ScopeBoxInteractionService)}.{nameof(DetectInteractions)}");
        var scopeBoxOpts = OptionTools.GetScopeBoxOptions(doc);
        // Every non-null scope box, passed on so the element collector can see all of them.
        var allScopeBoxes = scopeBoxOpts.Where(sbo => sbo.ScopeBox != null).Select(sbo => sbo.ScopeBox).ToList();

        var virtuals = BuildVirtualScopeBoxes(doc, scopeBoxOpts, allScopeBoxes);
        return ScopeBoxInteractionDetector.DetectInteractions(virtuals, toleranceFeet);
    }

    internal static List<ScopeBoxInteractionDetector.VirtualScopeBox> BuildVirtualScopeBoxes(
        Autodesk.Revit.DB.Document doc,
        List<ScopeBoxOpt> scopeBoxOptions,
        List<Autodesk.Revit.DB.Element> allScopeBoxes)
    {
        Logger.LogDebug($"{nameof(ScopeBoxInteractionService)}.{nameof(BuildVirtualScopeBoxes)}");
        var virtuals = new List<ScopeBoxInteractionDetector.VirtualScopeBox>();
        foreach (var sb in scopeBoxOptions)
        {
            if (sb.ScopeBox == null) continue;
            if (sb.Conditions == null || sb.Conditions.Count == 0) continue;

            var exclusiveElementIds = ScopeBoxElementCollector.GetExclusiveElementsInsideScopeBox(doc, sb.ScopeBox, allScopeBoxes);
            // Scope boxes with no elements produce no virtual boxes.
            if (exclusiveElementIds.Count == 0) continue;

            // Collected once per scope box and reused for every condition below.
            var elementBoxes = CollectElementBoundingBoxesByLevel(doc, exclusiveElementIds);

            for (int i = 0; i < sb.Conditions.Count; i++)
            {
                var cond = sb.Conditions[i];
                // Blank rules are skipped but the index still advances, so ConditionIndex stays
                // the position in Conditions, e.g. 0 and 2 if condition 1 is blank.
                if (string.IsNullOrWhiteSpace(cond.Rule)) continue;

                var delta = ComputeDelta(cond);
                var translatedUnion = ScopeBoxInteractionDetector.ComputeTranslatedUnionBoundingBoxByLevel(
                    elementBoxes, delta.DeltaX, delta.DeltaY, delta.DeltaZ);

                virtuals.Add(new ScopeBoxInteractionDetector.VirtualScopeBox
                {
                    ScopeBoxId = sb.ScopeBox.Id.Value,
                    ScopeBoxName = sb.ScopeBox.Name,
                    ConditionIndex = i,
                    Rule = cond.Rule.Trim(),
                    Delta = delta,
                    ExclusiveElementIds = exclusiveElementIds.Select(eid => eid.Value).ToList(),
                    TranslatedBoundingBoxesByLevel = translatedUnion,
                });
            }
        }
        return virtuals;
    }

    internal static (double DeltaX, double DeltaY, double DeltaZ) ComputeDelta(ScopeBoxOptCond cond)
    {
        Logger.LogDebug($"{nameof(ScopeBoxInteractionService)}.{nameof(ComputeDelta)}");
        // Only X and Y are offset; Z is always 0, and a missing point gives no shift. Example:
        // from (1, 2, 3) to (4, 6, 9) gives (3, 4, 0).
        if (cond.xyzFrom == null || cond.xyzTo == null)
            return (0, 0, 0);
        return (cond.xyzTo.X - cond.xyzFrom.X, cond.xyzTo.Y - cond.xyzFrom.Y, 0);
    }

    internal static List<(long LevelId, ScopeBoxInteractionDetector.BoundingBoxSixDimensions Box)> CollectElementBoundingBoxesByLevel(
        Autodesk.Revit.DB.Document doc,
        List<Autodesk.Revit.DB.ElementId> elementIds)
    {
        Logger.LogDebug($"{nameof(ScopeBoxInteractionService)}.{nameof(CollectElementBoundingBoxesByLevel)}");
        var result = new List<(long, ScopeBoxInteractionDetector.BoundingBoxSixDimensions)>();
        if (elementIds == null || elementIds.Count == 0) return result;

        foreach (var eid in elementIds)
        {
            // Ids that no longer resolve, option label elements and elements without a bounding
            // box are dropped, so the list can be shorter than the ids.
            var el = doc.GetElement(eid);
            if (el == null) continue;
            if (OptionLabelElementFilter.IsOptionLabelElement(el)) continue;
            // With a null view this is the element's model bounding box.
            var bb = el.get_BoundingBox(null);
            if (bb == null) continue;
            // Elements without a level all share one key, the invalid id's value.
            long levelKey = el.LevelId.Value;
            result.Add((levelKey, new ScopeBoxInteractionDetector.BoundingBoxSixDimensions(
                bb.Min.X, bb.Min.Y, bb.Min.Z,
                bb.Max.X, bb.Max.Y, bb.Max.Z)));
        }
        return result;
    }
}
