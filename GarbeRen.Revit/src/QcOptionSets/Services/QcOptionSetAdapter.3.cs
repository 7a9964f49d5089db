/*
 * Turns detected scope-box interactions into QC option set items and stores them.
 * InteractionExpressionGenerator splits each virtual scope box rule into top-level OR terms. It
 * emits those terms plus every pairing with a neighbour's terms, deduplicated and with
 * contradictions dropped. QcAnalyzeOrchestrator.RunAnalyze feeds the expressions to
 * QcOptionSetAdapter and merges the resulting items with what the data service already holds.
 * PersistMergeResult then writes the merged list back through the service, and BuildSummaryNote
 * words the outcome. GarbeRenXmlQcOptionSetDataService is a service that forwards each call to
 * GarbeRenXml with a fixed file path.
 */
using GarbeRen.Common;
using GarbeRen.Common.Models;
using GarbeRen.DataIsolation.Interfaces;
using System;
using System.Collections.Generic;
using System.Linq;

namespace GarbeRen.Revit.QcOptionSets.Services
{
    internal class InteractionExpressionGenerator
    {
        /// <summary>
        /// Output order follows allVirtuals: for each box, its own terms come first, then its
        /// pairings neighbour by neighbour. A box with no neighbours is skipped entirely, so its
        /// standalone terms appear only if another box shares the same term.
        /// </summary>
        internal static List<string> GenerateInteractionExpressions(
            Dictionary<string, List<ScopeBoxInteractionDetector.VirtualScopeBox>> interactions,
            List<ScopeBoxInteractionDetector.VirtualScopeBox>                     allVirtuals)
        {
            Logger.LogDebug($"InteractionExpressionGenerator.GenerateInteractionExpressions", null);
            var results = new List<string>();
            // One set serves every box and both passes and compares ignoring case, so a term or
            // pairing is emitted at most once; for example, '@SB1' and '@sb1' count as one.
            var seen = new HashSet<string>(StringComparer.OrdinalIgnoreCase);

            // Null inputs give an empty list rather than an exception.
            if (interactions == null || allVirtuals == null)
                return results;

            foreach (var vsb in allVirtuals)
            {
                var neighbors = GetInteractingNeighbors(vsb, interactions);
                if (neighbors == null)
                { 
                    continue;
                }

                var ownExpressions = ScopeBoxConditionService.SplitTopLevelOr(vsb.Rule);

                // Pass 1: own standalone expressions.
                AddStandaloneExpressions(ownExpressions, seen, results);

                // Pass 2: pairwise combinations — own[j] AND neighbor[i].
                AddPairwiseCombinations(ownExpressions, neighbors, seen, results);
            }

            Logger.LogInfo(
                $"{nameof(InteractionExpressionGenerator)}: generated {results.Count} expression(s) " +
                $"from {allVirtuals.Count} virtual scope box(es)");

            return results;
        }

        /// <summary>
        /// Returns interaction-layer neighbors for the given virtual scope box,
        /// or null when the VSB has no entry or an empty list in
        /// <paramref name="interactions"/>.
        /// </summary>
        private static List<ScopeBoxInteractionDetector.VirtualScopeBox> GetInteractingNeighbors(
            ScopeBoxInteractionDetector.VirtualScopeBox               vsb,
            Dictionary<string, List<ScopeBoxInteractionDetector.VirtualScopeBox>> interactions)
        {
            Logger.LogDebug($"InteractionExpressionGenerator.GetInteractingNeighbors", null);
            // Neighbours are looked up by the key VsbKey derives for the box, so the dictionary
            // must be keyed the same way.
            var key = ScopeBoxInteractionDetector.VsbKey(vsb);
            if (!interactions.TryGetValue(key, out var neighbors))
                return null;
            if (neighbors.Count == 0)
                return null;
            return neighbors;
        }

        /// <summary>
        /// Adds own-expressions as standalone QC rows, skipping self-contradictions.
        /// First-wins deduplication via the shared <paramref name="seen"/> set.
        /// </summary>
        private static void AddStandaloneExpressions(
            List<string>      ownExpressions,
            HashSet<string>   seen,
            List<string>      results)
        {
            Logger.LogDebug($"InteractionExpressionGenerator.AddStandaloneExpressions", null);
            foreach (var expr in ownExpressions)
            {
                // The term is marked as seen before the contradiction test, so a rejected term is
                // logged once and its later repeats are dropped silently.
                if (!seen.Add(expr)) continue;
                if (ScopeBoxConditionService.IsSelfContradictory(expr))
                {
                    Logger.LogWarning(
                        $"{nameof(InteractionExpressionGenerator)}: excluded self-contradictory " +
                        $"standalone expression '{expr}'");
                    continue;
                }
                results.Add(expr);
            }
        }

