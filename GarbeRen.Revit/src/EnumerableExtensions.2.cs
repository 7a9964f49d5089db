/*
 * Copies any sequence into a new List<T> by walking its enumerator directly, in source order.
 */
using System.Collections.Generic;
using Microsoft.VisualBasic.CompilerServices;

namespace GarbeRen.Revit
{
    [StandardModule]
    internal sealed class EnumerableExtensions
    {
        /// <summary>
        /// Materializes a sequence into a new List(Of T).
        /// </summary>
        public static List<T> ToList<T>(IEnumerable<T> arg)
        {
            // An empty source returns this list still empty; a null source throws at GetEnumerator
            // before anything is added.
            List<T> result = new List<T>();

            using var enumerator = arg.GetEnumerator();
            while (enumerator.MoveNext())
                result.Add(enumerator.Current);

            // The caller owns the returned list, and it is not tied to the source.
            return result;
        }
    }
}
