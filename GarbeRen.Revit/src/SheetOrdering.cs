using System;
using System.Linq;

namespace GarbeRen.Revit
{
    [Microsoft.VisualBasic.CompilerServices.StandardModule()]
    public sealed class SheetOrdering
    {
        /// <summary>
        /// Builds the sheets shipped through the detail-sheet placement step:
        /// the supplied order (unless empty) followed by the detail sheets,
        /// with the detail sheets slotted at <paramref name="position" />.
        /// <param name="previousOrder">
        /// Order to lay the dispatch's sheets out in - typically the sheets'
        /// existing relative order, so the project's own numbering is kept
        /// and only the detail block's placement changes.
        /// </param>
        /// <param name="detailSheets">The generated detail sheets.</param>
        /// <param name="position">Placement relative to the other sheets.</param>
        /// <param name="afterSheetNumber">
        /// Sheet number to follow for <see cref="DetailSheetInsertPosition.AfterSheet" />
        /// - the anchor must be one of the sheets in the desired order.
        /// </param>
        /// <param name="sheetNumberOf">Sheet number accessor.</param>
        /// <param name="keyOf">
        /// Identity key for de-duplication against the existing sheet set
        /// (for example the full view name, which embeds the number - a
        /// number-only key would mis-classify a generated sheet colliding
        /// with a project line item that shares its number).
        /// </param>
        /// </summary>
        public static System.Collections.Generic.List<T> BuildDesiredOrder<T>(System.Collections.Generic.IList<T> previousOrder, System.Collections.Generic.IList<T> detailSheets, DetailSheetInsertPosition position, string afterSheetNumber, System.Func<T, string> sheetNumberOf, System.Func<T, string> keyOf)
        {
            // Sheets are matched on keyOf, never on sheet number, so two sheets sharing a number
            // but with different keys are both kept.
            Logger.LogDebug(string.Format("{0}.{1}", "SheetOrdering", "BuildDesiredOrder"), null);
            // The first occurrence of each key in previousOrder wins, and later duplicates are
            // dropped. A null previousOrder gives an empty starting order.
            var order = new System.Collections.Generic.List<T>();
            var seen = new System.Collections.Generic.HashSet<string>();
            {
                var sheet = previousOrder;
                if (sheet is object)
                {
                    foreach (var s in sheet)
                    {
                        if (seen.Add(keyOf(s)))
                            order.Add(s);
                    }
                }
            }

            // Detail sheets get their own key set, so a generated sheet already in previousOrder
            // still counts as generated.
            var generated = new System.Collections.Generic.List<T>();
            var generatedSeen = new System.Collections.Generic.HashSet<string>();
            {
                var sheet = detailSheets;
                if (sheet is object)
                {
                    foreach (var s in sheet)
                    {
                        if (generatedSeen.Add(keyOf(s)))
                            generated.Add(s);
                    }
                }
            }

            // With no detail sheets, the de-duplicated previous order is returned as is, whatever
            // position says.
            if (!generated.Any())
                return order;
            // Generated sheets are pulled out of the existing order so each appears exactly once,
            // at the chosen spot. The anchor search below therefore never matches a generated
            // sheet.
            order = order.Where(e => !generatedSeen.Contains(keyOf(e))).ToList();
            // The detail block is always ordered by SheetNumberComparer, regardless of the order
            // it was supplied in.
            generated.Sort((a, b) => SheetNumberComparer.Instance.Compare(sheetNumberOf(a), sheetNumberOf(b)));
            switch (position)
            {
                case DetailSheetInsertPosition.AtStart:
                    {
                        return generated.Concat(order).ToList();
                    }

                case DetailSheetInsertPosition.AfterSheet:
                    {
                        int anchorIndex = -1;
                        // The first sheet whose number matches, ignoring case, is the anchor. A
                        // blank number never matches.
                        if (!string.IsNullOrWhiteSpace(afterSheetNumber))
                            anchorIndex = order.FindIndex(e => string.Equals(sheetNumberOf(e), afterSheetNumber, StringComparison.OrdinalIgnoreCase));
                        if (anchorIndex < 0)
                        {
                            Logger.LogWarning(string.Format("{0}.{1}: ", "SheetOrdering", "BuildDesiredOrder") + string.Format("anchor sheet '{0}' not found in the set; falling back to AtEnd", afterSheetNumber));
                            return order.Concat(generated).ToList();
                        }

                        var result = new System.Collections.Generic.List<T>(order);
                        // Example: order A1, A2, A3 with anchor A2 and detail sheets D1, D2 gives
                        // A1, A2, D1, D2, A3.
                        result.InsertRange(checked(anchorIndex + 1), generated);
                        return result;
                    }

                case DetailSheetInsertPosition.AtEnd:
                    {
                        return order.Concat(generated).ToList();
                    }
            }

            // Any position value not handled above is treated as AtEnd.
            return order.Concat(generated).ToList();
        }
    }
}
