using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq;
using GarbeRen.Common;
using GarbeRen.Common.Models;

namespace GarbeRen.Revit.QcOptionSets.Services
{
    /// <summary>
    /// Builds one concrete option combination per condition expression. Every step mutates the same
    /// candidates and constrained lists, so a later step sees what the earlier steps picked.
    /// </summary>
    public class QcOptionSetBuilder
    {
        /// <summary>
        /// A case-insensitive key for a combination, independent of member order.
        /// </summary>
        internal static string CombinationKey(IEnumerable<string> codes)
        {
            Logger.LogDebug($"{nameof(QcOptionSetBuilder)}.{nameof(CombinationKey)}");
            // A null sequence gives an empty key. Callers treat an empty key as no combination.
            // Sorting makes "B","a" and "a","B" both yield "a|B".
            return codes == null ? "" : string.Join("|",
                codes.OrderBy(c => c, StringComparer.OrdinalIgnoreCase));
        }

        /// <summary>
        /// Attempts to build one concrete combination satisfying the expression using
        /// the union OptSels. Returns the solution, or null when there is none.
        /// </summary>
        internal static List<OptSel> TrySolve(string expression, ObservableCollection<OptGroup> optGroups,
            List<OptSel> globalOptSels, HashSet<string> knownCodes, out List<OptSel> constrained)
        {
            Logger.LogDebug($"{nameof(QcOptionSetBuilder)}.{nameof(TrySolve)}");
            // Terms are limited to knownCodes. A code that no opt set uses is neither forced in
            // nor excluded.
            ScopeBoxConditionService.ExtractTerms(expression, knownCodes,
                out HashSet<string> positiveCodes, out HashSet<string> negatedCodes);

            var candidates = new List<OptSel>();
            constrained = new List<OptSel>();

            // A single-select group with two positive terms keeps only its first match, and the
            // later checks decide whether the expression holds.
            foreach (var og in optGroups)
            {
                if (!AddGroupSelection(og, positiveCodes, negatedCodes, candidates, constrained))
                    return null;
            }

            // Globals are added after the groups so that a group pick with the same code wins.
            // Globals are never added to constrained.
            AddGlobalOptSels(globalOptSels, candidates);

            if (SolutionHolds(candidates, expression))
                return candidates;

            // Repair and fallback both mutate candidates in place. The fallback therefore starts
            // from whatever state the repair left, not from the original picks.
            var repaired = TryRepairRuleConflicts(positiveCodes, negatedCodes, candidates,
                constrained, expression);
            if (repaired != null) return repaired;

            return TryBoundedFallback(optGroups, negatedCodes, candidates, constrained, expression);
        }

        /// <summary>
        /// Selects the OptSel(s) for one group. Returns false when the group has no
        /// valid selection.
        /// </summary>
        private static bool AddGroupSelection(OptGroup og, HashSet<string> positiveCodes,
            HashSet<string> negatedCodes, List<OptSel> candidates, List<OptSel> constrained)
        {
            Logger.LogDebug($"{nameof(QcOptionSetBuilder)}.{nameof(AddGroupSelection)}");
            if (og.OptSels == null || og.OptSels.Count == 0) return true;

            // Positive codes are stored lower-cased, so the option code is lowered before the
            // lookup. An option with no code can never match.
            var matched = og.OptSels
                .Where(os => !string.IsNullOrEmpty(os.Code) && positiveCodes.Contains(os.Code.ToLower()))
                .ToList();

            if (matched.Count > 0)
            {
                // For example, "a or b" with a and b in the same single-select group yields two
                // matches. Only one can be picked, so the first is kept and the expression is
                // checked against the full combination afterwards.
                if (!og.MultiSel && matched.Count > 1) matched = matched.Take(1).ToList();
                foreach (var os in matched) { candidates.Add(os); constrained.Add(os); }
                return true;
            }

            ChooseBackfillPick(og, negatedCodes, candidates, constrained);
            return true;
        }

