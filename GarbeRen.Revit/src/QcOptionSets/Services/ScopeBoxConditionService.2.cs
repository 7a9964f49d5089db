using System;
using System.Collections.Generic;
using System.Text;
using GarbeRen.Common;
using GarbeRen.Common.Models;

namespace GarbeRen.Revit.QcOptionSets.Services
{
    public class ScopeBoxConditionService
    {

        /// <summary>
        /// Splits a rule at top-level OR operators so each alternative can be
        /// evaluated independently. Outer parentheses that wrap the whole rule
        /// or a whole alternative are stripped.
        /// </summary>
        internal static List<string> SplitTopLevelOr(string rule)
        {
            Logger.LogDebug($"{nameof(ScopeBoxConditionService)}.{nameof(SplitTopLevelOr)}");
            // The whole rule is unwrapped first, so "(a or b)" still splits into two alternatives.
            rule = StripOuterParens(rule);

            var results = new List<string>();
            SplitTokensByTopLevelOr(rule, results);

            // An empty rule produces no pieces. The stripped rule itself is returned so that
            // callers always get at least one entry.
            if (results.Count == 0)
                results.Add(rule);

            return results;
        }

        private static void SplitTokensByTopLevelOr(string rule, List<string> results)
        {
            Logger.LogDebug($"{nameof(ScopeBoxConditionService)}.{nameof(SplitTokensByTopLevelOr)}");
            int depth = 0;
            var sb = new StringBuilder();

            // Tokens split only on spaces, so "or" must stand alone to count. Something like
            // "a)or(b" is never split.
            foreach (var token in rule.Split(' '))
            {
                int prevDepth = depth;
                depth = UpdateParenDepth(token, depth);

                // Both the before and after depths must be zero, so an "or" token that opens or
                // closes a paren is kept as text.
                if (prevDepth == 0 && depth == 0 && token.ToLower() == "or")
                {
                    var piece = sb.ToString().Trim();
                    if (piece.Length > 0)
                        results.Add(StripOuterParens(piece));
                    sb.Clear();
                }
                else
                {
                    if (sb.Length > 0)
                        sb.Append(" ");
                    sb.Append(token);
                }
            }

            var last = sb.ToString().Trim();
            if (last.Length > 0)
                results.Add(StripOuterParens(last));
        }

        private static int UpdateParenDepth(string token, int depth)
        {
            Logger.LogDebug($"{nameof(ScopeBoxConditionService)}.{nameof(UpdateParenDepth)}");
            foreach (var ch in token)
            {
                if (ch == '(') depth++;
                if (ch == ')') depth--;
            }
            return depth;
        }

        /// <summary>Removes balanced outer parentheses, repeatedly.</summary>
        private static string StripOuterParens(string s)
        {
            Logger.LogDebug($"{nameof(ScopeBoxConditionService)}.{nameof(StripOuterParens)}");
            s = s.Trim();
            while (s.Length >= 2 && s[0] == '(' && s[s.Length - 1] == ')')
            {
                // This stops "(a) or (b)" from being reduced to "a) or (b".
                if (OuterParenClosesEarly(s)) break;
                s = s.Substring(1, s.Length - 2).Trim();
            }
            return s;
        }

        /// <summary>
        /// True when the outer opening paren closes before the final character —
        /// e.g. "(A) and (B)" — meaning the parens are not a shared wrapper.
        /// </summary>
        private static bool OuterParenClosesEarly(string s)
        {
            Logger.LogDebug($"{nameof(ScopeBoxConditionService)}.{nameof(OuterParenClosesEarly)}");
            int depth = 0;
            // The scan ends one character before the last one. For "(a)", depth reaches zero only
            // at the final ')', so the parens count as a wrapper.
            for (int i = 0; i < s.Length - 1; i++)
            {
                if (s[i] == '(') depth++;
                if (s[i] == ')') depth--;
                if (depth == 0 && i < s.Length - 1)
                    return true;
            }
            return false;
        }

        /// <summary>
        /// Tokenises an expression and splits its option-code terms into the
        /// positively-matched set and the negated set. A term is negated when
        /// NOT or ! immediately precedes it. Logical and constant words are
        /// ignored; codes are lower-cased and, when knownCodes is supplied,
        /// limited to codes that exist in the opt sets.
        /// </summary>
        internal static void ExtractTerms(string expression, HashSet<string> knownCodes,
            out HashSet<string> positiveTerms, out HashSet<string> negatedTerms)
        {
            Logger.LogDebug($"{nameof(ScopeBoxConditionService)}.{nameof(ExtractTerms)}");
            positiveTerms = new HashSet<string>(StringComparer.OrdinalIgnoreCase);
            negatedTerms = new HashSet<string>(StringComparer.OrdinalIgnoreCase);

            if (string.IsNullOrWhiteSpace(expression)) return;

            // Parens are delimiters here, so "not(x" becomes "not" followed by "x", and the
            // negation carries over to x.
            var tokens = expression.Split(new[] { ' ', '(', ')' },
                StringSplitOptions.RemoveEmptyEntries);

            bool nextNegated = false;
            foreach (var token in tokens)
            {
                var lower = token.ToLower();

                if (lower == "not" || lower == "!")
                {
                    nextNegated = true;
                    continue;
                }

                if (lower == "and" || lower == "or" || lower == "always" || lower == "1=1" || lower == "0=1")
                {
                    // Operators reset negation. In "not and x", x is treated as positive.
                    nextNegated = false;
                    continue;
                }

                if (knownCodes == null || knownCodes.Contains(lower))
                {
                    // The negation flag applies only to the next single term. In "not (x and y)",
                    // only x is negated.
                    if (nextNegated) negatedTerms.Add(lower);
                    else positiveTerms.Add(lower);
                }
                // An unknown code still consumes a pending negation, so it cannot pass on to the
                // following term.
                nextNegated = false;
            }
        }

        /// <summary>
        /// True when a code appears both as a positive and as a negated term
        /// within the same expression (e.g. "x and y and not(x and y)").
        /// </summary>
        internal static bool IsSelfContradictory(string expression)
        {
            Logger.LogDebug($"{nameof(ScopeBoxConditionService)}.{nameof(IsSelfContradictory)}");
            // No known-code filter is applied here, so any word that is not an operator counts
            // toward the overlap check.
            ExtractTerms(expression, null, out var positiveTerms, out var negatedTerms);
            return positiveTerms.Overlaps(negatedTerms);
        }
    }
}
