using Autodesk.Revit.DB;

namespace GarbeRen.Revit.QcOptionSets.Services;

/// <summary>
/// Static bounding-box intersection test supporting the Q-C Option Sets v1
/// scope-box interaction detection algorithm.
/// Pure geometry: no Revit API knowledge beyond six double coordinates.
/// </summary>
internal class ScopeBoxInteractionDetector
{
    /// <summary>
    /// Tests whether two axis-aligned bounding boxes overlap, with each interval expanded
    /// outward by <paramref name="toleranceFeet"/> on every axis.
    /// </summary>
    internal static bool BoundingBoxesOverlapWithTolerance(
        BoundingBoxSixDimensions aBox,
        BoundingBoxSixDimensions bBox,
        double toleranceFeet)
    {
        // Expand each box outward by tolerance/2 on every axis so that boxes whose facings
        // are within tolerance of each other register as overlapping. Comparisons are strict:
        // with zero tolerance, boxes touching at a single boundary do not count as overlapping.
        double halfTolerance = toleranceFeet / 2.0;

        // Each side is widened by half the tolerance, so the gap that still counts as overlap is
        // the full tolerance. With a 2-foot tolerance, a box ending at X = 10 and one starting at
        // X = 11.9 overlap, while one starting at 12 does not.
        return aBox.MaxX + halfTolerance > bBox.MinX - halfTolerance
            && bBox.MaxX + halfTolerance > aBox.MinX - halfTolerance
            && aBox.MaxY + halfTolerance > bBox.MinY - halfTolerance
            && bBox.MaxY + halfTolerance > aBox.MinY - halfTolerance
            && aBox.MaxZ + halfTolerance > bBox.MinZ - halfTolerance
            && bBox.MaxZ + halfTolerance > aBox.MinZ - halfTolerance;
    }

    /// <summary>
    /// Tests interaction at the per-level granularity: two
    /// virtual scope boxes interact only if some level has overlapping element bounding
    /// boxes. Levels present in only one of the two dictionaries do not contribute.
    /// </summary>
    internal static bool HasLevelInteraction(
        Dictionary<long, BoundingBoxSixDimensions> aByLevel,
        Dictionary<long, BoundingBoxSixDimensions> bByLevel,
        double toleranceFeet)
    {
        // A null dictionary means no interaction, not an error. An empty one gives the same
        // result, because the loop finds no shared level.
        if (aByLevel == null || bByLevel == null)
            return false;

        foreach (var kvp in aByLevel)
        {
            // Levels are matched by id only. A level that appears on just one side is skipped,
            // even if its boxes would intersect another level's boxes in space.
            if (!bByLevel.TryGetValue(kvp.Key, out BoundingBoxSixDimensions otherBox))
                continue;

            if (BoundingBoxesOverlapWithTolerance(kvp.Value, otherBox, toleranceFeet))
                return true;
        }
        return false;
    }

    /// <summary>
    /// Result of running pairwise interaction detection over virtual scope boxes.
    /// Holds the interaction map (keyed by "{ScopeBoxId}:{ConditionIndex}") and the input
    /// virtual scope boxes.
    /// </summary>
    public class InteractionDetectionResult
    {
        public Dictionary<string, List<VirtualScopeBox>> Interactions { get; set; }
        public List<VirtualScopeBox> VirtualScopeBoxes { get; set; }
    }

    /// <summary>
    /// This key format is what the Interactions map is keyed by. Two entries with the same scope
    /// box and condition index collapse onto one key.
    /// </summary>
    internal static string VsbKey(VirtualScopeBox vsb) => $"{vsb.ScopeBoxId}:{vsb.ConditionIndex}";

    /// <summary>
    /// Runs all-pairs interaction detection over virtual scope boxes.
    /// Two VSBs interact when they have at least one shared level with overlapping
    /// element/tag bounding boxes (after the tolerance expansion).
    /// </summary>
    internal static InteractionDetectionResult DetectInteractions(
        List<VirtualScopeBox> virtuals,
        double toleranceFeet)
    {
        Logger.LogDebug($"{nameof(ScopeBoxInteractionDetector)}.{nameof(DetectInteractions)}");

        var interactions = new Dictionary<string, List<VirtualScopeBox>>();

        // With fewer than two boxes no pair exists. The map then stays empty, with no per-box
        // keys, and a null input comes back as an empty list.
        if (virtuals == null || virtuals.Count < 2)
            return new InteractionDetectionResult { Interactions = interactions, VirtualScopeBoxes = virtuals ?? [] };

        // Every box gets a key up front, so callers can look up any box and get an empty list
        // instead of a missing key. It also makes the indexer calls in AddPairwiseInteractions
        // always find their key.
        foreach (var vsb in virtuals)
            interactions[VsbKey(vsb)] = [];

        // All pairs in input order — no early exit on first interaction.
        AddPairwiseInteractions(virtuals, toleranceFeet, interactions);

        return new InteractionDetectionResult
        {
            Interactions = interactions,
            VirtualScopeBoxes = virtuals
        };
    }

