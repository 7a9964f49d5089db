/*
 * Finds an option selection from a file path or a loaded XDocument by matching a template DTO. The
 * match is made directly, or by name, abbreviation or number, and most lookups take an
 * includeLinks flag. Selections can also be added, edited and deleted with boolean results. Lists
 * cover all selections, the default option set's selections and the extra selections for a given
 * option set.
 */
using GarbeRen.DataIsolation.DTOs;
using System.Collections.Generic;
using System.Xml.Linq;

namespace GarbeRen.DataIsolation.Interfaces;
public interface IOptSelDao
{
	OptSelDto GetOptSel(string path, OptSelDto osTmp);
	OptSelDto GetOptSel(string path, OptSelDto osTmp, bool includeLinks);
	OptSelDto GetOptSel(XDocument xdoc, OptSelDto osTmp);
	OptSelDto GetOptSel(XDocument xdoc, OptSelDto osTmp, bool includeLinks);
	bool AddOptSel(OptSelDto optSel);
	bool EditOptSel(OptSelDto os, OptSelDto tos);
	bool DelOptSel(OptSelDto os);
	OptSelDto GetOptSelByName(string path, OptSelDto osTmp, bool includeLinks);
	OptSelDto GetOptSelByAbbr(string path, OptSelDto osTmp, bool includeLinks);
	OptSelDto GetOptSelByNumber(string path, OptSelDto osTmp, bool includeLinks);
	IList<OptSelDto> GetOptSels(bool includeLinks);
	IList<OptSelDto> GetDefaultOptSetOptSels(string path, bool includeLinks);
	IList<OptSelDto> GetExtraOptSels(OptSetDto ost);
}