        /// <summary>
        /// Backfills an unconstrained group. When the group holds a negated option,
        /// picks a non-negated coded option, preferring the default; otherwise picks
        /// the default or the first option. Skips groups that require no selection
        /// and carry no authored default.
        /// </summary>
        private static void ChooseBackfillPick(OptGroup og, HashSet<string> negatedCodes,
            List<OptSel> candidates, List<OptSel> constrained)
        {
            Logger.LogDebug($"{nameof(QcOptionSetBuilder)}.{nameof(ChooseBackfillPick)}");
            // A group counts as touched by a negation if any of its coded options is negated. Only
            // then is the default replaced with a non-negated sibling.
            bool anyNegatedOption = og.OptSels.Any(os => !string.IsNullOrEmpty(os.Code) && negatedCodes.Contains(os.Code.ToLower()));
            var groupDefault = og.OptSels.FirstOrDefault(os => os.IsDefault);

            if (anyNegatedOption)
            {
                // This opt-out check comes before the eligibility scan, so an optional group
                // without a default is left empty rather than given a forced pick.
                if (!og.RequireSel && groupDefault == null)
                    return; // group opts out of selection

                var eligible = og.OptSels
                    .Where(os => !string.IsNullOrEmpty(os.Code) && !negatedCodes.Contains(os.Code.ToLower()))
                    .ToList();
                // If every coded option is negated, nothing is picked and the group is left
                // uncovered for the fallback pass to examine.
                var pick = eligible.FirstOrDefault(os => os.IsDefault) ?? eligible.FirstOrDefault();
                if (pick != null) { candidates.Add(pick); constrained.Add(pick); }
                return;
            }

            if (!og.RequireSel && groupDefault == null)
                return; // group opts out of selection

            // This branch runs only when no option in the group is negated. The first option is
            // picked even when it has no code.
            var all = og.OptSels.FirstOrDefault(os => os.IsDefault)
                      ?? og.OptSels[0];
            candidates.Add(all);
            constrained.Add(all);
        }

        private static void AddGlobalOptSels(List<OptSel> globalOptSels, List<OptSel> candidates)
        {
            Logger.LogDebug($"{nameof(QcOptionSetBuilder)}.{nameof(AddGlobalOptSels)}");
            foreach (var gos in globalOptSels)
            {
                // The comparison ignores case, so a global whose code differs only in case from an
                // existing pick is skipped.
                if (!candidates.Any(os => string.Compare(os.Code, gos.Code,
                        StringComparison.OrdinalIgnoreCase) == 0))
                    candidates.Add(gos);
            }
        }

        /// <summary>
        /// True when the candidate combination evaluates the expression as true and
        /// every option's authored rule evaluates as true.
        /// </summary>
        private static bool SolutionHolds(List<OptSel> candidates, string expression)
        {
            Logger.LogDebug($"{nameof(QcOptionSetBuilder)}.{nameof(SolutionHolds)}");
            // The expression is checked first, and each option's authored rule is checked
            // afterwards against the full set.
            return OptionRule.SolveRule(candidates, expression) && RulesHold(candidates);
        }

        /// <summary>
        /// Last resort: tries qualifying options from uncovered groups one at a time,
        /// returning the first addition that leaves the solution holding. Bounded to a
        /// single greedy pass — no backtracking.
        /// </summary>
        private static List<OptSel> TryBoundedFallback(ObservableCollection<OptGroup> optGroups,
            HashSet<string> negatedCodes, List<OptSel> candidates, List<OptSel> constrained,
            string expression)
        {
            Logger.LogDebug($"{nameof(QcOptionSetBuilder)}.{nameof(TryBoundedFallback)}");
            foreach (var og in optGroups)
            {
                if (og.OptSels == null || og.OptSels.Count == 0) continue;
                // Only groups with no candidate at all are extended. A group that already has a
                // pick is never given a second one here.
                if (IsGroupCovered(og, candidates)) continue;

                var solved = TryExtendWithGroup(og, negatedCodes, candidates, constrained, expression);
                if (solved != null) return solved;
            }
            return null;
        }

