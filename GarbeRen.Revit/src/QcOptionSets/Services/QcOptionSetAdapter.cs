/*
 * turns qc find/must expressions into new draft option set items. the public overload reads option
 * groups and existing combination keys from the lspec file and hands them to the pure overload.
 * that overload solves each expression against a QcOptionContext and keeps only combinations whose
 * key is not repeated within the batch and is not already in the file.
 */
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq;
using GarbeRen.Common;
using GarbeRen.Common.Models;

using static GarbeRen.Common.Debug.Logger;

namespace GarbeRen.Revit.QcOptionSets.Services;

/// <summary>
/// translates qc expressions into new option sets.
/// </summary>
public class QcOptionSetAdapter
{
    public QcOptionSetAdapter()
    {
    }

    /// <summary>
    /// build option sets from qc find/must expressions, reading options and existing keys from the lspec file.
    /// </summary>
    public static List<QcOptionSetItem> BuildQcOptionSets(
        List<string> expressions,
        string lspecFile)
    {
        LogDebug($"{nameof(QcOptionSetAdapter)}.{nameof(BuildQcOptionSets)}");

        // a null or empty expression list or a blank file path returns an empty list before the
        // file is read.
        if (expressions == null || expressions.Count == 0)
            return new List<QcOptionSetItem>();
        if (string.IsNullOrWhiteSpace(lspecFile))
            return new List<QcOptionSetItem>();

        var optGroups = GarbeRenXml.GetOptGroups(lspecFile, null, null, true);
        var existingKeys = QcOptionSetBuilder.GetExistingCombinationKeys(lspecFile);
        return BuildQcOptionSets(expressions, optGroups, existingKeys);
    }

    /// <summary>
    /// pure-data variant: options + existing keys in; QcOptionSetItem list out.
    /// no I/O — testable directly.
    /// </summary>
    internal static List<QcOptionSetItem> BuildQcOptionSets(
        List<string> expressions,
        ObservableCollection<OptGroup> optGroups,
        HashSet<string> existingKeys)
    {
        LogDebug($"{nameof(QcOptionSetAdapter)}.{nameof(BuildQcOptionSets)}(pure)");

        var results = new List<QcOptionSetItem>();
        if (expressions == null || expressions.Count == 0) return results;

        var context = QcOptionContext.FromOptGroups(optGroups);
        // null or empty option groups give no context, so nothing can be solved.
        if (context == null) return results;

        var seenKeys = new HashSet<string>(System.StringComparer.OrdinalIgnoreCase);

        foreach (var expr in expressions)
        {
            List<OptSel> warnings = null;
            var combination = QcOptionSetBuilder.TrySolve(
                expr, context.OptGroups, context.GlobalOptSels,
                context.KnownCodes, out warnings);

            if (combination == null)
            {
                LogWarning($"{nameof(QcOptionSetAdapter)}: no satisfying combination for '{expr}'");
                continue;
            }

            // the key uses only codes of options not flagged IncludeAllOptSets, the same filter
            // QcMergeService applies to its signatures. e.g. a combination of A, B and a global G
            // is keyed on A and B alone.
            var codes = combination.Where(os => !string.IsNullOrEmpty(os.Code) && !os.IncludeAllOptSets).Select(os => os.Code).ToList();
            var key = QcOptionSetBuilder.CombinationKey(codes);

            // the key is recorded before the existing-key check. so a later expression with the
            // same key is dropped here without a log line, even when the first one was excluded as
            // existing.
            if (!seenKeys.Add(key)) continue;

            if (existingKeys != null && existingKeys.Contains(key))
            {
                LogDebug($"{nameof(QcOptionSetAdapter)}: '{expr}' resolved to existing option set — excluded");
                continue;
            }

            // fall back to the full combination when no explicit selections remain
            var ws = warnings.Where(os => !os.IncludeAllOptSets).ToList();
            if (ws.Count == 0)
                ws = combination.Where(os => !os.IncludeAllOptSets).ToList();

            // names join with ', ' and codes with '-', skipping empty ones: options named Red and
            // Large with codes R and L give name 'Red, Large' and code 'R-L'.
            var name = string.Join(", ", ws.Where(os => !string.IsNullOrEmpty(os.Name)).Select(os => os.Name));
            var codeName = string.Join("-", ws.Where(os => !string.IsNullOrEmpty(os.Code)).Select(os => os.Code));
            var item = new QcOptionSetItem(codeName, name);
            // OptSels gets the whole non-global combination, even when name and code come from
            // warnings only.
            item.OptSels = new ObservableCollection<OptSel>(
                combination.Where(os => !os.IncludeAllOptSets));
            results.Add(item);
        }

        return results;
    }
}
