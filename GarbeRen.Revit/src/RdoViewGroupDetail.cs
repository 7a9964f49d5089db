using System.Collections.Generic;

namespace GarbeRen.Revit
{
    /// <summary>
    /// Outcome of one group's per-element retry attempt, captured for the post-import summary.
    /// </summary>
    public class RdoViewGroupDetail
    {
        /// <summary>Gets or sets the destination view name.</summary>
        public string ViewName { get; set; }

        /// <summary>Gets or sets a value indicating whether the per-element retry succeeded.</summary>
        public bool Succeeded { get; set; }

        /// <summary>Gets or sets a value indicating whether the per-element retry was triggered.</summary>
        public bool WasRetried { get; set; }

        /// <summary>Gets or sets the number of elements excluded by the per-element retry.</summary>
        public int ExcludedCount { get; set; }

        /// <summary>Gets or sets the overall group failure reason.</summary>
        public string Reason { get; set; }

        /// <summary>Gets or sets the elements that were not copied or were excluded.</summary>
        public List<RdoElementFailure> SkippedElements { get; set; }

        /// <summary>Initialises a new instance of the <see cref="RdoViewGroupDetail"/> class.</summary>
        public RdoViewGroupDetail()
        {
            // Every field starts at a defined value: strings empty, both flags false, and
            // SkippedElements an empty list callers can add to directly. A group counts as failed
            // until Succeeded is set true.
            ViewName = string.Empty;
            Succeeded = false;
            WasRetried = false;
            ExcludedCount = 0;
            Reason = string.Empty;
            SkippedElements = new List<RdoElementFailure>();
        }
    }
}
