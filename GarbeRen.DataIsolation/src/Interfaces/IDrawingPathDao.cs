/*
 * Keeps option sets and option selections per drawing, keyed by the dwgPath string that every
 * method takes.
 */
using GarbeRen.DataIsolation.DTOs;
using System.Collections.Generic;

namespace GarbeRen.DataIsolation.Interfaces;
public interface IDrawingPathDao
{
	bool AddDwg(string dwgPath);
	/// <summary>
	/// Returns the resulting OptSetDto rather than a boolean, unlike the other add and save methods
	/// here.
	/// </summary>
	OptSetDto AddDwgOptSet(string dwgPath, IList<OptSelDto> optSels);
	IList<OptSetDto> GetDwgOptSets(string dwgPath);
	bool SaveDwgOptSets(string dwgPath, IList<OptSetDto> optSets);
	IList<OptSelDto> GetDwgOptSels(string dwgPath);
	bool SaveDwgOptSels(string dwgPath, IList<OptSelDto> optSels);
	/// <summary>
	/// GetDwg returns a bool, not drawing data.
	/// </summary>
	bool GetDwg(string dwgPath);
}
