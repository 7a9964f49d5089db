/*
 * Static helpers that manage a growing list of option groups: groups are added one at a time,
 * removed from the end, and bulk-set for selection or expansion across an OptSetGroup's sets. New
 * entries pair with the source list by position, so groups grows in step with optGroups. The
 * availability checks keep that index in range and let remove run only on a non-empty list.
 */
using GarbeRen.Common.Models;
using GarbeRen.Logging;
using System;
using System.Collections.ObjectModel;
using System.Linq;

namespace GarbeRen.Revit
{
    public class SolveOptionSetsSelectionTools
    {
        public static void InitializeGroups(string lspecFile, ObservableCollection<OptGroup> optGroups, OptSetGroup group, ObservableCollection<OptGroup> groups)
        {
            Logger.LogDebug($"{nameof(SolveOptionSetsSelectionTools)}.{nameof(InitializeGroups)}");

            // Stores the path on group, then always appends exactly one group.
            group.lspecFile = lspecFile;

            AddOptSetGroup(optGroups, groups);
        }

        public static void AddOptSetGroup(ObservableCollection<OptGroup> optGroups, ObservableCollection<OptGroup> groups)
        {
            Logger.LogDebug($"{nameof(SolveOptionSetsSelectionTools)}.{nameof(AddOptSetGroup)}");

            OptGroup newOptGroup = new OptGroup(false);

            try
            {
                // The name comes from the source entry at the current count. With 3 optGroups and
                // 1 group, optGroups[1] is read. If groups has already caught up, the index
                // throws, the warning is logged, and the group is added with whatever name the
                // constructor set.
                newOptGroup.Name = optGroups[groups.Count].Name;
            }
            catch (Exception ex)
            {
                Logger.LogWarning(ex);
            }
            groups.Add(newOptGroup);
        }

        public static bool IsAddOptSetGroupAvailable(ObservableCollection<OptGroup> optGroups, ObservableCollection<OptGroup> groups)
        {
            Logger.LogDebug($"{nameof(SolveOptionSetsSelectionTools)}.{nameof(IsAddOptSetGroupAvailable)}");

            if (optGroups.Count < 1) return false;
            // Add stays available only while groups is shorter than optGroups, which keeps the
            // index read in AddOptSetGroup in range.
            if (!(groups.Count < optGroups.Count)) return false;

            return true;
        }

        public static bool IsRemoveOptSetGroupAvailable(ObservableCollection<OptGroup> groups)
        {
            Logger.LogDebug($"{nameof(SolveOptionSetsSelectionTools)}.{nameof(IsRemoveOptSetGroupAvailable)}");

            if (groups.Count > 0) return true;
            return false;
        }

        public static void RemoveOptSetGroup(ObservableCollection<OptGroup> groups, Action reloadAction)
        {
            Logger.LogDebug($"{nameof(SolveOptionSetsSelectionTools)}.{nameof(RemoveOptSetGroup)}");

            if (groups.Count > 0)
            {
                // Only the last group is removed, and reloadAction runs only after an actual
                // removal.
                groups.RemoveAt(groups.Count - 1);
                reloadAction?.Invoke();
            }
        }

        public static void ToggleSelectionForOptSetGroup(OptSetGroup osg)
        {
            Logger.LogDebug($"{nameof(SolveOptionSetsSelectionTools)}.{nameof(ToggleSelectionForOptSetGroup)}");

            if (osg == null)
                throw new ArgumentNullException(nameof(osg), "OptSetGroup cannot be null.");
            // Pushes the group's current IsSelected value down to all its sets; the value itself
            // is not flipped here.
            osg.SelAllSets(osg.IsSelected);
        }

        public static void SetSelectionForOptSetGroup(OptSetGroup osg, bool isSelected)
        {
            Logger.LogDebug($"{nameof(SolveOptionSetsSelectionTools)}.{nameof(SetSelectionForOptSetGroup)}");

            if (osg == null)
                throw new ArgumentNullException(nameof(osg), "OptSetGroup cannot be null.");

            osg.SelAllSets(isSelected);
        }

        public static void SetExpandStateForOptSetGroup(OptSetGroup osg, bool expand)
        {
            Logger.LogDebug($"{nameof(SolveOptionSetsSelectionTools)}.{nameof(SetExpandStateForOptSetGroup)}");

            if (osg == null)
                throw new ArgumentNullException(nameof(osg), "OptSetGroup cannot be null.");

            osg.ExpandAllSets(expand);
        }
    }
}
