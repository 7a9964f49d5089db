/*
 * Adds, edits, deletes and fetches option package groups. Listing them takes a flag on inheriting
 * colour from the group.
 */
using GarbeRen.DataIsolation.DTOs;
using System.Collections.Generic;

namespace GarbeRen.DataIsolation.Interfaces;
public interface IOptPackageGroupDao
{

	bool AddOptPackageGroup(OptPackageGroupDto optPackageGroup);
	bool EditOptPackageGroup(OptPackageGroupDto opg, OptPackageGroupDto topg);
	bool DelOptPackageGroup(OptPackageGroupDto opg);
	OptPackageGroupDto GetOptPackageGroup(OptPackageGroupDto opg);
	IList<OptPackageGroupDto> GetOptPackageGroups(bool InheritColorFromGroup);
}
