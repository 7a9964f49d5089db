/*
 * Helpers for solve history text. One strips characters that XML cannot hold, and the other
 * formats timestamps in a fixed pattern under the invariant culture, so output is the same on any
 * machine.
 */
using System.Linq;
using System.Xml;

namespace GarbeRen.DataIsolation.Helpers;
public static class SolveHistoryUtils
{
    public static readonly string TimeFormat = "M/dd/yy HH:mm:ss";

    /// <summary>
    /// Checks each UTF-16 unit alone; surrogate halves fail IsXmlChar, so characters outside the
    /// Basic Multilingual Plane are dropped along with control characters.
    /// </summary>
    public static string RemoveInvalidXmlChars(string text)
    {
        var validXmlChars = text
                .Where(ch => XmlConvert.IsXmlChar(ch))
                .ToArray();

        return new string(validXmlChars);
    }

    public static string FormatSolveLogDateTime(System.DateTime _dt)
    {
        // Invariant culture keeps the separators as "/" and ":" whatever the system locale.
        return _dt.ToString(TimeFormat, System.Globalization.CultureInfo.InvariantCulture);
    }
}
