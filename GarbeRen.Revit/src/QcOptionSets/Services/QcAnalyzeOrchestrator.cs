/*
 * Runs a QC analysis as two calls linked by a QcMergeResult. RunAnalyze turns detected scope-box
 * interactions into expressions, builds new option set items for the lspec file, and merges them
 * with the items the data service already holds. PersistMergeResult then writes each merged item
 * back: it edits items whose code already exists and adds the rest. BuildSummaryNote turns the
 * merge counts into a one-line status message.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Runtime.CompilerServices;

namespace GarbeRen.Revit.QcOptionSets.Services;

internal class QcAnalyzeOrchestrator
{
    public QcAnalyzeOrchestrator()
    {
    }

    internal static QcMergeResult RunAnalyze(ScopeBoxInteractionDetector.InteractionDetectionResult detection, string lspecFile, IQcOptionSetDataService dataService)
    {
        Logger.LogDebug(($"QcAnalyzeOrchestrator.RunAnalyze"));
        var generatedExpressions = InteractionExpressionGenerator.GenerateInteractionExpressions(detection.Interactions, detection.VirtualScopeBoxes);
        var newItems = QcOptionSetAdapter.BuildQcOptionSets(generatedExpressions, lspecFile);
        // A null data service, or a null GetAll result, is treated as an empty existing list.
        var existingItems = dataService?.GetAll() ?? new List<GarbeRen.Common.Models.QcOptionSetItem>();
        return QcMergeService.MergeQcItems(newItems, existingItems);
    }

    internal static QcPersistResult PersistMergeResult(QcMergeResult mergeResult, IQcOptionSetDataService dataService)
    {
        Logger.LogDebug(($"QcAnalyzeOrchestrator.PersistMergeResult"));
        QcPersistResult results = new QcPersistResult()
        {
            FailedItems = new List<GarbeRen.Common.Models.QcOptionSetItem>(),
            TotalCount = mergeResult.AllItems.Count
        };
        // With no data service nothing is written and FailedItems stays empty, so the result
        // reports the total with zero failures.
        if (dataService == null) return results;
        // Existing codes are read once, before the loop, and matched case-insensitively; codes
        // added during the loop are not put into the set.
        var existingCodes = new HashSet<string>(dataService.GetAll()?.Select(x => x.Code) ?? new List<string>(), StringComparer.OrdinalIgnoreCase);
        foreach (var item in mergeResult.AllItems)
        {
            try
            {
                // A false return or a thrown exception marks the item failed but does not stop the
                // loop, so the remaining items are still written.
                bool persisted = existingCodes.Contains(item.Code) ? dataService.Edit(item, item) : dataService.Add(item);
                if (!persisted)
                    results.FailedItems.Add(item);
            }
            catch (Exception ex)
            {
                Logger.LogWarning($"{nameof(QcAnalyzeOrchestrator)}.{nameof(PersistMergeResult)}: {ex.Message}");
                results.FailedItems.Add(item);
            }
        }
        return results;
    }

    internal static string BuildSummaryNote(QcMergeResult mergeResult)
    {
        Logger.LogDebug($"QcAnalyzeOrchestrator.BuildSummaryNote");
        // Example: 3 new, 2 preserved, 1 stale and 6 items give "Re-analysis complete — 3 new, 2
        // preserved, 1 stale. 6 total." When both stale and preserved are zero, only the count is
        // reported, e.g. "4 QC option set(s) generated."
        return mergeResult.StaleCount > 0 || mergeResult.PreservedCount > 0 ? $"Re-analysis complete — {mergeResult.NewCount} new, " + $"{mergeResult.PreservedCount} preserved, " + $"{mergeResult.StaleCount} stale. " + $"{mergeResult.AllItems.Count} total." : $"{mergeResult.AllItems.Count} QC option set(s) generated.";
    }
}
