using System;
using System.Collections.Generic;
using System.Text;
using GarbeRen.Common;
using GarbeRen.Common.Models;

namespace GarbeRen.Revit.QcOptionSets.Services;

/// <summary>
/// Service for analyzing scope box condition rule expressions.
/// </summary>
public class ScopeBoxConditionService
{
    /// <summary>
    /// Splits a top-level OR rule into distinct branch expressions.
    /// e.g. "A or B or C" → ["A", "B", "C"]
    /// e.g. "(A and B) or C" → ["(A and B)", "C"]
    /// </summary>
    internal static List<string> SplitTopLevelOr(string rule)
    {
        Logger.LogDebug($"{nameof(ScopeBoxConditionService)}.{nameof(SplitTopLevelOr)}", null);
        rule = StripOuterParens(rule);
        var results = new List<string>();
        SplitTokensByTopLevelOr(rule, results);
        // The result is never empty: a rule with no branch text comes back as a single item.
        if (results.Count == 0) results.Add(rule);
        return results;
    }

    /// <summary>
    /// Tokenizes rule by spaces, splits at top-level " or " separators,
    /// and rebuilds branches.
    /// </summary>
    private static void SplitTokensByTopLevelOr(string rule, List<string> results)
    {
        Logger.LogDebug($"{nameof(ScopeBoxConditionService)}.{nameof(SplitTokensByTopLevelOr)}", null);
        int depth = 0;
        var branch = new StringBuilder();

        // Tokens split on single spaces only, so "or" must stand between spaces. "A or(B)" does
        // not split there.
        foreach (string token in rule.Split(' '))
        {
            int prevDepth = depth;
            depth = UpdateParenDepth(token, depth);

            // Both depths must be zero so an "or" inside parentheses stays in its branch. For
            // example, "(A and B) or C" gives "A and B" and "C", each branch with its outer
            // parentheses stripped.
            if (prevDepth == 0 && depth == 0 && string.Equals(token, "or", StringComparison.OrdinalIgnoreCase))
            {
                string b = branch.ToString().Trim();
                if (b.Length > 0) results.Add(StripOuterParens(b));
                branch.Clear();
            }
            else
            {
                if (branch.Length > 0) branch.Append(" ");
                branch.Append(token);
            }
        }

        string remaining = branch.ToString().Trim();
        if (remaining.Length > 0) results.Add(StripOuterParens(remaining));
    }

    /// <summary>
    /// Updates parenthesis depth tracking after processing a token.
    /// </summary>
    private static int UpdateParenDepth(string token, int depth)
    {
        Logger.LogDebug($"{nameof(ScopeBoxConditionService)}.{nameof(UpdateParenDepth)}", null);
        foreach (var c in token)
        {
            if (c == '(') depth++;
            if (c == ')') depth--;
        }

        return depth;
    }

    /// <summary>
    /// Strips enclosing outer parentheses and trims whitespace.
    /// </summary>
    private static string StripOuterParens(string s)
    {
        Logger.LogDebug($"{nameof(ScopeBoxConditionService)}.{nameof(StripOuterParens)}", null);
        s = s.Trim();
        while (s.Length >= 2 && s[0] == '(' && s[s.Length - 1] == ')')
        {
            // This stops for "(A) or (B)": the first parenthesis closes before the end, so
            // removing the outer pair would unbalance the text.
            if (OuterParenClosesEarly(s)) break;
            s = s.Substring(1, s.Length - 2).Trim();
        }

        return s;
    }

    /// <summary>
    /// Checks whether the outer parentheses close before the END of the string.
    /// </summary>
    private static bool OuterParenClosesEarly(string s)
    {
        Logger.LogDebug($"{nameof(ScopeBoxConditionService)}.{nameof(OuterParenClosesEarly)}", null);
        int pd = 0;
        for (int k = 0; k < s.Length - 1; k++)
        {
            if (s[k] == '(') pd++;
            if (s[k] == ')') pd--;
            if (pd == 0 && k < s.Length - 1) return true;
        }

        return false;
    }

    /// <summary>
    /// Extracts positive and negated codes from a rule expression.
    /// Handles NOT/! operators by placing terms in the negated set.
    /// </summary>
    internal static void ExtractTerms(string expression, HashSet<string> knownCodes,
        out HashSet<string> positiveTerms, out HashSet<string> negatedTerms)
    {
        Logger.LogDebug($"{nameof(ScopeBoxConditionService)}.{nameof(ExtractTerms)}", null);
        positiveTerms = new HashSet<string>(StringComparer.OrdinalIgnoreCase);
        negatedTerms = new HashSet<string>(StringComparer.OrdinalIgnoreCase);

        if (string.IsNullOrWhiteSpace(expression))
            return;

        // Parentheses are separators here, so grouping is ignored and a NOT reaches only the next
        // word. "not (A and B)" negates A and leaves B positive.
        var terms = expression.Split(new[] { ' ', '(', ')' }, StringSplitOptions.RemoveEmptyEntries);
        bool pendingNot = false;
        foreach (var t in terms)
        {
            var lower = t.ToLower();
            // "!" counts only as its own word. "!A" is read as the code "!a".
            if (lower == "not" || lower == "!")
            {
                pendingNot = true;
                continue;
            }

            // Operators and constants cancel a pending NOT.
            if (lower == "and" || lower == "or" || lower == "always" || lower == "1=1" || lower == "0=1")
            {
                pendingNot = false;
                continue;
            }

            // Known code check (skipped when no known codes are given)
            if (knownCodes == null || knownCodes.Contains(lower))
            {
                // The known-code lookup uses the lowercased word, so knownCodes must hold
                // lowercase codes unless it compares case-insensitively.
                if (pendingNot)
                    negatedTerms.Add(lower);
                else
                    positiveTerms.Add(lower);
            }

            // This resets even for unknown words, so in "not X A" with X unknown, A stays
            // positive.
            pendingNot = false;
        }
    }

    /// <summary>
    /// Checks if an expression contains both positive and negated terms.
    /// </summary>
    internal static bool IsSelfContradictory(string expression)
    {
        Logger.LogDebug($"{nameof(ScopeBoxConditionService)}.{nameof(IsSelfContradictory)}", null);
        // With no known codes every non-operator word counts. "A and not a" is contradictory
        // because both sets ignore case.
        ExtractTerms(expression, knownCodes: null,
            out var pos, out var neg);
        return pos.Overlaps(neg);
    }
}
