/*
 * Turns a list of QC expressions into new option-set items. The public overload reads the option
 * groups and the already-used combination keys from the lspec file, then delegates to the
 * file-free overload. That overload builds a context and asks the solver for a satisfying option
 * combination for each expression. It skips expressions that cannot be solved, that repeat an
 * earlier key, or that match an existing key. Each kept item takes its code and name from the
 * solver's fingerprint options, falling back to the combination.
 */
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq;
using GarbeRen.Common.Models;
using static GarbeRen.Common.GarbeRenXml;

namespace GarbeRen.Revit.QcOptionSets.Services
{
    public class QcOptionSetAdapter
    {
        public static List<QcOptionSetItem> BuildQcOptionSets(
            List<string> expressions,
            string lspecFile)
        {
            Logger.LogDebug($"{nameof(QcOptionSetAdapter)}.{nameof(BuildQcOptionSets)}");
            // An empty expression list or a blank file path returns an empty list without reading
            // the file.
            if (expressions == null || expressions.Count == 0)
                return new List<QcOptionSetItem>();
            if (string.IsNullOrWhiteSpace(lspecFile))
                return new List<QcOptionSetItem>();

            var optGroups = GetOptGroups(lspecFile, null, null, true);
            var existingKeys = QcOptionSetBuilder.GetExistingCombinationKeys(lspecFile);
            return BuildQcOptionSets(expressions, optGroups, existingKeys);
        }

        // Pure, file-free core. Solves each expression against the supplied option
        // groups and skips combinations whose key already exists in the option sets.
        internal static List<QcOptionSetItem> BuildQcOptionSets(
            List<string> expressions,
            ObservableCollection<OptGroup> optGroups,
            HashSet<string> existingKeys)
        {
            Logger.LogDebug($"{nameof(QcOptionSetAdapter)}.{nameof(BuildQcOptionSets)}(pure)");
            var results = new List<QcOptionSetItem>();
            if (expressions == null || expressions.Count == 0)
                return results;

            var context = QcOptionContext.FromOptGroups(optGroups);
            // A null context means there were no option groups, so no expression can be solved.
            if (context == null) return results;

            var generatedKeys = new HashSet<string>(System.StringComparer.OrdinalIgnoreCase);

            foreach (var expression in expressions)
            {
                List<OptSel> fingerprint = null;
                var combo = QcOptionSetBuilder.TrySolve(
                    expression,
                    context.OptGroups,
                    context.GlobalOptSels,
                    context.KnownCodes,
                    out fingerprint);
                if (combo == null)
                {
                    Logger.LogWarning(
                        $"{nameof(QcOptionSetAdapter)}: no satisfying combination for '{expression}'");
                    continue;
                }
                // The key uses the same filter as QcMergeService.GetOptSelSignature, so these keys
                // compare directly with merge signatures.
                var key = QcOptionSetBuilder.CombinationKey(
                    combo.Where(os => !string.IsNullOrEmpty(os.Code) && !os.IncludeAllOptSets).Select(os => os.Code));

                // The first expression that reaches a key wins, and later expressions with the
                // same key are dropped without logging.
                if (!generatedKeys.Add(key))
                {
                    continue;
                }

                if (existingKeys != null && existingKeys.Contains(key))
                {
                    Logger.LogDebug(
                        $"{nameof(QcOptionSetAdapter)}: '{expression}' resolved to existing option set — excluded");
                    continue;
                }

                // Global options are excluded from the fingerprint. If nothing selectable remains,
                // the combination is used instead. For example, fingerprint options A/Alpha and
                // B/Beta produce the code "A-B" and the name "Alpha, Beta".
                var selectableFp = fingerprint.Where(os => !os.IncludeAllOptSets).ToList();
                if (selectableFp.Count == 0)
                    selectableFp = combo.Where(os => !os.IncludeAllOptSets).ToList();

                var item = new QcOptionSetItem(
                    cd: string.Join("-", selectableFp.Where(os => !string.IsNullOrEmpty(os.Code)).Select(os => os.Code)),
                    nm: string.Join(", ", selectableFp.Where(os => !string.IsNullOrEmpty(os.Name)).Select(os => os.Name)));
                // OptSels holds every non-global option of the combination, even when the
                // fingerprint is narrower. As a result, the item's later signature equals the key
                // computed above.
                item.OptSels = new ObservableCollection<OptSel>(combo.Where(os => !os.IncludeAllOptSets));
                results.Add(item);
            }
            return results;
        }

    }
}