        private static bool IsGroupCovered(OptGroup og, List<OptSel> candidates)
        {
            Logger.LogDebug($"{nameof(QcOptionSetBuilder)}.{nameof(IsGroupCovered)}");
            // Groups are compared by reference. An option whose OptGroup is a different instance
            // with the same data does not cover the group.
            return candidates.Any(os => os.OptGroup != null && os.OptGroup == og);
        }

        /// <summary>
        /// Adds this group's fallback-eligible options one at a time, keeping the
        /// first addition that leaves the candidate combination solving.
        /// </summary>
        private static List<OptSel> TryExtendWithGroup(OptGroup og, HashSet<string> negatedCodes,
            List<OptSel> candidates, List<OptSel> constrained, string expression)
        {
            Logger.LogDebug($"{nameof(QcOptionSetBuilder)}.{nameof(TryExtendWithGroup)}");
            foreach (var os in og.OptSels)
            {
                if (!IsFallbackEligible(os, negatedCodes)) continue;

                candidates.Add(os);
                if (SolutionHolds(candidates, expression))
                {
                    constrained.Add(os);
                    return candidates;
                }
                // The list is restored before the next sibling is tried, so at most one option per
                // group is ever kept.
                candidates.Remove(os); // doesn't close the gap — undo
            }
            return null;
        }

        /// <summary>
        /// An option is fallback-eligible when it carries a code, is not an all-sets
        /// option, and is not negated by the expression.
        /// </summary>
        private static bool IsFallbackEligible(OptSel os, HashSet<string> negatedCodes)
        {
            Logger.LogDebug($"{nameof(QcOptionSetBuilder)}.{nameof(IsFallbackEligible)}");
            if (string.IsNullOrEmpty(os.Code)) return false;
            if (os.IncludeAllOptSets) return false;
            // Negated codes are held lower-cased, which is why the code is lowered before the
            // lookup.
            if (negatedCodes.Contains(os.Code.ToLower())) return false;
            return true;
        }

        /// <summary>
        /// True when the code was matched as a positive expression term.
        /// </summary>
        private static bool IsPositiveMatch(OptSel os, HashSet<string> positiveCodes)
        {
            Logger.LogDebug($"{nameof(QcOptionSetBuilder)}.{nameof(IsPositiveMatch)}");
            return !string.IsNullOrEmpty(os.Code) && positiveCodes.Contains(os.Code.ToLower());
        }

        /// <summary>
        /// Replaces a candidate with a fallback-eligible sibling of the same group that
        /// has not been swapped out yet, or drops it when its group requires no
        /// selection. Returns false when neither is possible.
        /// </summary>
        private static bool TrySwapCandidate(OptSel os, HashSet<string> negatedCodes,
            List<OptSel> candidates, List<OptSel> constrained, HashSet<OptSel> swappedOut)
        {
            Logger.LogDebug($"{nameof(QcOptionSetBuilder)}.{nameof(TrySwapCandidate)}");
            var og = os.OptGroup;
            if (og == null || og.OptSels == null) return false;

            foreach (var sibling in og.OptSels)
            {
                // Siblings already swapped out are skipped, so an option is never restored once
                // removed. This keeps the repair from cycling between two options.
                if (sibling == os) continue;
                if (!IsFallbackEligible(sibling, negatedCodes)) continue;
                if (swappedOut.Contains(sibling)) continue;

                // The replacement is appended at the end of the list, so candidate order changes
                // across repairs. This is harmless because combination keys are built by sorting.
                candidates.Remove(os);
                constrained.Remove(os);
                candidates.Add(sibling);
                constrained.Add(sibling);
                swappedOut.Add(os);
                return true;
            }

            // Dropping is tried only after every sibling has been refused, so an optional group
            // keeps a pick whenever one is available.
            if (!og.RequireSel)
            {
                candidates.Remove(os);
                constrained.Remove(os);
                swappedOut.Add(os);
                return true;
            }

            return false;
        }

