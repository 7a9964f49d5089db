/*
 * Turns scope-box interaction data into a list of distinct rule expressions. For each virtual
 * scope box with at least one interacting neighbour, its rule is split at top-level OR into single
 * expressions. Each of those is added on its own, then paired with every expression of each
 * neighbour as an "a and b" string. One case-insensitive seen set, shared across all boxes, drops
 * repeats. Self-contradictory strings are logged and left out. Output order follows allVirtuals,
 * then neighbours.
 */
using System;
using System.Collections.Generic;

namespace GarbeRen.Revit.QcOptionSets.Services;

internal class InteractionExpressionGenerator
{
    public InteractionExpressionGenerator()
    {
    }

    /// <summary>
    /// Returns an empty list when either input is null. A box missing from the map, or with an
    /// empty neighbour list, contributes nothing, not even its standalone expressions.
    /// </summary>
    internal static List<string> GenerateInteractionExpressions(Dictionary<string, List<ScopeBoxInteractionDetector.VirtualScopeBox>> interactions, List<ScopeBoxInteractionDetector.VirtualScopeBox> allVirtuals)
    {
        Logger.LogDebug("InteractionExpressionGenerator.GenerateInteractionExpressions");
        List<string> results = new List<string>();
        // One set covers both standalone and combined strings. A string rejected as contradictory
        // is still marked seen, so it is never tested or logged twice.
        HashSet<string> seen = new HashSet<string>(StringComparer.OrdinalIgnoreCase);
        if (interactions == null || allVirtuals == null) return results;
        foreach (ScopeBoxInteractionDetector.VirtualScopeBox vsb in allVirtuals)
        {
            List<ScopeBoxInteractionDetector.VirtualScopeBox> neighbors = GetInteractingNeighbors(vsb, interactions);
            if (neighbors == null) continue;
            List<string> ownExpressions = ScopeBoxConditionService.SplitTopLevelOr(vsb.Rule);
            AddStandaloneExpressions(ownExpressions, seen, results);
            AddPairwiseCombinations(ownExpressions, neighbors, seen, results);
        }
        Logger.LogInfo($"{nameof(InteractionExpressionGenerator)}: generated {results.Count} expression(s) " + $"from {allVirtuals.Count} virtual scope box(es)");
        return results;
    }

    private static List<ScopeBoxInteractionDetector.VirtualScopeBox> GetInteractingNeighbors(ScopeBoxInteractionDetector.VirtualScopeBox vsb, Dictionary<string, List<ScopeBoxInteractionDetector.VirtualScopeBox>> interactions)
    {
        Logger.LogDebug($"InteractionExpressionGenerator.GetInteractingNeighbors");
        // Null is returned both for a missing key and for an empty list, so the caller has a
        // single case to skip.
        string key = ScopeBoxInteractionDetector.VsbKey(vsb);
        List<ScopeBoxInteractionDetector.VirtualScopeBox> neighbors = null;
        if (!interactions.TryGetValue(key, out neighbors)) return null;
        if (neighbors.Count == 0) return null;
        return neighbors;
    }

    private static void AddStandaloneExpressions(List<string> ownExpressions, HashSet<string> seen, List<string> results)
    {
        Logger.LogDebug($"InteractionExpressionGenerator.AddStandaloneExpressions");
        foreach (string ownExpr in ownExpressions)
        {
            // The seen check comes before the contradiction test, so a repeat is dropped silently
            // even if the first copy was excluded.
            if (!seen.Add(ownExpr)) continue;
            if (ScopeBoxConditionService.IsSelfContradictory(ownExpr))
            {
                Logger.LogWarning($"{nameof(InteractionExpressionGenerator)}: excluded self-contradictory standalone expression '{ownExpr}'");
                continue;
            }
            results.Add(ownExpr);
        }
    }

    private static void AddPairwiseCombinations(List<string> ownExpressions, List<ScopeBoxInteractionDetector.VirtualScopeBox> neighbors, HashSet<string> seen, List<string> results)
    {
        Logger.LogDebug($"InteractionExpressionGenerator.AddPairwiseCombinations");

        // Example: an own rule split into [A, B] and a neighbour split into [C] give "A and C" and
        // "B and C". When that neighbour is processed later with this box as its neighbour, the
        // same pairs come up in swapped order and are dropped as duplicates.
        foreach (ScopeBoxInteractionDetector.VirtualScopeBox neighbor in neighbors)
        {
            List<string> otherExpressions = ScopeBoxConditionService.SplitTopLevelOr(neighbor.Rule);
            foreach (string ownExpr in ownExpressions)
                foreach (string otherExpr in otherExpressions)
                    TryAddCombination(ownExpr, otherExpr, seen, results);
        }
    }

    private static void TryAddCombination(string ownExpr, string otherExpr, HashSet<string> seen, List<string> results)
    {
        string canonical = CanonicalCombination(ownExpr, otherExpr);
        if (!seen.Add(canonical)) return;
        if (ScopeBoxConditionService.IsSelfContradictory(canonical))
        {
            Logger.LogWarning($"{nameof(InteractionExpressionGenerator)}: excluded self-contradictory " + $"combination '{canonical}'");
            return;
        }
        results.Add(canonical);
    }

    /// <summary>
    /// Orders the two parts case-insensitively so that either argument order yields one string. For
    /// example, ("Level2", "level1") compares Level2 after level1 and returns "level1 and Level2".
    /// Equal parts give "a and a".
    /// </summary>
    private static string CanonicalCombination(string a, string b)
    {
        Logger.LogDebug($"InteractionExpressionGenerator.CanonicalCombination");
        return string.Compare(a, b, StringComparison.OrdinalIgnoreCase) <= 0
            ? $"{a} and {b}"
            : $"{b} and {a}";
    }
}
