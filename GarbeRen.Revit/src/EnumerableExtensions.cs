using System.Collections.Generic;

namespace GarbeRen.Revit
{
    /// <summary>
    /// Materialises an enumerable into a new List&lt;T&gt;.
    /// </summary>
    internal static class EnumerableExtensions
    {
        /// <summary>
        /// Not an extension method since arg lacks 'this'; a null arg throws when enumerated.
        /// </summary>
        public static List<T> ToList<T>(System.Collections.Generic.IEnumerable<T> arg)
        {
            var result = new List<T>();
            foreach (var item in arg)
            {
                result.Add(item);
            }
            return result;
        }
    }
}
