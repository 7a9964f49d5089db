/*
 * Plain data holders for a conversion report. RdoViewGroupDetail records the outcome for one named
 * view (success, retry, excluded count and reason), and its SkippedElements list gathers
 * RdoElementFailure entries, each naming an element by id, category and reason.
 */
using System.Collections.Generic;
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;


namespace GarbeRen.Revit
{
    public class RdoElementFailure
    {
        /// <summary>
        /// Strings start empty rather than null, so a fresh instance can be formatted or compared
        /// without null checks.
        /// </summary>
        public RdoElementFailure()
        {
            Category = string.Empty;
            Reason = string.Empty;
        }

        public long Id { get; set; }

        public string Category { get; set; }

        public string Reason { get; set; }
    }
    public class RdoViewGroupDetail
    {
        public RdoViewGroupDetail()
        {
            ViewName = string.Empty;
            Succeeded = false;
            WasRetried = false;
            ExcludedCount = 0;
            Reason = string.Empty;
            // The list starts empty, not null, so callers can add skipped elements straight away.
            SkippedElements = new List<RdoElementFailure>();
        }

        public string ViewName { get; set; }

        public bool Succeeded { get; set; }

        public bool WasRetried { get; set; }

        public int ExcludedCount { get; set; }

        public string Reason { get; set; }

        public List<RdoElementFailure> SkippedElements { get; set; }
    }
}
