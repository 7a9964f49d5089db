/*
 * Reads option sets from a loaded XDocument or the default source, by template, by a list of
 * selections or by a contained selection. IncludeOptSels controls whether a set's selections come
 * with it. Sets can be added and deleted one at a time or as a list, and edited one at a time,
 * with boolean results.
 */
using GarbeRen.DataIsolation.DTOs;
using System.Collections.Generic;
using System.Xml.Linq;

namespace GarbeRen.DataIsolation.Interfaces;
public interface IOptSetDao
{
	OptSetDto GetOptSet(XDocument xdoc, OptSetDto optSet);
	OptSetDto GetOptSet(XDocument xdoc, OptSetDto optSet, bool IncludeOptSels);
	OptSetDto GetOptSetBySels(IList<OptSelDto> optSels);
	OptSetDto GetOptSet(OptSetDto optSet, bool IncludeOptSels);
	IList<OptSetDto> GetOptSetsContaining(OptSelDto os);
	IList<OptSetDto> GetOptSets();
	IList<OptSetDto> GetOptSets(XDocument xdoc);
	bool AddOptSet(OptSetDto optSet);
	bool AddOptSets(IList<OptSetDto> optSets);
	bool EditOptSet(OptSetDto ost, OptSetDto tost);
	bool DelOptSet(OptSetDto ost);
	bool DelOptSets(IList<OptSetDto> ostList);
}
