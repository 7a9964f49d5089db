using System;
using System.Collections.Generic;
using System.Linq;
using System.Text.RegularExpressions;
using Autodesk.Revit.DB;

namespace GarbeRen.Revit;

/// <summary>
/// Text cleanup and field-code generation for Revit Design Option sets.
/// Two jobs:
///  1. SanitizeOptionName — clean an option name so it reads well as a
///     pick_list entry (strip the "[Primary]" Revit marker, remove reserved
///     filter characters, tidy whitespace).
///  2. ComputeDisplayName — if two options end up with the same sanitized
///     name, disambiguate them by appending the option-set name.
/// Plus GenerateCode (display name → a safe field code) and
/// NormaliseViewName (strip "A105_" style code prefixes off view names).
/// </summary>
internal static class RdoNamingService
{
    internal const string UnknownSetName = "Unknown Set";

    // ------------------------------------------------------------------
    // SanitizeOptionName — strip reserved chars, tidy whitespace.
    // ------------------------------------------------------------------
    internal static string SanitizeOptionName(string rawName)
    {
        Logger.LogDebug($"{nameof(RdoNamingService)}.{nameof(SanitizeOptionName)}");

        // A null or empty name is returned as is, so callers can get null back.
        if (string.IsNullOrEmpty(rawName)) return rawName;

        string s = rawName;

        // Step 0: drop the Revit design-option "[Primary]" marker in all its
        // casings/brackets.
        string[] markers = { " [primary]", " (primary)", " <primary>", "[primary]", "(primary)", "<primary>" };
        foreach (string m in markers)
        {
            // The match ignores case, so "[PRIMARY]" and "[Primary]" are both removed.
            int idx = s.IndexOf(m, StringComparison.OrdinalIgnoreCase);
            // Each marker cuts the string at its first match, so anything after "[Primary]" is
            // dropped too. Spaced forms come first so the space before the marker goes with it.
            if (idx >= 0) s = s.Substring(0, idx);
        }
        s = s.Trim();

        // Step 1: character substitutions (replaced BEFORE Step 3 strip).
        s = s.Replace("&", "AND");
        s = s.Replace("/", "-");     // path separator — unusable in an option name
        s = s.Replace("\\", "-");

        // Step 2: bracket substitutions (also before Step 3 strip).
        s = s.Replace("<", "(").Replace(">", ")");
        s = s.Replace("[", "(").Replace("]", ")");
        s = s.Replace("{", "(").Replace("}", ")");

        // Step 3: strip the other reserved / pick_list-unsafe characters.
        string reserved = "#%*?$!'\"" + ":;`@+|=~" + Microsoft.VisualBasic.Strings.Chr(182).ToString(); // Chr(182) = ¶
        // Every reserved character is literal inside a regex character class, so no escaping is
        // needed. Adding "]", "\" or "^" here would change the pattern, but brackets are already
        // mapped to parentheses in Step 2.
        s = Regex.Replace(s, "[" + reserved + "]", "");

        // Step 4: collapse runs of whitespace introduced by deletions.
        s = Regex.Replace(s, "\\s{2,}", " ");

        // Step 5: final trim.
        s = s.Trim();

        return s;
    }

    // ------------------------------------------------------------------
    // GenerateCode — derive a short safe field code from a name.
    // ------------------------------------------------------------------
    internal static string GenerateCode(string sanitizedName)
    {
        Logger.LogDebug($"{nameof(RdoNamingService)}.{nameof(GenerateCode)}");

        // An empty input gives the same "OPT" fallback as a name that strips to nothing, so two
        // such options share a code.
        if (string.IsNullOrEmpty(sanitizedName)) return "OPT";

        // Upper-casing comes first so that the A-Z filter below keeps letters that were typed in
        // lower case.
        string code = sanitizedName.ToUpperInvariant();

        // Turn spaces and dashes into underscores first, so word boundaries
        // survive the character strip below.
        code = code.Replace(" ", "_").Replace("-", "_");

        // Drop everything except A-Z, 0-9 and underscore.
        code = Regex.Replace(code, "[^A-Z0-9_]", "");

        // Collapse runs of underscores (the strip can leave one, e.g.
        // "FOO_&_BAR" → "FOO__BAR" → "FOO_BAR").
        code = Regex.Replace(code, "_+", "_");

        // Trim leading/trailing underscores.
        code = code.Trim('_');

        // Empty-result fallback.
        if (code.Length == 0) return "OPT";

        // Truncate to 30 chars + trim a trailing underscore so truncation never
        // ends in a dangling separator.
        if (code.Length > 30)
            code = code.Substring(0, 30).TrimEnd('_');

        return code;
    }

    // ------------------------------------------------------------------
    // ComputeDisplayName — resolve sanitized-name collisions.
    // ------------------------------------------------------------------
    internal static string ComputeDisplayName(Document doc, DesignOption targetOption, HashSet<string> seenNames)
    {
        Logger.LogDebug($"{nameof(RdoNamingService)}.{nameof(ComputeDisplayName)}");

        string sanitized = SanitizeOptionName(targetOption.Name);

        // First occurrence: keep sanitized.
        if (seenNames.Add(sanitized)) return sanitized;

        // Collision: disambiguate with the option-set name.
        Parameter setParam = targetOption.get_Parameter(BuiltInParameter.OPTION_SET_ID);
        string setName = UnknownSetName;

        if (setParam is not null)
        {
            Element setElem = doc.GetElement(setParam.AsElementId());
            // If the set cannot be resolved, the suffix falls back to "Unknown Set", which is
            // cleaned to the same text.
            if (setElem is not null) setName = setElem.Name;
        }

        // The combined name is not added to seenNames, so two options with the same name in the
        // same set still get the same result.
        return $"{sanitized}_{SanitizeOptionName(setName)}";
    }

    // ------------------------------------------------------------------
    // NormaliseViewName — strip code prefixes off a view name.
    // Returns the name unchanged when no pattern matches.
    // ------------------------------------------------------------------
    internal static string NormaliseViewName(string name)
    {
        Logger.LogDebug($"{nameof(RdoNamingService)}.{nameof(NormaliseViewName)}");

        if (string.IsNullOrEmpty(name)) return name;

        // Primary: letter + digits + separator (A105_, M100-, etc.).
        var codePrefixMatch = Regex.Match(name, @"^[A-Z]\d+[_\-](.+)$", RegexOptions.IgnoreCase);
        if (codePrefixMatch.Success) return codePrefixMatch.Groups[1].Value.Trim();

        // Secondary pattern: CODE (6+ uppercase letter/digit/underscore chars) + spaces + name.
        var larkMatch = Regex.Match(name, @"^([A-Z0-9_]{6,})\s+(.+)$");

        if (larkMatch.Success)
        {
            string codePart = larkMatch.Groups[1].Value;

            // Only strip when the code has at least one digit, so plain
            // uppercase words are left alone.
            if (codePart.Any(char.IsDigit))
                return larkMatch.Groups[2].Value.Trim();
        }

        return name;
    }
}
