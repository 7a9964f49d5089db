namespace GarbeRen.Revit.QcOptionSets.Services;

using System.Collections.Generic;
using GarbeRen.Common.Models;

/// <summary>
/// Abstraction over the store that persists QC option sets between sessions.
/// </summary>
public interface IQcOptionSetDataService
{
    /// <summary>
    /// Returns every stored QC option set; the view model seeds its collection from this once, in
    /// its constructor.
    /// </summary>
    List<QcOptionSetItem> GetAll();
    bool Add(QcOptionSetItem item);
    bool Edit(QcOptionSetItem oldItem, QcOptionSetItem newItem);
    bool Delete(QcOptionSetItem item);
    bool SaveStatus(QcOptionSetItem item);
}
