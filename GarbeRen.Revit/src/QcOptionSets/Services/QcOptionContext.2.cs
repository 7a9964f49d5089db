/*
 * Gathers what the option solver needs from a set of option groups: the groups themselves, every
 * option flagged to apply to all option sets, and the set of non-empty option codes. Null or empty
 * input returns null rather than an empty context, so callers must check for null.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq;
using GarbeRen.Common.Models;

namespace GarbeRen.Revit.QcOptionSets.Services
{
    class QcOptionContext
    {
        public ObservableCollection<OptGroup> OptGroups { get; set; }
        public List<OptSel> GlobalOptSels { get; set; }
        public HashSet<string> KnownCodes { get; set; }

        internal static QcOptionContext FromOptGroups(ObservableCollection<OptGroup> optGroups)
        {
            Logger.LogDebug($"{nameof(QcOptionContext)}.{nameof(FromOptGroups)}");
            if (optGroups == null || optGroups.Count == 0) return null;

            var allOptSels = new List<OptSel>();
            foreach (var optGroup in optGroups)
            {
                if (optGroup.OptSels != null)
                    allOptSels.AddRange(optGroup.OptSels);
            }

            // Codes are lowercased and the set also compares case-insensitively, so a lookup
            // matches whatever the casing of the probe.
            return new QcOptionContext
            {
                OptGroups = optGroups,
                GlobalOptSels = allOptSels.Where(os => os.IncludeAllOptSets).ToList(),
                KnownCodes = new HashSet<string>(
                    allOptSels.Where(os => !string.IsNullOrEmpty(os.Code))
                              .Select(os => os.Code.ToLower()),
                    StringComparer.OrdinalIgnoreCase)
            };
        }
    }
}