        /// <summary>
        /// For every (own-expression, interaction-neighbor-expression) pair, formats
        /// the combination and emits it if not already seen and not self-contradictory.
        /// </summary>
        private static void AddPairwiseCombinations(
            List<string>                                  ownExpressions,
            List<ScopeBoxInteractionDetector.VirtualScopeBox> neighbors,
            HashSet<string>                               seen,
            List<string>                                  results)
        {
            Logger.LogDebug($"InteractionExpressionGenerator.AddPairwiseCombinations", null);
            // Each neighbour's rule is split into its own OR terms; with two own terms and a
            // neighbour with three, six pairings are tried.
            foreach (var neighborVsb in neighbors)
            {
                var neighborExpressions = ScopeBoxConditionService.SplitTopLevelOr(neighborVsb.Rule);
                foreach (var ownExpr in ownExpressions)
                    foreach (var otherExpr in neighborExpressions)
                        TryAddCombination(ownExpr, otherExpr, seen, results);
            }
        }

        private static void TryAddCombination(
            string            ownExpr,
            string            otherExpr,
            HashSet<string>   seen,
            List<string>      results)
        {
            // Canonical order makes deduplication symmetric: own '@SB2' with neighbour '@SB1'
            // compares greater and gives '@SB1 and @SB2', the same string the reverse pairing
            // yields, so the second pairing is skipped.
            string combined = CanonicalCombination(ownExpr, otherExpr);
            if (!seen.Add(combined)) return;

            // Contradiction is judged on the combined text, so two terms that each pass alone can
            // still be excluded together.
            if (ScopeBoxConditionService.IsSelfContradictory(combined))
            {
                Logger.LogWarning(
                    $"{nameof(InteractionExpressionGenerator)}: excluded self-contradictory " +
                    $"combination '{combined}'");
                return;
            }
            results.Add(combined);
        }

        /// <summary>
        /// Returns the combination of two scope box expressions in canonical ordinal
        /// order so that @SB1+@SB2 and @SB2+@SB1 produce the same string.
        /// </summary>
        private static string CanonicalCombination(string a, string b)
        {
            Logger.LogDebug($"InteractionExpressionGenerator.CanonicalCombination", null);
            // The comparison ignores case, and terms that compare equal keep their given order.
            return string.Compare(a, b, StringComparison.OrdinalIgnoreCase) <= 0
                ? $"{a} and {b}"
                : $"{b} and {a}";
        }
    }

    /// <summary>
    /// Each method forwards to the matching GarbeRenXml call with the path held since construction
    /// and returns that result unchanged; the path is not checked here.
    /// </summary>
    public class GarbeRenXmlQcOptionSetDataService : IQcOptionSetDataService
    {
        private readonly string _lspecFile;

        /// <summary>Creates a data service bound to the GarbeRen file at the given path.</summary>
        public GarbeRenXmlQcOptionSetDataService(string lspecFile)
        {
            Logger.LogDebug($"GarbeRenXmlQcOptionSetDataService.New", null);
            _lspecFile = lspecFile;
        }

        /// <summary>Returns all QC option set items from the GarbeRen file.</summary>
        public List<QcOptionSetItem> GetAll()
        {
            Logger.LogDebug($"GarbeRenXmlQcOptionSetDataService.GetAll", null);
            return GarbeRenXml.GetQcOptionSetItems(_lspecFile);
        }

        /// <summary>Inserts a new QC option set item.</summary>
        public bool Add(QcOptionSetItem item)
        {
            Logger.LogDebug($"GarbeRenXmlQcOptionSetDataService.Add", null);
            return GarbeRenXml.AddQcOptionSetItem(_lspecFile, item);
        }

        /// <summary>Replaces the stored representation of <paramref name="oldItem"/> with <paramref name="newItem"/>.</summary>
        public bool Edit(QcOptionSetItem oldItem, QcOptionSetItem newItem)
        {
            Logger.LogDebug($"GarbeRenXmlQcOptionSetDataService.Edit", null);
            return GarbeRenXml.EditQcOptionSetItem(_lspecFile, oldItem, newItem);
        }

