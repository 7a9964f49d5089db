/*
 * Turns the Revit failure messages of a SolveLog into a plain-text report and writes it to a file.
 * ToText keeps only failures that have a description, unescapes their text fields and escapes
 * their element IDs, and ToFile writes the result only when there is something to report.
 */
using Autodesk.Revit.DB;
using GarbeRen.Revit.Models;
using Microsoft.VisualBasic.CompilerServices;
using System;
using System.IO;
using System.Text;

namespace GarbeRen.Revit;

public sealed class UpgradeReportExporter
{
    private static string ToText(SolveLog report)
    {
        Logger.LogDebug(((nameof(UpgradeReportExporter)) + ".") + (nameof(ToText)));

        if (report is null)
        {
            return string.Empty;
        }

        // A log whose failures all lack a description produces no text, so ToFile creates no file.
        bool noFailMsg = !report.RevitFailureMessages.Exists(f => !string.IsNullOrEmpty(f.Description));
        if (noFailMsg)
        {
            return string.Empty;
        }

        var failMsg = report.RevitFailureMessages.FindAll(f => !string.IsNullOrEmpty(f.Description));

        var sb = new StringBuilder();
        sb.Append("PROJECT: ").AppendLine(report.SolvedFilePath);

        foreach (var failure in failMsg)
        {
            sb.AppendLine();
            sb.AppendLine("FAILURE:");

            sb.Append("- Severity: ").AppendLine(UnescapeForDisplay(failure.Severity));
            sb.Append("- Default Resolution: ").AppendLine(UnescapeForDisplay(failure.DefaultResolution));
            sb.Append("- Description: ").AppendLine(UnescapeForDisplay(failure.Description));

            sb.AppendLine();
            sb.AppendLine("Failing Objects:");
            // Both object headings are written even when their list is empty.
            if (failure.FailingElementIds.Count > 0)
            {
                foreach (var ids in failure.FailingElementIds)
                    sb.Append('[').Append("ID=").Append(Escape(Conversions.ToString(ids))).AppendLine("]");
            }

            sb.AppendLine();
            sb.AppendLine("Additional Objects:");
            if (failure.AdditionalElementIds.Count > 0)
            {
                foreach (var ids in failure.AdditionalElementIds)
                    sb.Append('[').Append("ID=").Append(Escape(Conversions.ToString(ids))).AppendLine("]");
            }
        }

        // TrimEnd drops the blank lines left after the last failure, and exactly one newline then
        // ends the text.
        return sb.ToString().TrimEnd() + Environment.NewLine;
    }

    public static void ToFile(SolveLog report, string path)
    {
        Logger.LogDebug(((nameof(UpgradeReportExporter)) + ".") + (nameof(ToFile)));

        string text = ToText(report);
        if (string.IsNullOrEmpty(text))
        {
            return;
        }

        // Passing false omits the UTF-8 byte order mark, and WriteAllText replaces any existing
        // file at path.
        var utf8NoBom = new UTF8Encoding(false);
        File.WriteAllText(path, text, utf8NoBom);
    }

    private static string Escape(string value)
    {
        Logger.LogDebug(((nameof(UpgradeReportExporter)) + ".") + (nameof(Escape)));

        if (string.IsNullOrEmpty(value)) return "";
        // Backslashes are doubled first so that the ones added by later replacements are not
        // doubled again, and CRLF is handled before LF so it becomes a single \n; for example, a,b
        // becomes a\,b.
        return value
            .Replace("\\", "\\\\")
            .Replace(",", "\\,")
            .Replace("[", "\\[")
            .Replace("]", "\\]")
            .Replace("\r\n", "\\n")
            .Replace("\n", "\\n");
    }

    private static string UnescapeForDisplay(string value)
    {
        Logger.LogDebug(((nameof(UpgradeReportExporter)) + ".") + (nameof(UnescapeForDisplay)));

        if (string.IsNullOrEmpty(value)) return "";
        string s = value;

        // Escaped backslashes are first parked in a tab marker so that \\n stays a literal
        // backslash followed by n rather than a backslash plus newline, and input that already
        // holds the marker also turns into a backslash.
        s = s.Replace("\\\\", "\t<BS>\t");
        s = s.Replace("\\n", Environment.NewLine)
            .Replace("\\,", ",")
            .Replace("\\[", "[")
            .Replace("\\]", "]");
        s = s.Replace("\t<BS>\t", "\\");

        return s;
    }
}