        /// <summary>
        /// When the candidate combination does not hold, swaps non-positive backfill
        /// picks for eligible sibling options of their groups, one per pass, and
        /// re-checks the whole combination. Bounded to one pass per candidate — no
        /// backtracking. Returns null when no bounded swap sequence closes the gap.
        /// </summary>
        private static List<OptSel> TryRepairRuleConflicts(HashSet<string> positiveCodes,
            HashSet<string> negatedCodes, List<OptSel> candidates,
            List<OptSel> constrained, string expression)
        {
            Logger.LogDebug($"{nameof(QcOptionSetBuilder)}.{nameof(TryRepairRuleConflicts)}");
            var swappedOut = new HashSet<OptSel>();
            // The pass limit is taken before any swaps happen. A drop shrinks the list but does
            // not reduce the number of passes.
            int maxPasses = candidates.Count;

            for (int pass = 0; pass < maxPasses; pass++)
            {
                if (SolutionHolds(candidates, expression))
                    return candidates;

                if (!TrySwapOneBackfill(positiveCodes, negatedCodes, candidates, constrained, swappedOut))
                    break;
            }

            // The final check covers the state left by the last swap, which the loop itself never
            // evaluated.
            return SolutionHolds(candidates, expression) ? candidates : null;
        }

        private static bool TrySwapOneBackfill(HashSet<string> positiveCodes, HashSet<string> negatedCodes,
            List<OptSel> candidates, List<OptSel> constrained, HashSet<OptSel> swappedOut)
        {
            Logger.LogDebug($"{nameof(QcOptionSetBuilder)}.{nameof(TrySwapOneBackfill)}");
            // The loop iterates over a snapshot because TrySwapCandidate edits candidates. Only
            // the first swappable candidate is changed per call.
            foreach (var os in candidates.ToList())
            {
                if (IsPositiveMatch(os, positiveCodes)) continue; // matched expression term — leave it
                if (os.IncludeAllOptSets) continue; // all-sets never needs repair

                if (TrySwapCandidate(os, negatedCodes, candidates, constrained, swappedOut))
                    return true;
            }
            return false;
        }

        /// <summary>
        /// True when every option rule among the candidates evaluates as true.
        /// Checks both the group's rule and the option's own rule, independently —
        /// an option can carry its own rule even when its group has none.
        /// </summary>
        internal static bool RulesHold(List<OptSel> candidates)
        {
            Logger.LogDebug($"{nameof(QcOptionSetBuilder)}.{nameof(RulesHold)}");
            foreach (var os in candidates)
            {
                // The group rule is evaluated once per member option, so a multi-select group with
                // three picks checks the same rule three times.
                if (os.OptGroup != null && !string.IsNullOrEmpty(os.OptGroup.Rule))
                    if (!OptionRule.SolveRule(candidates, os.OptGroup.Rule)) return false;
                if (!string.IsNullOrEmpty(os.Rule))
                    if (!OptionRule.SolveRule(candidates, os.Rule)) return false;
            }
            return true;
        }

        /// <summary>
        /// Returns the case-insensitive combination keys of the lspec's existing
        /// option sets, keyed on each coded, non-all-sets option's Code.
        /// </summary>
        internal static HashSet<string> GetExistingCombinationKeys(string lspecFile)
        {
            Logger.LogDebug($"{nameof(QcOptionSetBuilder)}.{nameof(GetExistingCombinationKeys)}");
            var keys = new HashSet<string>(StringComparer.OrdinalIgnoreCase);
            var optSets = GarbeRenXml.GetOptSets(lspecFile);
            if (optSets == null || optSets.Count == 0) return keys;

            foreach (var optSet in optSets)
            {
                if (optSet.OptSels == null || optSet.OptSels.Count == 0) continue;
                // All-sets and uncoded options are excluded so that the keys line up with the way
                // generated combinations are compared.
                var key = CombinationKey(optSet.OptSels
                    .Where(os => !string.IsNullOrEmpty(os.Code) && !os.IncludeAllOptSets)
                    .Select(os => os.Code));
                // A set made entirely of all-sets or uncoded options yields an empty key and is
                // not recorded.
                if (key.Length > 0) keys.Add(key);
            }
            return keys;
        }
    }
}
