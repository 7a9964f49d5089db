/*
 * Carries the outcome of persisting QC option set items: the items that failed and a total count.
 */
using System.Collections.Generic;
using GarbeRen.Common.Models;

namespace GarbeRen.Revit.QcOptionSets.Services
{
    public class QcPersistResult
    {
        public List<QcOptionSetItem> FailedItems { get; set; }
        public int TotalCount { get; set; }
        /// <summary>
        /// False both when FailedItems is null and when it is empty.
        /// </summary>
        public bool HasFailures => FailedItems != null && FailedItems.Count > 0;
    }

}
