using System;
using System.Collections.Generic;
using System.Linq;
using Microsoft.VisualBasic.CompilerServices;

namespace GarbeRen.Revit;

/// <summary>
/// Sheet-ordering logic for a sheet set.
/// 
/// Given the sheets currently in the set, in their current order, and the
/// detail sheets to place with an insert position, this computes the desired
/// final order.
/// </summary>
public static class SheetOrdering
{
    /// <summary>
    /// Builds the desired sheet order.
    /// </summary>
    /// <param name="previousOrder">Sheets currently in the set, in current order.</param>
    /// <param name="detailSheets">Detail sheets to be placed.</param>
    /// <param name="position">AtEnd, AtStart, or AfterSheet (immediately after the sheet identified by afterSheetNumber).</param>
    /// <param name="afterSheetNumber">Sheet number used by <see cref="DetailSheetInsertPosition.AfterSheet"/>; ignored otherwise. If the anchor is not found, the detail sheets are placed at the end.</param>
    /// <param name="sheetNumberOf">Function returning the sheet number of a sheet.</param>
    /// <param name="keyOf">Function returning the key used to remove duplicates.</param>
    /// <returns>
    /// The previous sheets that are not detail sheets, in their previous relative order, with the detail sheets
    /// sorted by SheetNumberComparer.Instance and placed per position; duplicates are removed first-occurrence-wins by keyOf.
    /// </returns>
    public static List<T> BuildDesiredOrder<T>(IList<T> previousOrder, IList<T> detailSheets, DetailSheetInsertPosition position, string afterSheetNumber, Func<T, string> sheetNumberOf, Func<T, string> keyOf)
    {
        Logger.LogDebug("SheetOrdering" + "." + "BuildDesiredOrder");

        // Each sheet is kept at its first occurrence by key; later sheets with the same key are
        // dropped, so the set never holds a sheet twice.
        var result = new List<T>();
        var seen = new HashSet<string>();
        if (previousOrder is not null)
        {
            foreach (var s in previousOrder)
            {
                if (seen.Add(keyOf(s)))
                {
                    result.Add(s);
                }
            }
        }

        var detailSet = new List<T>();
        // This key set also serves as the membership test below that removes detail sheets from
        // the previous order.
        var seenDetail = new HashSet<string>();
        if (detailSheets is not null)
        {
            foreach (var s in detailSheets)
            {
                if (seenDetail.Add(keyOf(s)))
                {
                    detailSet.Add(s);
                }
            }
        }

        // With no detail sheets, the deduplicated previous order is returned unchanged and
        // position is never consulted.
        if (!detailSet.Any())
        {
            return result;
        }

        // Sheets that are not detail sheets keep their previous relative
        // order; detail sheets are sorted by sheet number.
        result = EnumerableExtensions.ToList(result.Where(s => !seenDetail.Contains(keyOf(s))));
        // Sheet numbers are compared with SheetNumberComparer.Instance, not plain string order, so
        // the detail block follows that comparer's ordering.
        detailSet.Sort((a, b) => SheetNumberComparer.Instance.Compare(sheetNumberOf(a), sheetNumberOf(b)));

        switch (position)
        {
            case DetailSheetInsertPosition.AtStart:
                return EnumerableExtensions.ToList(Enumerable.Concat(detailSet, result));
            case DetailSheetInsertPosition.AfterSheet:
                int anchorIndex = -1;
                if (!string.IsNullOrWhiteSpace(afterSheetNumber))
                {
                    // The anchor is looked up only among non-detail sheets, so naming a detail
                    // sheet as the anchor is treated as not found. The match ignores case, and the
                    // first match wins.
                    anchorIndex = result.FindIndex(e => string.Equals(sheetNumberOf(e), afterSheetNumber, StringComparison.OrdinalIgnoreCase));
                }

                if (anchorIndex < 0)
                {
                    Logger.LogWarning("SheetOrdering" + "." + "BuildDesiredOrder" + ": " + $"anchor sheet '{afterSheetNumber}' not found in the set; falling back to AtEnd");
                    return EnumerableExtensions.ToList(Enumerable.Concat(result, detailSet));
                }

                var output = new List<T>(result);
                // Inserting at anchorIndex + 1 places the block right after the anchor; for
                // example, with anchor "A2" at index 1 in [A1, A2, A3], details land at indices 2
                // onward, before A3.
                output.InsertRange(checked(anchorIndex + 1), detailSet);
                return output;
            default:
                // AtEnd and any value not listed above both append the detail sheets after the
                // other sheets.
                return EnumerableExtensions.ToList(Enumerable.Concat(result, detailSet));
        }
    }
}
