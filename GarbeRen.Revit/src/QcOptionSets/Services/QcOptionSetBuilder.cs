using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq;
using GarbeRen.Common;
using GarbeRen.Common.Models;

namespace GarbeRen.Revit.QcOptionSets.Services;

/// <summary>
/// Service layer for QC option set building.
/// Finds option selections that satisfy rule expressions and collects existing combinations.
/// </summary>
public class QcOptionSetBuilder
{
    /// <summary>
    /// Builds a sorted pipe-joined code string for dedup lookups.
    /// </summary>
    internal static string CombinationKey(IEnumerable<string> codes)
    {
        Logger.LogDebug($"{nameof(QcOptionSetBuilder)}.{nameof(CombinationKey)}", null);
        if (codes == null)
            return "";
        // Sorting makes the key order-insensitive while case is kept, so ["B","a"] gives "a|B".
        // Duplicates stay, so ["A","A"] gives "A|A".
        return string.Join("|", codes.OrderBy(c => c, StringComparer.OrdinalIgnoreCase));
    }

    /// <summary>
    /// Core matching logic: for each group, check if any OptSel's code
    /// appears as a positive term in the expression.
    /// If a term is negated (NOT VEF.x), backfill with a different OptSel from the same group.
    /// Returns the OptSels that satisfy the expression, or null if no solution found.
    ///
    /// After initial selection, validates the combined set against scope rule expression
    /// and all per-OptSel rules. When a combination fails, automatically tries supportive
    /// backfills (swapping negated-term-forced codes for compatible alternatives) until
    /// either a valid solution is found or no repair is possible.
    /// This targets forward-looking backfill candidates (same group, not negatedCodes)
    /// when a combination fails validation. Negation codes are always blocked.
    /// </summary>
    internal static List<OptSel>? TrySolve(string expression,
        ObservableCollection<OptGroup> optGroups,
        List<OptSel> globalOptSels,
        HashSet<string> knownCodes,
        out List<OptSel> constrained)
    {
        Logger.LogDebug($"{nameof(QcOptionSetBuilder)}.{nameof(TrySolve)}", null);
        // Extract positive and negated terms from the expression
        ScopeBoxConditionService.ExtractTerms(expression, knownCodes,
            out var positiveCodes, out var negatedCodes);

        var candidates = new List<OptSel>();
        // Assigned before any return because it is an out parameter. It gathers group picks only,
        // never globals.
        constrained = new List<OptSel>();

        // For each group, find matching OptSel by positive term
        foreach (var og in optGroups)
        {
            // One group that cannot be satisfied makes the whole expression unsolvable, so the
            // remaining groups are not visited.
            if (!AddGroupSelection(og, positiveCodes, negatedCodes, candidates, constrained))
                return null;
        }

        // Globals go in after the group picks so their duplicate check sees those picks.
        AddGlobalOptSels(globalOptSels, candidates);

        if (SolutionHolds(candidates, expression))
            return candidates;

        // Initial combination failed — try automatic repair first.
        var repaired = TryRepairRuleConflicts(positiveCodes, negatedCodes, candidates, constrained, expression);
        // Repair edits candidates and constrained in place, and its swaps stay even when it
        // returns null. The fallback below therefore starts from the swapped state, not the
        // initial picks.
        if (repaired != null)
            return repaired;

        // Constructive fallback: try adding one more OptSel per group
        // that isn't already covered, to see if extending gets us forward.
        return TryBoundedFallback(optGroups, negatedCodes, candidates, constrained, expression);
    }

    /// <summary>
    /// Selects OptSels from a single OptGroup based on positive terms in the expression.
    /// If no positive term matches, backfills from the group.
    /// </summary>
    private static bool AddGroupSelection(OptGroup og,
        HashSet<string> positiveCodes,
        HashSet<string> negatedCodes,
        List<OptSel> candidates,
        List<OptSel> constrained)
    {
        Logger.LogDebug($"{nameof(QcOptionSetBuilder)}.{nameof(AddGroupSelection)}", null);
        // A group without options adds nothing and never blocks the solve.
        if (og.OptSels is null || og.OptSels.Count == 0)
            return true; // Empty group — no constraint

        var matchedSels = og.OptSels
            .Where(os => !string.IsNullOrEmpty(os.Code) && positiveCodes.Contains(os.Code.ToLower()))
            .ToList();

        if (matchedSels.Count > 0)
        {
            // A single-select group matched by two positive codes keeps only its first match; the
            // expression is checked against the full combination afterwards. A multi-select group
            // takes every match.
            if (!og.MultiSel && matchedSels.Count > 1)
                matchedSels = matchedSels.Take(1).ToList();
            foreach (var sel in matchedSels)
            {
                candidates.Add(sel);
                constrained.Add(sel);
            }
            return true;
        }

        // No positive term matched — backfill from this group
        ChooseBackfillPick(og, negatedCodes, candidates, constrained);
        return true;
    }

