namespace GarbeRen.Revit
{
    /// <summary>
    /// One element that was not copied or was excluded during a view group copy.
    /// </summary>
    public class RdoElementFailure
    {
        /// <summary>Gets or sets the original source element id.</summary>
        public long Id { get; set; }

        /// <summary>Gets or sets the element category name.</summary>
        public string Category { get; set; }

        /// <summary>Gets or sets the failure reason as text.</summary>
        public string Reason { get; set; }

        /// <summary>Initialises a new instance of the <see cref="RdoElementFailure"/> class.</summary>
        public RdoElementFailure()
        {
            // Category and Reason start empty rather than null, so summaries can print them
            // without null checks; Id stays 0 until set.
            Category = string.Empty;
            Reason = string.Empty;
        }
    }
}