    /// <summary>
    /// Compares every pair of virtual scope boxes and records both directions when they
    /// have at least one shared level with overlapping (tolerance-expanded) bounding boxes.
    /// </summary>
    private static void AddPairwiseInteractions(
        List<VirtualScopeBox> virtuals,
        double toleranceFeet,
        Dictionary<string, List<VirtualScopeBox>> interactions)
    {
        // Each unordered pair is visited once, with j always after i. Both directions are recorded
        // below, so each list shows partners from earlier and later positions in input order.
        for (int i = 0; i < virtuals.Count - 1; i++)
        {
            for (int j = i + 1; j < virtuals.Count; j++)
            {
                var a = virtuals[i];
                var b = virtuals[j];
                // Conditions of the same scope box are alternatives of one placement, so they are
                // never reported as clashing with each other.
                if (a.ScopeBoxId == b.ScopeBoxId)
                    continue;

                if (HasLevelInteraction(a.TranslatedBoundingBoxesByLevel,
                    b.TranslatedBoundingBoxesByLevel,
                    toleranceFeet))
                {
                    // The relation is recorded symmetrically. If a pair appears twice in the input
                    // under the same keys, duplicates are appended.
                    interactions[VsbKey(a)].Add(b);
                    interactions[VsbKey(b)].Add(a);
                }
            }
        }
    }

    /// <summary>
    /// Computes the union of translated bounding boxes across all elements, grouped by
    /// host LevelId. Translation moves each element box by the supplied delta on every
    /// axis before union.
    /// </summary>
    internal static Dictionary<long, BoundingBoxSixDimensions> ComputeTranslatedUnionBoundingBoxByLevel(
        List<(long levelId, BoundingBoxSixDimensions box)> elementBoxes,
        double deltaXValue,
        double deltaYValue,
        double deltaZValue)
    {
        Logger.LogDebug($"{nameof(ScopeBoxInteractionDetector)}.{nameof(ComputeTranslatedUnionBoundingBoxByLevel)}");

        var byLevel = new Dictionary<long, BoundingBoxSixDimensions>();
        if (elementBoxes == null || elementBoxes.Count == 0)
            return byLevel;

        foreach (var (levelId, box) in elementBoxes)
        {
            var translated = TranslateBox(box, deltaXValue, deltaYValue, deltaZValue);

            // Boxes on one level are merged into a single enclosing box. A clash is therefore
            // judged against that envelope, and empty space between elements on the level can
            // still count as overlap.
            if (byLevel.TryGetValue(levelId, out BoundingBoxSixDimensions existing))
                byLevel[levelId] = UnionBoxes(existing, translated);
            else
                byLevel[levelId] = translated;
        }
        return byLevel;
    }

    /// <summary>
    /// Translation shifts min and max by the same amount, so the box's extent is unchanged.
    /// </summary>
    private static BoundingBoxSixDimensions TranslateBox(
        BoundingBoxSixDimensions box,
        double dx, double dy, double dz)
    {
        return new BoundingBoxSixDimensions(
            box.MinX + dx, box.MinY + dy, box.MinZ + dz,
            box.MaxX + dx, box.MaxY + dy, box.MaxZ + dz);
    }

    private static BoundingBoxSixDimensions UnionBoxes(
        BoundingBoxSixDimensions a,
        BoundingBoxSixDimensions b)
    {
        return new BoundingBoxSixDimensions(
            System.Math.Min(a.MinX, b.MinX),
            System.Math.Min(a.MinY, b.MinY),
            System.Math.Min(a.MinZ, b.MinZ),
            System.Math.Max(a.MaxX, b.MaxX),
            System.Math.Max(a.MaxY, b.MaxY),
            System.Math.Max(a.MaxZ, b.MaxZ));
    }

    /// <summary>
    /// The class does not enforce that Min &lt;= Max. Every producer shown copies Revit bounding
    /// boxes or combines them with Min/Max, so that order holds for them.
    /// </summary>
    public class BoundingBoxSixDimensions
    {
        public double MinX { get; set; }
        public double MinY { get; set; }
        public double MinZ { get; set; }
        public double MaxX { get; set; }
        public double MaxY { get; set; }
        public double MaxZ { get; set; }

        public BoundingBoxSixDimensions(
            double minXCoordinate,
            double minYCoordinate,
            double minZCoordinate,
            double maxXCoordinate,
            double maxYCoordinate,
            double maxZCoordinate)
        {
            MinX = minXCoordinate;
            MinY = minYCoordinate;
            MinZ = minZCoordinate;
            MaxX = maxXCoordinate;
            MaxY = maxYCoordinate;
            MaxZ = maxZCoordinate;
        }
    }

    /// <summary>
    /// One unique combination of (scope box, condition). Pre-computed once per Q-C Option
    /// Sets invocation; consumed by both the interaction detector and the per-IVG handler.
    /// Translated bounding boxes are keyed by LevelId so that only boxes on the same level
    /// are compared.
    /// </summary>
    public class VirtualScopeBox
    {
        /// <summary>
        /// This id, together with ConditionIndex, identifies a box in the interaction map.
        /// </summary>
        public long ScopeBoxId { get; set; }
        public string ScopeBoxName { get; set; }
        /// <summary>Index within ScopeBoxOpt.Conditions — preserves original Condition order.</summary>
        public int ConditionIndex { get; set; }
        /// <summary>Trimmed Rule string (e.g., "Standard Lot") — leading/trailing whitespace removed.</summary>
        public string Rule { get; set; }
        /// <summary>Translation delta derived from the parent condition's xyzFrom→xyzTo.</summary>
        public (double X, double Y, double Z) Delta { get; set; }
        /// <summary>
        /// ElementIds of exclusive elements inside the parent scope box. These are the
        /// elements that move when the parent box moves.
        /// </summary>
        public List<long> ExclusiveElementIds { get; set; }
        /// <summary>
        /// Per-LevelId union bounding box of exclusive elements after Delta translation.
        /// </summary>
        public Dictionary<long, BoundingBoxSixDimensions> TranslatedBoundingBoxesByLevel { get; set; }
    }
}