    /// <summary>
    /// Picks the backfill OptSel from a group when no positive term matched.
    /// With negated codes in the group: IsDefault non-negated → any non-negated.
    /// Otherwise: IsDefault → first available.
    /// Only adds to candidates when RequireSel is true or a default exists.
    /// </summary>
    private static void ChooseBackfillPick(OptGroup og,
        HashSet<string> negatedCodes,
        List<OptSel> candidates,
        List<OptSel> constrained)
    {
        Logger.LogDebug($"{nameof(QcOptionSetBuilder)}.{nameof(ChooseBackfillPick)}", null);
        // When any option of the group is negated, the pick must avoid negated codes, so a negated
        // default is passed over.
        var hasNegated = og.OptSels.Any(os => !string.IsNullOrEmpty(os.Code) && negatedCodes.Contains(os.Code.ToLower()));
        var defaultOs = og.OptSels.FirstOrDefault(os => os.IsDefault);

        if (hasNegated)
        {
            // Try non-negated default first, then any non-negated alternative
            if (og.RequireSel || defaultOs != null)
            {
                // Options without a code are never picked here.
                var nonNegated = og.OptSels
                    .Where(os => !string.IsNullOrEmpty(os.Code) && !negatedCodes.Contains(os.Code.ToLower()))
                    .ToList();
                var pick = nonNegated.FirstOrDefault(os => os.IsDefault);
                if (pick == null) pick = nonNegated.FirstOrDefault();
                // Nothing is added when every coded option is negated, even if RequireSel is set.
                // The group is then left uncovered for the fallback.
                if (pick != null)
                {
                    candidates.Add(pick);
                    constrained.Add(pick);
                }
            }
        }
        else
        {
            // An optional group without a default is left empty rather than given an arbitrary
            // pick.
            if (og.RequireSel || defaultOs != null)
            {
                // OptSels[0] is taken as it stands, with no check on its code or
                // IncludeAllOptSets.
                var pick = defaultOs ?? og.OptSels[0];
                candidates.Add(pick);
                constrained.Add(pick);
            }
        }
    }

    /// <summary>
    /// Adds global (ungrouped) OptSels that don't duplicate existing candidates.
    /// </summary>
    private static void AddGlobalOptSels(List<OptSel> globalOptSels, List<OptSel> candidates)
    {
        Logger.LogDebug($"{nameof(QcOptionSetBuilder)}.{nameof(AddGlobalOptSels)}", null);
        foreach (var os in globalOptSels)
        {
            // The comparison is ordinal and case-sensitive, and a null code is read as "". A
            // second uncoded global is therefore skipped once the first is in.
            if (!candidates.Any(c => string.Equals(c.Code ?? "", os.Code ?? "", StringComparison.Ordinal)))
                candidates.Add(os);
        }
    }

    /// <summary>
    /// Validates that the combined candidate set satisfies both:
    /// 1. The scope rule expression via OptionRule.SolveRule()
    /// 2. All per-OptSel rules via RulesHold()
    /// </summary>
    private static bool SolutionHolds(List<OptSel> candidates, string expression)
    {
        Logger.LogDebug($"{nameof(QcOptionSetBuilder)}.{nameof(SolutionHolds)}", null);
        // Per-option rules run only once the scope expression holds.
        return OptionRule.SolveRule(candidates, expression) && RulesHold(candidates);
    }

    /// <summary>
    /// Constructive fallback: for each group not yet covered by the candidates,
    /// tries extending the candidates with one eligible OptSel of that group.
    /// </summary>
    private static List<OptSel>? TryBoundedFallback(ObservableCollection<OptGroup> optGroups,
        HashSet<string> negatedCodes,
        List<OptSel> candidates,
        List<OptSel> constrained,
        string expression)
    {
        Logger.LogDebug($"{nameof(QcOptionSetBuilder)}.{nameof(TryBoundedFallback)}", null);
        foreach (var og in optGroups)
        {
            if (og.OptSels is null || og.OptSels.Count == 0)
                continue;

            // Skip groups already covered by candidates
            if (IsGroupCovered(og, candidates))
                continue;

            // Only groups with no candidate are extended, one group at a time and one option each.
            // Extensions are never combined across groups, and the first success wins.
            var repaired = TryExtendWithGroup(og, negatedCodes, candidates, constrained, expression);
            if (repaired != null)
                return repaired;
        }

        return null;
    }

