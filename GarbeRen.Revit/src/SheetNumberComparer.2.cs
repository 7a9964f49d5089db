/*
 * Orders sheet numbers naturally: runs of digits compare by numeric value, and other characters
 * compare one at a time ignoring case. Null or empty numbers sort first. The shared Instance can
 * be passed to any sort that takes an IComparer<string>.
 */
using System;
using System.Collections.Generic;

namespace GarbeRen.Revit
{
    public class SheetNumberComparer : IComparer<string>
    {
        public static readonly SheetNumberComparer Instance = new SheetNumberComparer();

        public int Compare(string x, string y)
        {
            Logger.LogDebug($"{nameof(SheetNumberComparer)}.{nameof(Compare)}");
            if (string.IsNullOrEmpty(x) && string.IsNullOrEmpty(y)) return 0;
            if (string.IsNullOrEmpty(x)) return -1;
            if (string.IsNullOrEmpty(y)) return 1;

            int ix = 0, iy = 0;
            while (ix < x.Length && iy < y.Length)
            {
                if (char.IsDigit(x[ix]) && char.IsDigit(y[iy]))
                {
                    int startX = ix;
                    while (ix < x.Length && char.IsDigit(x[ix])) ix++;
                    int startY = iy;
                    while (iy < y.Length && char.IsDigit(y[iy])) iy++;

                    // Leading zeros are dropped so that a longer run means a larger number. For
                    // "A10" against "A9", the runs "10" and "9" differ in length, so A10 sorts
                    // after A9; "007" and "7" count as equal and the scan continues.
                    string numA = x.Substring(startX, ix - startX).TrimStart('0');
                    string numB = y.Substring(startY, iy - startY).TrimStart('0');

                    if (numA.Length != numB.Length) return numA.Length.CompareTo(numB.Length);
                    int cmp = string.CompareOrdinal(numA, numB);
                    if (cmp != 0) return cmp;
                }
                else
                {
                    char cx = char.ToUpperInvariant(x[ix]);
                    char cy = char.ToUpperInvariant(y[iy]);
                    if (cx != cy) return cx.CompareTo(cy);
                    ix++;
                    iy++;
                }
            }

            // When one string is a prefix of the other, the one with characters left over sorts
            // later, so "A1" comes before "A1B".
            return (x.Length - ix).CompareTo(y.Length - iy);
        }
    }
}