        /// <summary>Removes the item from the GarbeRen file.</summary>
        public bool Delete(QcOptionSetItem item)
        {
            Logger.LogDebug($"GarbeRenXmlQcOptionSetDataService.Delete", null);
            return GarbeRenXml.DelQcOptionSetItem(_lspecFile, item);
        }

        /// <summary>Persists the QC review status of the item.</summary>
        public bool SaveStatus(QcOptionSetItem item)
        {
            Logger.LogDebug($"GarbeRenXmlQcOptionSetDataService.SaveStatus", null);
            return GarbeRenXml.SaveQcOptionSetItemStatus(_lspecFile, item);
        }
    }

    internal class QcAnalyzeOrchestrator
    {
        internal static QcMergeResult RunAnalyze(
            ScopeBoxInteractionDetector.InteractionDetectionResult detection,
            string                                                lspecFile,
            IQcOptionSetDataService                              dataService)
        {
            Logger.LogDebug($"QcAnalyzeOrchestrator.RunAnalyze", null);
            // Detection supplies both the interaction map and the full list of virtual boxes the
            // generator walks.
            var generated        = InteractionExpressionGenerator.GenerateInteractionExpressions(
                                       detection.Interactions, detection.VirtualScopeBoxes);
            var discoveredItems  = QcOptionSetAdapter.BuildQcOptionSets(generated, lspecFile);
            // A null service, or a GetAll that returns null, counts as no stored items.
            var existingAll      = dataService?.GetAll() ?? new List<QcOptionSetItem>();

            return QcMergeService.MergeQcItems(discoveredItems, existingAll);
        }

        internal static QcPersistResult PersistMergeResult(
            QcMergeResult           mergeResult,
            IQcOptionSetDataService dataService)
        {
            Logger.LogDebug($"QcAnalyzeOrchestrator.PersistMergeResult", null);
            // TotalCount is taken before any writes and is reported even without a service, in
            // which case FailedItems stays empty.
            var result = new QcPersistResult
            {
                FailedItems = new List<QcOptionSetItem>(),
                TotalCount  = mergeResult.AllItems.Count
            };

            if (dataService == null)
                return result;

            // Edit existing items in place; add new ones. No delete pass.
            var existingCodes = new HashSet<string>(
                (dataService.GetAll() ?? new List<QcOptionSetItem>()).Select(x => x.Code),
                StringComparer.OrdinalIgnoreCase);

            // Stored codes are read once before this loop and compared ignoring case. An item
            // whose code matches is edited and any other is added; stored items absent from the
            // merge stay untouched.
            foreach (var item in mergeResult.AllItems)
            {
                try
                {
                    // Edit receives the merged item as both the old and the new value.
                    bool ok = existingCodes.Contains(item.Code)
                        ? dataService.Edit(item, item)
                        : dataService.Add(item);

                    // A false return and a thrown exception both put the item in FailedItems, and
                    // the loop goes on to the next item either way.
                    if (!ok)
                        result.FailedItems.Add(item);
                }
                catch (Exception ex)
                {
                    Logger.LogWarning($"QcAnalyzeOrchestrator.PersistMergeResult: {ex.Message}");
                    result.FailedItems.Add(item);
                }
            }

            return result;
        }

        internal static string BuildSummaryNote(QcMergeResult mergeResult)
        {
            Logger.LogDebug($"QcAnalyzeOrchestrator.BuildSummaryNote", null);
            // The re-analysis wording is used whenever anything was preserved or stale. For
            // example, 3 new, 2 preserved and 1 stale with 6 items gives 'Re-analysis complete — 3
            // new, 2 preserved, 1 stale. 6 total.' With both counts at zero, only the total is
            // reported.
            if (mergeResult.StaleCount > 0 || mergeResult.PreservedCount > 0)
                return $"Re-analysis complete — {mergeResult.NewCount} new, " +
                       $"{mergeResult.PreservedCount} preserved, " +
                       $"{mergeResult.StaleCount} stale. " +
                       $"{mergeResult.AllItems.Count} total.";

            return $"{mergeResult.AllItems.Count} QC option set(s) generated.";
        }
    }

    /// <summary>
    /// Carries the merge outcome. AllItems is read by both PersistMergeResult and BuildSummaryNote
    /// without a null check, and the three counts drive the summary wording.
    /// </summary>
    public class QcMergeResult
    {
        public List<QcOptionSetItem> AllItems { get; set; }
        public int NewCount { get; set; }
        public int StaleCount { get; set; }
        public int PreservedCount { get; set; }
    }
}
