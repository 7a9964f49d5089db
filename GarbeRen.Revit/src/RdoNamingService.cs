using Autodesk.Revit.DB;
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text.RegularExpressions;

namespace GarbeRen.Revit
{
    /// <summary>
    /// Holder of stateless helpers. Every member is static and nothing is kept between calls.
    /// </summary>
    [StandardModule]
    internal sealed class RdoNamingService
    {
        /// <summary>
        /// Fallback set name, used when an option has no set parameter or its set element cannot be
        /// found.
        /// </summary>
        internal const string UnknownSetName = "Unknown Set";

        internal static string SanitizeOptionName(string rawName)
        {
            Logger.LogDebug($"{nameof(RdoNamingService)}.{nameof(SanitizeOptionName)}");
            if (string.IsNullOrEmpty(rawName))
                return rawName;

            var candidate = rawName;

            // Remove "Primary" suffix indicators (case-insensitive, various bracket styles)
            string[] primaryMarkers = { " [primary]", " (primary)", " <primary>", "[primary]", "(primary)", "<primary>" };
            // Each marker cuts the name at its first match and drops everything after it, so "Roof
            // [Primary] v2" becomes "Roof". The spaced forms come first so the leading space goes
            // with the marker.
            foreach (var marker in primaryMarkers)
            {
                int idx = candidate.IndexOf(marker, StringComparison.OrdinalIgnoreCase);
                if (idx >= 0)
                    candidate = candidate.Substring(0, idx);
            }

            candidate = candidate.Trim();

            // Replace ampersands with AND
            candidate = candidate.Replace("&", "AND");

            // Replace path separators with hyphen BEFORE general sanitisation
            candidate = candidate.Replace("/", "-");
            // Both slash kinds become hyphens, which GenerateCode later turns into underscores.
            candidate = candidate.Replace("\\", "-");

            // Convert angle brackets to parentheses BEFORE general sanitisation
            candidate = candidate.Replace("<", "(").Replace(">", ")");

            // Convert square brackets to parentheses BEFORE general sanitisation
            candidate = candidate.Replace("[", "(").Replace("]", ")");

            // Convert curly braces to parentheses BEFORE general sanitisation
            candidate = candidate.Replace("{", "(").Replace("}", ")");

            // Remove REX name illegal characters
            candidate = Regex.Replace(candidate, @"[#%*?$!'"":`@+|=;~" + Conversions.ToString(Strings.Chr(182)) + "]", "");

            // Collapse multiple spaces left behind by stripping
            candidate = Regex.Replace(candidate, @"\s{2,}", " ");

            // Stripping characters can leave edge spaces, e.g. "Option $" becomes "Option ".
            // Example: "Kitchen & Bath/Layout (Primary)" gives "Kitchen AND Bath-Layout".
            return candidate.Trim();
        }

        /// <summary>
        /// Null or empty input gives "OPT", and so does input with no A-Z letter or digit left.
        /// Codes are not made unique here.
        /// </summary>
        internal static string GenerateCode(string sanitizedName)
        {
            Logger.LogDebug($"{nameof(RdoNamingService)}.{nameof(GenerateCode)}");
            if (string.IsNullOrEmpty(sanitizedName))
                return "OPT";

            // Upper-casing first keeps lower-case letters through the A-Z filter. Accented letters
            // are still dropped.
            var candidate = sanitizedName.ToUpperInvariant();

            // Replace spaces and hyphens with underscores
            candidate = candidate.Replace(" ", "_").Replace("-", "_");

            // Now remove any remaining characters that are not A-Z, 0-9, or _
            candidate = Regex.Replace(candidate, @"[^A-Z0-9_]", "");

            // Collapse multiple underscores
            candidate = Regex.Replace(candidate, @"_+", "_");

            // Trim leading and trailing underscores
            candidate = candidate.Trim('_');

            if (candidate.Length == 0)
                return "OPT";

            // Truncate to 30 characters
            if (candidate.Length > 30)
                candidate = candidate.Substring(0, 30).TrimEnd('_');

            // "Kitchen AND Bath-Layout" gives "KITCHEN_AND_BATH_LAYOUT". Longer results are cut to
            // 30 and then lose trailing underscores, so they can end up shorter than 30.
            return candidate;
        }

        // Option names often collide across source files (e.g. "Primary"). When the sanitised
        // name has already been used, append the sanitised name of the option's set.
        internal static string ComputeDisplayName(Document doc, DesignOption targetOption, HashSet<string> seenNames)
        {
            Logger.LogDebug($"{nameof(RdoNamingService)}.{nameof(ComputeDisplayName)}");
            var name = SanitizeOptionName(targetOption.Name);
            // Add both tests and records the name, so only the first holder of a name keeps it
            // bare.
            if (seenNames.Add(name))
                return name;

            // A missing parameter, or an id that resolves to no element, leaves the set name as
            // UnknownSetName.
            var setParam = targetOption.get_Parameter(BuiltInParameter.OPTION_SET_ID);
            string setName = UnknownSetName;
            if (setParam != null)
            {
                Element setElem = doc.GetElement(setParam.AsElementId());
                if (setElem != null)
                    setName = setElem.Name;
            }

            // The set name is sanitised the same way, e.g. "Primary" in set "Roof / Deck" gives
            // "Primary_Roof - Deck".
            return $"{name}_{SanitizeOptionName(setName)}";
        }

        // Strips a leading discipline/numeric view code from a view name and keeps the
        // descriptive suffix. Names without a recognised code (or with a code but no suffix)
        // are passed through unchanged.
        internal static string NormaliseViewName(string name)
        {
            Logger.LogDebug($"{nameof(RdoNamingService)}.{nameof(NormaliseViewName)}");
            if (string.IsNullOrEmpty(name))
                return name;

            // Form A: <DisciplineLetter><digits>[_-]<Description>   e.g. M3054-01_Cross_Section_C-C
            var m1 = Regex.Match(name, @"^[A-Z]\d+[_\-](.+)$", RegexOptions.IgnoreCase);
            // Only the first letter and its digit run are removed, so the example above gives
            // "01_Cross_Section_C-C". Matching ignores case, so "m12-plan" gives "plan".
            if (m1.Success)
                return m1.Groups[1].Value.Trim();

            // Form B: <Code><whitespace>+<Description>  where Code is >= 6 chars containing >= 1 digit
            //         and is uppercase / numeric / underscore. Excludes short semantic names like
            //         "A1 Plan" (prefix "A1" = 2 chars) and "Level 1" (prefix too short, not uppercase).
            var m2 = Regex.Match(name, @"^([A-Z0-9_]{6,})\s+(.+)$");
            // Unlike Form A this match is case-sensitive, and it is tried only after Form A fails.
            // For example, "3054_01 Roof Plan" gives "Roof Plan".
            if (m2.Success)
            {
                var prefix = m2.Groups[1].Value;
                // A letters-only prefix, as in "SECTION Detail", keeps the whole name.
                if (prefix.Any(c => char.IsDigit(c)))
                    return m2.Groups[2].Value.Trim();
            }

            return name;
        }
    }
}
