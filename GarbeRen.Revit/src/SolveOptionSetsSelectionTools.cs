using System;
using System.Collections.ObjectModel;
using GarbeRen.Common.Models;
using GarbeRen.Logging;
using Microsoft.VisualBasic.CompilerServices;

namespace GarbeRen.Revit;

/// <summary>
/// <see cref="SolveOptionSetsSelectionTools"/> provides methods to manage the selection of option sets and their associated groups.
/// </summary>
public class SolveOptionSetsSelectionTools
{
	/// <summary>
	/// Initializes the solve option sets selection tools.
	/// </summary>
	/// <param name="lspecFile">The L-Spec file.</param>
	/// <param name="optGroups">The option groups from the Excel file.
	/// These will be used to help create those in the target L-Spec file.
	/// </param>
	/// <param name="group">The group directly from the L-Spec file.</param>
	/// <param name="groups">Any groups needed to complete the requisite groups.</param>
	public static void InitializeGroups(
		string lspecFile,
		ObservableCollection<OptGroup> optGroups,
		OptSetGroup group,
		ObservableCollection<OptGroup> groups
	)
	{
		Logger.LogDebug($"{nameof(SolveOptionSetsSelectionTools)}.{nameof(InitializeGroups)}");
		group.lspecFile = lspecFile;
		// With groups empty, this first group is named from optGroups[0].
		AddOptSetGroup(optGroups, groups);
	}

	/// <summary>
	/// Adds a new option set group to the specified groups, optionally initializing the name from a corresponding option set.
	/// </summary>
	/// <param name="optGroups">The collection of option sets.</param>
	/// <param name="groups">The collection of option set groups to which the new group will be added.</param>
	public static void AddOptSetGroup(
			 ObservableCollection<OptGroup> optGroups,
	ObservableCollection<OptGroup> groups
	)
	{
		Logger.LogDebug($"{nameof(SolveOptionSetsSelectionTools)}.{nameof(AddOptSetGroup)}");
		OptGroup newGroup = new(false);
		try
		{
			// The new group takes the name of the source entry at the position it will occupy,
			// e.g. with 3 source groups and 1 existing group it is named from optGroups[1]. When
			// no entry exists at that position, the indexer throws, a warning is logged and the
			// group is still added unnamed.
			newGroup.Name = optGroups[groups.Count].Name;
		}
		catch (Exception ex)
		{
			// The Visual Basic runtime error state is set and then cleared around the log, so no
			// error state outlives the catch.
			ProjectData.SetProjectError(ex);
			Exception ex2 = ex;
			Logger.LogWarning(ex2);
			ProjectData.ClearProjectError();
		}
		groups.Add(newGroup);
	}

	/// <summary>
	/// Checks if a new option set group has been added to the main form.
	/// </summary>
	/// <param name="optGroups">Original collection of option sets.</param>
	/// <param name="groups">Collection of option set groups.</param>
	/// <returns><see langword="true"/> if the passed groups are less that the original; otherwise, <see langword="false"/>.</returns>
	public static bool IsAddOptSetGroupAvailable(
		ObservableCollection<OptGroup> optGroups,
		ObservableCollection<OptGroup> groups
	)
	{
		Logger.LogDebug($"{nameof(SolveOptionSetsSelectionTools)}.{nameof(IsAddOptSetGroupAvailable)}");
		if (optGroups.Count < 1)
		{
			return false;
		}
		// Caps groups at one per source entry, so an add allowed by this check always finds a name
		// in AddOptSetGroup.
		if (groups.Count >= optGroups.Count)
		{
			return false;
		}
		return true;
	}

	/// <summary>
	/// Check if removing an OptSet from the first tab is allowed.
	/// </summary>
	/// <param name="groups">Collection of option set groups.</param>
	/// <returns>If the option groups are empty, <see langword="false"/>; otherwise, <see langword="true"/>.</returns>
	public static bool IsRemoveOptSetGroupAvailable(
		ObservableCollection<OptGroup> groups
	)
	{
		Logger.LogDebug($"{nameof(SolveOptionSetsSelectionTools)}.{nameof(IsRemoveOptSetGroupAvailable)}");
		return groups.Count > 0;
	}

	/// <summary>
	/// Removes the last option set group from the collection.
	/// </summary>
	/// <param name="groups">Collection of option set groups.</param>
	/// <param name="reloadAction">The action to reload the form.</param>
	public static void RemoveOptSetGroup(
		ObservableCollection<OptGroup> groups,
		Action? reloadAction
	)
	{
		Logger.LogDebug($"{nameof(SolveOptionSetsSelectionTools)}.{nameof(RemoveOptSetGroup)}");
		if (groups.Count > 0)
		{
			// Only the last group is removed, so earlier groups keep the positions they were named
			// from and the next add reuses the freed source name.
			groups.RemoveAt(groups.Count - 1);
			// Reload runs only when a group was actually removed.
			reloadAction?.Invoke();
		}
	}

	/// <summary>
	/// Toggles the selection state of an <see cref="OptSet"/> group.
	/// </summary>
	/// <param name="osg">The <see cref="OptSetGroup"/> to update.  Must not be <see langword="null"/>.</param>
	/// <exception cref="ArgumentNullException">Thrown when <paramref name="osg"/> is null.</exception>
	public static void ToggleSelectionForOptSetGroup(
		OptSetGroup osg
	)
	{
		Logger.LogDebug($"{nameof(SolveOptionSetsSelectionTools)}.{nameof(ToggleSelectionForOptSetGroup)}");
		if (osg is null)
			throw new ArgumentNullException(nameof(osg), "OptSetGroup cannot be null.");
		// This does not flip IsSelected. It pushes the group's current value to all its sets, so
		// the flag must already hold the new state.
		osg.SelAllSets(osg.IsSelected);
	}

	/// <summary>
	/// Sets the selection state of an <see cref="OptSet"/> group.
	/// </summary>
	/// <param name="osg">The <see cref="OptSetGroup"/> to update.  Must not be <see langword="null"/>.</param>
	/// <param name="isSelected">The new selection state to apply.</param>
	/// <exception cref="ArgumentNullException">Thrown when <paramref name="osg"/> is null.</exception>
	public static void SetSelectionForOptSetGroup(
		OptSetGroup osg,
		bool isSelected
	)
	{
		Logger.LogDebug($"{nameof(SolveOptionSetsSelectionTools)}.{nameof(SetSelectionForOptSetGroup)}");
		if (osg is null)
			throw new ArgumentNullException(nameof(osg), "OptSetGroup cannot be null.");
		osg.SelAllSets(isSelected);
	}

	/// <summary>
	/// Method to set the expand state of all <see cref="OptSet"/>s in the specified <see cref="OptSetGroup"/>.
	/// </summary>
	/// <param name="osg">The <see cref="OptSetGroup"/> whose sets are to be expanded or collapsed.</param>
	/// <param name="expand"><see langword="true"/> to expand all sets; <see langword="false"/> to collapse them.</param>
	/// <exception cref="ArgumentNullException">Thrown when <paramref name="osg"/> is null.</exception>
	public static void SetExpandStateForOptSetGroup(
		OptSetGroup osg,
		bool expand
	)
	{
		Logger.LogDebug($"{nameof(SolveOptionSetsSelectionTools)}.{nameof(SetExpandStateForOptSetGroup)}");
		if (osg is null)
			throw new ArgumentNullException(nameof(osg), "OptSetGroup cannot be null.");
		osg.ExpandAllSets(expand);
	}
}
