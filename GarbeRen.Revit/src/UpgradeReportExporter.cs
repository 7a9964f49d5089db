/*
 * Writes a plain-text report of a solve log's Revit failure messages to a file. ToText keeps only
 * messages that have a description. For each one it lists the severity, default resolution and
 * description, unescaped for reading, then the failing and additional element IDs, escaped. ToFile
 * writes that text as UTF-8 without a byte-order mark, and writes nothing when the text is empty.
 */
using Microsoft.VisualBasic.CompilerServices;

namespace GarbeRen.Revit
{
    public sealed class UpgradeReportExporter
    {
        public UpgradeReportExporter() : base()
        {
        }

        private static string ToText(GarbeRen.Revit.Models.SolveLog report)
        {
            Logger.LogDebug(string.Format("{0}.{1}", "UpgradeReportExporter", "ToText"), null);
            string ToText;
            // An empty string results from a null report, an empty message list (TrueForAll is
            // true on an empty list), or messages that all lack a description. ToFile then skips
            // the file.
            if (report is null)
                ToText = string.Empty;
            else if (report.RevitFailureMessages.TrueForAll(f => string.IsNullOrEmpty(f.Description)))
                ToText = string.Empty;
            else
            {
                var fms = report.RevitFailureMessages.FindAll(f => !string.IsNullOrEmpty(f.Description));
                var sb = new System.Text.StringBuilder();
                sb.Append("PROJECT: ").AppendLine(report.SolvedFilePath);
                foreach (var fm in fms)
                {
                    sb.AppendLine();
                    sb.AppendLine("FAILURE:");
                    sb.Append("- Severity: ").AppendLine(UnescapeForDisplay(fm.Severity));
                    sb.Append("- Default Resolution: ").AppendLine(UnescapeForDisplay(fm.DefaultResolution));
                    sb.Append("- Description: ").AppendLine(UnescapeForDisplay(fm.Description));
                    sb.AppendLine();
                    sb.AppendLine("Failing Objects:");
                    // The heading is written even when the list is empty, leaving it with no
                    // entries.
                    if (fm.FailingElementIds.Count > 0)
                    {
                        foreach (var id in fm.FailingElementIds)
                            sb.Append('[').Append("ID=").Append(Escape(Conversions.ToString(id))).AppendLine("]");
                    }

                    sb.AppendLine();
                    sb.AppendLine("Additional Objects:");
                    if (fm.AdditionalElementIds.Count > 0)
                    {
                        foreach (var id in fm.AdditionalElementIds)
                            sb.Append('[').Append("ID=").Append(Escape(Conversions.ToString(id))).AppendLine("]");
                    }
                }

                // Trailing blank lines from the last block are trimmed and one newline is added
                // back, so the text ends with exactly one line break.
                ToText = sb.ToString().TrimEnd() + System.Environment.NewLine;
            }

            return ToText;
        }

        public static void ToFile(GarbeRen.Revit.Models.SolveLog report, string path)
        {
            Logger.LogDebug(string.Format("{0}.{1}", "UpgradeReportExporter", "ToFile"), null);
            string text = ToText(report);
            // No file is written for an empty report, so any file already at path is left
            // unchanged.
            if (string.IsNullOrEmpty(text))
                return;
            var enc = new System.Text.UTF8Encoding(false);
            System.IO.File.WriteAllText(path, text, enc);
        }

        private static string Escape(string value)
        {
            Logger.LogDebug(string.Format("{0}.{1}", "UpgradeReportExporter", "Escape"), null);
            if (string.IsNullOrEmpty(value))
                return "";
            // Backslashes are doubled first so that the backslashes added by later replacements
            // are not doubled again. CRLF is replaced before LF so that it becomes a single \n.
            // For example, a,b becomes a\,b.
            return value.Replace("\\", "\\\\").Replace(",", "\\,").Replace("[", "\\[").Replace("]", "\\]").Replace("\r\n", "\\n").Replace("\n", "\\n");
        }

        private static string UnescapeForDisplay(string value)
        {
            Logger.LogDebug(string.Format("{0}.{1}", "UpgradeReportExporter", "UnescapeForDisplay"), null);
            if (string.IsNullOrEmpty(value))
                return "";
            string s = value;
            // An escaped backslash pair is first swapped for a tab-delimited placeholder, so a
            // literal backslash followed by n is not read as a newline. For example, the
            // characters a, \, \, n end up as a\n with a real backslash.
            s = s.Replace("\\\\", "\t<BS>\t");
            s = s.Replace("\\n", System.Environment.NewLine).Replace("\\,", ",").Replace("\\[", "[").Replace("\\]", "]");
            s = s.Replace("\t<BS>\t", "\\");
            return s;
        }
    }
}
