/*
 * Merges freshly generated QC option-set candidates with previously stored items by matching each
 * item's signature, which is the combination key of its selectable option codes. MergeQcItems
 * indexes the existing items by signature and keeps an existing item wherever a candidate shares
 * its signature. It marks unmatched existing items stale and appends genuinely new candidates
 * last. DeduplicateCodes then walks the merged list in that order, so earlier items keep their
 * codes and later duplicates gain numeric suffixes.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using GarbeRen.Common.Models;

namespace GarbeRen.Revit.QcOptionSets.Services
{
    class QcMergeService
    {
        /// <summary>
        /// The signature ignores empty codes and options flagged to include all option sets, so
        /// global options never affect matching. A null item or a null option list yields an empty
        /// signature, which MergeQcItems treats as never matching.
        /// </summary>
        internal static string GetOptSelSignature(QcOptionSetItem item)
        {
            Logger.LogDebug($"{nameof(QcMergeService)}.{nameof(GetOptSelSignature)}");
            if (item?.OptSels == null) return "";
            var selectableCodes = item.OptSels
                .Where(os => !string.IsNullOrEmpty(os.Code) && !os.IncludeAllOptSets)
                .Select(os => os.Code);
            return QcOptionSetBuilder.CombinationKey(selectableCodes);
        }

        internal static QcMergeResult MergeQcItems(
            List<QcOptionSetItem> newCandidates,
            List<QcOptionSetItem> existingItems)
        {
            Logger.LogDebug($"{nameof(QcMergeService)}.{nameof(MergeQcItems)}");
            var result = new QcMergeResult { AllItems = new List<QcOptionSetItem>() };
            var candidates = newCandidates ?? new List<QcOptionSetItem>();
            var existing = existingItems ?? new List<QcOptionSetItem>();

            // Build lookup: combination_signature -> matching existing item
            var existingLookup = new Dictionary<string, QcOptionSetItem>(StringComparer.OrdinalIgnoreCase);
            // Existing items with an empty signature are left out of the result entirely. When
            // several existing items share a signature, only the first is indexed and the others
            // are dropped.
            foreach (var item in existing)
            {
                var sig = GetOptSelSignature(item);
                if (sig.Length == 0) continue;
                if (IsKnownSignature(sig, existingLookup)) continue;
                existingLookup[sig] = item;
            }

            var matchedSignatures = new HashSet<string>(StringComparer.OrdinalIgnoreCase);
            var genuinelyNew = new List<QcOptionSetItem>();

            // Classify new candidates
            foreach (var item in candidates)
            {
                var sig = GetOptSelSignature(item);
                // On a match, the stored item goes into the result in place of the candidate, and
                // the candidate object itself is discarded.
                if (IsKnownSignature(sig, existingLookup))
                {
                    // Preserve existing item — clear stale flag
                    var existingItem = existingLookup[sig];
                    existingItem.IsStale = false;
                    result.AllItems.Add(existingItem);
                    result.PreservedCount++;
                    matchedSignatures.Add(sig);
                }
                else
                {
                    // Unmatched candidates are stamped as New with the current Windows user name
                    // and the local time.
                    item.Status = QcReviewStatus.New;
                    item.IsStale = false;
                    item.ReviewedBy = Environment.UserName;
                    item.ReviewedDate = DateTime.Now;
                    genuinelyNew.Add(item);
                    result.NewCount++;
                }
            }

            // Find unmatched existing items (stale)
            foreach (var kvp in existingLookup)
            {
                if (!matchedSignatures.Contains(kvp.Key))
                {
                    kvp.Value.IsStale = true;
                    result.AllItems.Add(kvp.Value);
                    result.StaleCount++;
                }
            }

            // Append new items at end
            result.AllItems.AddRange(genuinelyNew);

            // Dedup Code column
            DeduplicateCodes(result.AllItems);

            return result;
        }

        // Only treat a signature as known when it is non-empty and is a key
        // in the lookup.
        private static bool IsKnownSignature(string sig, Dictionary<string, QcOptionSetItem> lookup)
        {
            return sig.Length > 0 && lookup.ContainsKey(sig);
        }

        /// <summary>
        /// Codes are compared case-insensitively, and empty codes are skipped without reserving
        /// anything. For example, the codes A, a and A-2 become A, a-2 and A-2-2: "a" collides with
        /// A and becomes "a-2", then "A-2" collides with that and becomes "A-2-2".
        /// </summary>
        private static void DeduplicateCodes(List<QcOptionSetItem> items)
        {
            Logger.LogDebug($"{nameof(QcMergeService)}.{nameof(DeduplicateCodes)}");
            var usedCodes = new Dictionary<string, int>(StringComparer.OrdinalIgnoreCase);
            foreach (var item in items)
            {
                if (string.IsNullOrEmpty(item.Code)) continue;
                var baseCode = item.Code;
                var suffix = 1;
                var candidate = baseCode;
                while (usedCodes.ContainsKey(candidate))
                {
                    suffix++;
                    candidate = $"{baseCode}-{suffix}";
                }
                item.Code = candidate;
                usedCodes[candidate] = 1;
            }
        }
    }
}