    /// <summary>
    /// Checks if any candidate belongs to the given OptGroup by object reference.
    /// </summary>
    private static bool IsGroupCovered(OptGroup og, List<OptSel> candidates)
    {
        Logger.LogDebug($"{nameof(QcOptionSetBuilder)}.{nameof(IsGroupCovered)}", null);
        // An option whose OptGroup is an equal but distinct instance leaves og uncovered.
        return candidates.Any(os => ReferenceEquals(os.OptGroup, og));
    }

    /// <summary>
    /// Tries adding one non-negated OptSel from the group to candidates,
    /// checking if the solution now holds. Returns the repaired candidate
    /// list on success, or null if no extension helped.
    /// </summary>
    private static List<OptSel>? TryExtendWithGroup(OptGroup og,
        HashSet<string> negatedCodes,
        List<OptSel> candidates,
        List<OptSel> constrained,
        string expression)
    {
        Logger.LogDebug($"{nameof(QcOptionSetBuilder)}.{nameof(TryExtendWithGroup)}", null);
        foreach (var os in og.OptSels)
        {
            if (!IsFallbackEligible(os, negatedCodes))
                continue;

            // The option is added tentatively and removed again on failure, so candidates is
            // unchanged when null is returned. Constrained grows only on success.
            candidates.Add(os);
            if (SolutionHolds(candidates, expression))
            {
                constrained.Add(os);
                return candidates;
            }

            candidates.Remove(os);
        }

        return null;
    }

    /// <summary>
    /// Checks if the OptSel can be used as a fallback: it has a code,
    /// is not an include-all selection and is not negated in the expression.
    /// </summary>
    private static bool IsFallbackEligible(OptSel os, HashSet<string> negatedCodes)
    {
        Logger.LogDebug($"{nameof(QcOptionSetBuilder)}.{nameof(IsFallbackEligible)}", null);
        if (string.IsNullOrEmpty(os.Code))
            return false;
        if (os.IncludeAllOptSets)
            return false;
        if (negatedCodes.Contains(os.Code.ToLower()))
            return false;
        return true;
    }

    /// <summary>
    /// Checks if the OptSel match is "positive" — its code appears as a non-negated
    /// term in the rule expression.
    /// </summary>
    private static bool IsPositiveMatch(OptSel os, HashSet<string> positiveCodes)
    {
        Logger.LogDebug($"{nameof(QcOptionSetBuilder)}.{nameof(IsPositiveMatch)}", null);
        return !string.IsNullOrEmpty(os.Code) && positiveCodes.Contains(os.Code.ToLower());
    }

