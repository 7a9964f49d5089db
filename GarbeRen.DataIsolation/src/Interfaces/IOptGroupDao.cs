/*
 * Looks up option groups by code, by prefix or by an existing group. Sources are a file path or an
 * already loaded XDocument, and most lookups take an IncludeLinks flag. Groups can also be listed,
 * added, edited and deleted, with boolean results, and an elevation group name can be checked for
 * duplicates.
 */
using GarbeRen.DataIsolation.DTOs;
using System.Collections.Generic;
using System.Xml.Linq;

namespace GarbeRen.DataIsolation.Interfaces;
public interface IOptGroupDao
{
	OptGroupDto GetOptGroupByCode(XDocument xdoc, string code, bool IncludeLinks);
	OptGroupDto GetOptGroupByCode(string path, string code, bool IncludeLinks);
	IList<OptGroupDto> GetOptGroups(IList<OptSelDto> SelList, XDocument xdoc, bool IncludeLinks);
	IList<OptGroupDto> GetOptGroups();
	bool AddOptGroup(OptGroupDto og);
	bool EditOptGroup(OptGroupDto og, OptGroupDto tog);
	bool DelOptGroup(OptGroupDto og);
	OptGroupDto GetOptGroup(string path, OptGroupDto og, bool IncludeLinks);
	OptGroupDto GetOptGroupByPrefix(string prefix, bool IncludeLinks);
	bool CheckDuplicateElevationOptGroup(string name);
}
