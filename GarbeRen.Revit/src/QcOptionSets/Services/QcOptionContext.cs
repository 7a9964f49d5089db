/*
 * flattens option groups into one context: the groups themselves, the options flagged
 * IncludeAllOptSets, and a set of all non-empty option codes, which the adapter passes to the
 * solver.
 */
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq;

using GarbeRen.Common.Models;

using static GarbeRen.Common.Debug.Logger;

namespace GarbeRen.Revit.QcOptionSets.Services;

/// <summary>
/// holds option catalog data.
/// built from the passed-in ObservableCollection of OptGroup; no I/O.
/// </summary>
internal class QcOptionContext
{
    public ObservableCollection<OptGroup> OptGroups { get; set; }
    public List<OptSel> GlobalOptSels { get; set; }
    public HashSet<string> KnownCodes { get; set; }

    internal static QcOptionContext FromOptGroups(ObservableCollection<OptGroup> optGroups)
    {
        LogDebug($"{nameof(QcOptionContext)}.{nameof(FromOptGroups)}");

        // null, not an empty context, is returned here; the adapter treats that as no results.
        if (optGroups == null || optGroups.Count == 0) return null;

        var allOptSels = new List<OptSel>();
        foreach (var og in optGroups)
        {
            if (og.OptSels != null)
                allOptSels.AddRange(og.OptSels);
        }

        // codes are lowercased and also compared ignoring case, so 'AB' and 'ab' count as one
        // known code; OptGroups keeps the same collection instance passed in.
        return new QcOptionContext
        {
            OptGroups = optGroups,
            GlobalOptSels = allOptSels.Where(os => os.IncludeAllOptSets).ToList(),
            KnownCodes = new HashSet<string>(
                allOptSels.Where(os => !string.IsNullOrEmpty(os.Code)).Select(os => os.Code.ToLower()),
                System.StringComparer.OrdinalIgnoreCase)
        };
    }
}
