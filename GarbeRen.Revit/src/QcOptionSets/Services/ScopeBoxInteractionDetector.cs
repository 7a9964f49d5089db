/*
 * Finds which scope-box conditions would collide once their contents are moved. Each
 * VirtualScopeBox carries per-level union boxes that are already shifted by its delta, built with
 * ComputeTranslatedUnionBoundingBoxByLevel. DetectInteractions compares every pair, skips pairs
 * from the same scope box, and records each hit in both directions. Two virtual boxes interact
 * when, on at least one shared level key, their boxes overlap or lie closer than the tolerance.
 */
using System.Collections.Generic;
namespace GarbeRen.Revit.QcOptionSets.Services
{
    internal class ScopeBoxInteractionDetector
    {
        public ScopeBoxInteractionDetector() { }
        /// <summary>
        /// One scope box under one of its conditions: its elements, shifted by that condition's
        /// delta.
        /// </summary>
        public class VirtualScopeBox
        {
            public long ScopeBoxId { get; set; }
            public string ScopeBoxName { get; set; }
            public int ConditionIndex { get; set; }
            public string Rule { get; set; }
            public (double DeltaX, double DeltaY, double DeltaZ) Delta { get; set; }
            public List<long> ExclusiveElementIds { get; set; }
            /// <summary>
            /// Keyed by level id value; each entry encloses all of the scope box's element boxes on
            /// that level after they are shifted by Delta.
            /// </summary>
            public Dictionary<long, BoundingBoxSixDimensions> TranslatedBoundingBoxesByLevel { get; set; }
        }
        public class BoundingBoxSixDimensions
        {
            public double MinX { get; set; }
            public double MinY { get; set; }
            public double MinZ { get; set; }
            public double MaxX { get; set; }
            public double MaxY { get; set; }
            public double MaxZ { get; set; }
            public BoundingBoxSixDimensions(double minXCoordinate, double minYCoordinate, double minZCoordinate, double maxXCoordinate, double maxYCoordinate, double maxZCoordinate)
            {
                MinX = minXCoordinate;
                MinY = minYCoordinate;
                MinZ = minZCoordinate;
                MaxX = maxXCoordinate;
                MaxY = maxYCoordinate;
                MaxZ = maxZCoordinate;
            }
        }
        public class InteractionDetectionResult
        {
            /// <summary>
            /// Keyed by VsbKey, listing the other virtual boxes each one interacts with; it is
            /// empty, not keyed, when fewer than two boxes are given.
            /// </summary>
            public Dictionary<string, List<VirtualScopeBox>> Interactions { get; set; }
            public List<VirtualScopeBox> VirtualScopeBoxes { get; set; }
        }
        /// <summary>
        /// Scope box id 123 with condition 0 gives "123:0".
        /// </summary>
        internal static string VsbKey(VirtualScopeBox vsb)
        {
            return $"{vsb.ScopeBoxId}:{vsb.ConditionIndex}";
        }
        internal static bool BoundingBoxesOverlapWithTolerance(BoundingBoxSixDimensions aBox, BoundingBoxSixDimensions bBox, double toleranceFeet)
        {
            // Each box grows by half the tolerance per side, so the allowed gap equals the full
            // tolerance. Example with tolerance 2: a.MaxX 10 and b.MinX 11.5 gives 11 > 10.5, an
            // interaction; b.MinX 12 gives 11 > 11, none, because the test is strict. All three
            // axes must pass.
            double tol = toleranceFeet / 2.0;
            return
                aBox.MaxX + tol > bBox.MinX - tol &&
                bBox.MaxX + tol > aBox.MinX - tol &&
                aBox.MaxY + tol > bBox.MinY - tol &&
                bBox.MaxY + tol > aBox.MinY - tol &&
                aBox.MaxZ + tol > bBox.MinZ - tol &&
                bBox.MaxZ + tol > aBox.MinZ - tol;
        }
        /// <summary>
        /// Only boxes under the same level key are compared. Levels found in just one map are
        /// ignored, a null map means no interaction, and the first overlap ends the search.
        /// </summary>
        internal static bool HasLevelInteraction(Dictionary<long, BoundingBoxSixDimensions> aByLevel, Dictionary<long, BoundingBoxSixDimensions> bByLevel, double toleranceFeet)
        {
            if (aByLevel == null || bByLevel == null) return false;
            foreach (var kvp in aByLevel)
            {
                if (!bByLevel.TryGetValue(kvp.Key, out BoundingBoxSixDimensions bBox)) continue;
                var aBox = kvp.Value;
                if (BoundingBoxesOverlapWithTolerance(aBox, bBox, toleranceFeet))
                    return true;
            }
            return false;
        }
        //check for interactions for a list of output scope boxes.
        internal static InteractionDetectionResult DetectInteractions(
            List<VirtualScopeBox> virtuals,
            double toleranceFeet)
        {
            Logger.LogDebug($"{nameof(ScopeBoxInteractionDetector)}.{nameof(DetectInteractions)}");
            // Every key gets an empty list before pairing, so AddPairwiseInteractions can index
            // directly and boxes without interactions still appear.
            var interactions = new Dictionary<string, List<VirtualScopeBox>>();
            if (virtuals == null || virtuals.Count < 2)
                return new InteractionDetectionResult { Interactions = interactions, VirtualScopeBoxes = virtuals ?? new List<VirtualScopeBox>() };

            foreach (var vsb in virtuals)
                interactions[VsbKey(vsb)] = new List<VirtualScopeBox>();

            AddPairwiseInteractions(virtuals, toleranceFeet, interactions);

            return new InteractionDetectionResult { Interactions = interactions, VirtualScopeBoxes = virtuals };
        }
        private static void AddPairwiseInteractions(
            List<VirtualScopeBox> virtuals,
            double toleranceFeet,
            Dictionary<string, List<VirtualScopeBox>> interactions)
        {
            // Each unordered pair is visited once, so 4 boxes give 6 checks.
            for (int i = 0; i <= virtuals.Count - 2; i++)
            for (int j = i + 1; j <= virtuals.Count - 1; j++)
            {
                var localVsb = virtuals[i];
                var otherVsb = virtuals[j];

                // Different conditions of one scope box are never tested against each other.
                if (localVsb.ScopeBoxId == otherVsb.ScopeBoxId)
                    continue;

                if (HasLevelInteraction(localVsb.TranslatedBoundingBoxesByLevel, otherVsb.TranslatedBoundingBoxesByLevel, toleranceFeet))
                {
                    // Recorded on both sides so each key's list is complete.
                    interactions[VsbKey(localVsb)].Add(otherVsb);
                    interactions[VsbKey(otherVsb)].Add(localVsb);
                }
            }
        }
        /// <summary>
        /// Shifts each element box by the delta and merges boxes on the same level into one
        /// enclosing box. Example: on level 7, x ranges 0..1 and 3..4 with deltaX 10 become 10..11
        /// and 13..14, stored as 10..14. Null or empty input gives an empty map.
        /// </summary>
        internal static Dictionary<long, BoundingBoxSixDimensions> ComputeTranslatedUnionBoundingBoxByLevel(
            List<(long LevelId, BoundingBoxSixDimensions Box)> elementBoxes,
            double deltaXValue,
            double deltaYValue,
            double deltaZValue)
        {
            Logger.LogDebug($"{nameof(ScopeBoxInteractionDetector)}.{nameof(ComputeTranslatedUnionBoundingBoxByLevel)}");
            var unionByLevel = new Dictionary<long, BoundingBoxSixDimensions>();
            if (elementBoxes == null || elementBoxes.Count == 0) return unionByLevel;
            foreach (var (levelId, box) in elementBoxes)
            {
                var translated = TranslateBox(box, deltaXValue, deltaYValue, deltaZValue);
                BoundingBoxSixDimensions existingBox = null;
                if (unionByLevel.TryGetValue(levelId, out existingBox))
                    unionByLevel[levelId] = UnionBoxes(existingBox, translated);
                else
                    unionByLevel[levelId] = translated;
            }
            return unionByLevel;
        }
        private static BoundingBoxSixDimensions TranslateBox(BoundingBoxSixDimensions box, double dx, double dy, double dz)
        {
            return new BoundingBoxSixDimensions(
                box.MinX + dx, box.MinY + dy, box.MinZ + dz,
                box.MaxX + dx, box.MaxY + dy, box.MaxZ + dz);
        }
        private static BoundingBoxSixDimensions UnionBoxes(BoundingBoxSixDimensions a, BoundingBoxSixDimensions b)
        {
            return new BoundingBoxSixDimensions(
                System.Math.Min(a.MinX, b.MinX),
                System.Math.Min(a.MinY, b.MinY),
                System.Math.Min(a.MinZ, b.MinZ),
                System.Math.Max(a.MaxX, b.MaxX),
                System.Math.Max(a.MaxY, b.MaxY),
                System.Math.Max(a.MaxZ, b.MaxZ));
        }
    }
}