    /// <summary>
    /// Tries to swap a single backfill candidate with another OptSel from the same group,
    /// or drops it when the group does not require a selection.
    /// Records the original candidate as swapped out on success.
    /// Returns false if no swap or drop was possible.
    /// </summary>
    private static bool TrySwapCandidate(OptSel os,
        HashSet<string> negatedCodes,
        List<OptSel> candidates,
        List<OptSel> constrained,
        HashSet<OptSel> swappedOut)
    {
        Logger.LogDebug($"{nameof(QcOptionSetBuilder)}.{nameof(TrySwapCandidate)}", null);
        var og = os.OptGroup;
        // Options with no group, or whose group lists no options, can be neither swapped nor
        // dropped.
        if (og == null || og.OptSels == null)
            return false;

        var allSels = og.OptSels;
        foreach (var alt in allSels)
        {
            if (ReferenceEquals(alt, os))
                continue;
            if (!IsFallbackEligible(alt, negatedCodes))
                continue;
            // Skipping options already swapped out keeps a repair from cycling back, e.g. from A
            // to B and back to A.
            if (swappedOut.Contains(alt))
                continue;

            // The first eligible alternative is committed without testing it. The caller's loop
            // re-checks the solution after each swap.
            candidates.Remove(os);
            constrained.Remove(os);
            candidates.Add(alt);
            constrained.Add(alt);
            swappedOut.Add(os);
            return true;
        }

        // Dropping is the last resort and only for groups that do not require a selection.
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
    /// Iterates backfill candidates for one swap. Returns true if a swap was made,
    /// false if no eligible backfill candidates remain.
    /// </summary>
    private static bool TrySwapOneBackfill(HashSet<string> positiveCodes,
        HashSet<string> negatedCodes,
        List<OptSel> candidates,
        List<OptSel> constrained,
        HashSet<OptSel> swappedOut)
    {
        Logger.LogDebug($"{nameof(QcOptionSetBuilder)}.{nameof(TrySwapOneBackfill)}", null);
        // This iterates a snapshot because a swap edits candidates, which would break enumeration
        // of the live list. It stops after the first successful swap.
        foreach (var os in candidates.ToList())
        {
            // Positive matches come from the expression itself and are never swapped.
            if (IsPositiveMatch(os, positiveCodes))
                continue;
            if (os.IncludeAllOptSets)
                continue;

            if (TrySwapCandidate(os, negatedCodes, candidates, constrained, swappedOut))
                return true;
        }

        return false;
    }

    /// <summary>
    /// Iteratively swaps non-positive, non-negated backfill candidates with
    /// alternatives from their group to satisfy all rule constraints.
    /// Returns the repaired candidate list on success, or null if no repair is possible.
    /// </summary>
    private static List<OptSel>? TryRepairRuleConflicts(HashSet<string> positiveCodes,
        HashSet<string> negatedCodes,
        List<OptSel> candidates,
        List<OptSel> constrained,
        string expression)
    {
        Logger.LogDebug($"{nameof(QcOptionSetBuilder)}.{nameof(TryRepairRuleConflicts)}", null);
        var swappedOut = new HashSet<OptSel>();
        // The loop is bounded by the starting candidate count. With 3 candidates it makes up to 3
        // swaps, and the check after the loop judges the last one.
        var maxAttempts = candidates.Count;

        for (int attempt = 0; attempt < maxAttempts; attempt++)
        {
            if (SolutionHolds(candidates, expression))
                return candidates;

            if (!TrySwapOneBackfill(positiveCodes, negatedCodes, candidates, constrained, swappedOut))
                break;
        }

        return SolutionHolds(candidates, expression) ? candidates : null;
    }

    /// <summary>
    /// Checks the OptGroup rules and per-OptSel rules of all candidates.
    /// </summary>
    internal static bool RulesHold(List<OptSel> candidates)
    {
        Logger.LogDebug($"{nameof(QcOptionSetBuilder)}.{nameof(RulesHold)}", null);
        foreach (var os in candidates)
        {
            // OptGroup-level rule
            if (os.OptGroup != null && !string.IsNullOrEmpty(os.OptGroup.Rule))
            {
                // Group rules are judged against the whole candidate set and re-run once per
                // candidate of that group. An empty candidate list holds.
                if (!OptionRule.SolveRule(candidates, os.OptGroup.Rule))
                    return false;
            }
            // Per-OptSel rule
            if (!string.IsNullOrEmpty(os.Rule))
            {
                if (!OptionRule.SolveRule(candidates, os.Rule))
                    return false;
            }
        }

        return true;
    }

    /// <summary>
    /// Collects existing combination keys from the current lspec file.
    /// </summary>
    internal static HashSet<string> GetExistingCombinationKeys(string lspecFile)
    {
        Logger.LogDebug($"{nameof(QcOptionSetBuilder)}.{nameof(GetExistingCombinationKeys)}", null);
        var keys = new HashSet<string>(StringComparer.OrdinalIgnoreCase);

        var optSets = GarbeRenXml.GetOptSets(lspecFile);
        if (optSets == null || optSets.Count == 0)
            return keys;

        foreach (var optSet in optSets)
        {
            if (optSet.OptSels is null || optSet.OptSels.Count == 0)
                continue;
            // Uncoded and include-all options are left out of the key, so sets differing only in
            // those collapse to one key. The case-insensitive set also merges "a|B" and "A|b".
            var key = CombinationKey(
                optSet.OptSels
                    .Where(os => !string.IsNullOrEmpty(os.Code) && !os.IncludeAllOptSets)
                    .Select(os => os.Code));
            // A set with nothing but include-all or uncoded options gives an empty key and is not
            // recorded.
            if (key.Length > 0)
                keys.Add(key);
        }

        return keys;
    }
}
