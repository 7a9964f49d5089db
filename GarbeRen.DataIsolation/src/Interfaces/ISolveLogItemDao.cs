/*
 * Adds solve items, reads the log date for an item, and saves or reads the whole solve index as a
 * list.
 */
using System;
using System.Collections.Generic;
using GarbeRen.DataIsolation.DTOs;

namespace GarbeRen.DataIsolation.Interfaces;
public interface ISolveLogItemDao
{
	void AddSolveLogItem(SolveItemDto solveItem);
	DateTime GetSolveLogDate(SolveItemDto solveItem);
	void SaveSolveIndex(IList<SolveItemDto> solveItems);
	IList<SolveItemDto> GetSolveIndex();
}
