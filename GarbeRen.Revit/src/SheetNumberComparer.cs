using System;
using System.Collections.Generic;

namespace GarbeRen.Revit
{
    /// <summary>
    /// Compares sheet numbers case-insensitively, treating embedded digit sequences
    /// as numbers rather than strings. This ensures sheets are sorted in the expected
    /// numerical/alphanumeric order that users expect.
    /// 
    /// Examples:
    /// - "SD1.1" comes before "SD1.2" (not after "SD1.10")
    /// - "Sheet2" comes before "Sheet10" (not after "Sheet1")
    /// - "A101" comes before "A201" (not after "A1.1")
    /// - Case insensitive: "abc1" equals "ABC1"
    /// </summary>
    public class SheetNumberComparer : IComparer<string>
    {
        /// <summary>
        /// Compares two sheet numbers using natural sorting that respects embedded numbers.
        /// </summary>
        /// <param name="x">The first sheet number</param>
        /// <param name="y">The second sheet number</param>
        /// <returns>
        /// Negative if x comes before y, zero if equal, positive if x comes after y
        /// </returns>
        public int Compare(string x, string y)
        {
            // Runs on every comparison, so a sort writes one debug entry per comparison.
            Logger.LogDebug($"{nameof(SheetNumberComparer)}.{nameof(Compare)}");

            // Handle null/empty cases
            if (string.IsNullOrEmpty(x) && string.IsNullOrEmpty(y))
                return 0;
            // null and empty sort before any other value and compare equal to each other.
            if (string.IsNullOrEmpty(x))
                return -1;
            if (string.IsNullOrEmpty(y))
                return 1;

            int xIndex = 0, yIndex = 0;

            while (xIndex < x.Length && yIndex < y.Length)
            {
                // If both characters are digits, compare entire numbers
                if (char.IsDigit(x[xIndex]) && char.IsDigit(y[yIndex]))
                {
                    // Extract entire number sequences
                    int xNumStart = xIndex;
                    while (xIndex < x.Length && char.IsDigit(x[xIndex]))
                        xIndex++;

                    int yNumStart = yIndex;
                    while (yIndex < y.Length && char.IsDigit(y[yIndex]))
                        yIndex++;

                    // Parse and compare numbers
                    string xNum = x.Substring(xNumStart, xIndex - xNumStart).TrimStart('0');
                    // Numbers are compared as trimmed digit strings, so runs of any length never
                    // overflow, and a shorter run is smaller. "A007" and "A7" compare as 0, and
                    // "00" trims to empty, equal to "0".
                    string yNum = y.Substring(yNumStart, yIndex - yNumStart).TrimStart('0');

                    // Numbers with different digit counts after trimming zeros
                    if (xNum.Length != yNum.Length)
                        return xNum.Length.CompareTo(yNum.Length);

                    // Compare digit by digit
                    int numCompare = string.CompareOrdinal(xNum, yNum);
                    if (numCompare != 0)
                        return numCompare;
                }
                else
                {
                    // Case-insensitive comparison for non-digit characters
                    char xChar = char.ToUpperInvariant(x[xIndex]);
                    // Uppercased chars compare by code. "." sorts before digits, and a digit sorts
                    // before a letter when only one side is a digit: "A1" < "AB".
                    char yChar = char.ToUpperInvariant(y[yIndex]);

                    if (xChar != yChar)
                        return xChar.CompareTo(yChar);

                    xIndex++;
                    yIndex++;
                }
            }

            // One string is prefix of another, shorter string comes first
            return (x.Length - xIndex).CompareTo(y.Length - yIndex);
        }

        /// <summary>
        /// Singleton instance for reuse
        /// </summary>
        public static readonly SheetNumberComparer Instance = new();
    }
}
