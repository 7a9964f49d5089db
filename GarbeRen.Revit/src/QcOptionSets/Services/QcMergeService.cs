using System;
using System.Collections.Generic;
using System.Linq;

using GarbeRen.Common.Models;
using GarbeRen.Common.Services;

using static GarbeRen.Common.Debug.Logger;

namespace GarbeRen.Revit.QcOptionSets.Services;

/// <summary>
/// identity-preserving merge of new QC suggestions against
/// existing QC option set items. based on combination-key match.
/// no I/O, no persistence.
/// </summary>
internal class QcMergeService
{
    /// <summary>build the combination key of an item's top-level option selections.</summary>
    internal static string GetOptSelSignature(QcOptionSetItem item)
    {
        LogDebug($"{nameof(QcMergeService)}.{nameof(GetOptSelSignature)}");
        // a null item or null selections gives an empty signature, which never matches anything.
        if (item == null || item.OptSels == null) return "";
        var codes = item.OptSels
            .Where(os => !string.IsNullOrEmpty(os.Code) && os.IncludeAllOptSets == false)
            .Select(os => os.Code);
        return QcOptionSetBuilder.CombinationKey(codes);
    }

    /// <summary>
    /// merge new candidates against existing items by combination key.
    /// matched → preserve existing, clear stale. unmatched new → add. unmatched existing → mark stale.
    /// </summary>
    internal static QcMergeResult MergeQcItems(List<QcOptionSetItem> newCandidates, List<QcOptionSetItem> existingItems)
    {
        LogDebug($"{nameof(QcMergeService)}.{nameof(MergeQcItems)}");
        var result = new QcMergeResult { AllItems = new List<QcOptionSetItem>() };

        newCandidates ??= new List<QcOptionSetItem>();
        existingItems ??= new List<QcOptionSetItem>();

        // index existing items by signature
        var existingLookup = new Dictionary<string, QcOptionSetItem>(StringComparer.OrdinalIgnoreCase);
        foreach (var item in existingItems)
        {
            var sig = GetOptSelSignature(item);
            // existing items with an empty signature are not indexed, so they are left out of the
            // merged list.
            if (sig.Length == 0) continue;
            // when signatures repeat, the first existing item wins and later ones are left out.
            if (!IsKnownSignature(sig, existingLookup))
                existingLookup[sig] = item;
        }

        // track which existing signatures were matched by new candidates
        var matchedSigs = new HashSet<string>(StringComparer.OrdinalIgnoreCase);

        var unmatchedNewItems = new List<QcOptionSetItem>();

        // process new candidates
        foreach (var newItem in newCandidates)
        {
            var sig = GetOptSelSignature(newItem);
            if (IsKnownSignature(sig, existingLookup))
            {
                // the existing item is kept as-is apart from its stale flag, and the new candidate
                // is discarded.
                var existing = existingLookup[sig];
                existing.IsStale = false;
                result.AllItems.Add(existing);
                result.PreservedCount++;
                matchedSigs.Add(sig);
            }
            else
            {
                newItem.Status = QcReviewStatus.Draft;
                newItem.IsStale = false;
                // a draft is stamped with the current user and the local time when it is created.
                newItem.ReviewedBy = Environment.UserName;
                newItem.ReviewedDate = DateTime.Now;
                unmatchedNewItems.Add(newItem);
                result.NewCount++;
            }
        }

        // mark unmatched existing items as stale
        foreach (var kvp in existingLookup)
        {
            if (!matchedSigs.Contains(kvp.Key))
            {
                kvp.Value.IsStale = true;
                result.AllItems.Add(kvp.Value);
                result.StaleCount++;
            }
        }

        // the list order is preserved, then stale, then new. dedup keeps the earliest code, so
        // existing codes win over new drafts when they clash.
        result.AllItems.AddRange(unmatchedNewItems);

        DeduplicateCodes(result.AllItems);
        return result;
    }

    private static bool IsKnownSignature(string sig, Dictionary<string, QcOptionSetItem> lookup)
    {
        return sig.Length > 0 && lookup.ContainsKey(sig);
    }

    /// <summary>make sure every item has a unique code across the full list.</summary>
    private static void DeduplicateCodes(List<QcOptionSetItem> items)
    {
        LogDebug($"{nameof(QcMergeService)}.{nameof(DeduplicateCodes)}");
        var seen = new Dictionary<string, int>(StringComparer.OrdinalIgnoreCase);
        foreach (var item in items)
        {
            if (string.IsNullOrEmpty(item.Code)) continue;

            var baseCode = item.Code;
            var counter = 1;
            var candidate = baseCode;
            // matching ignores case. e.g. A, a, A becomes A, a-2, A-3. items without a code are
            // skipped and may repeat.
            while (seen.ContainsKey(candidate))
            {
                counter++;
                candidate = $"{baseCode}-{counter}";
            }

            item.Code = candidate;
            seen[candidate] = 1;
        }
    }
}
