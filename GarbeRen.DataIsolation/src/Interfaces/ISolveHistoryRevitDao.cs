/*
 * Lists solve logs, purges a given list of them, and updates the history with one log.
 */
using GarbeRen.DataIsolation.DTOs;
using System.Collections.Generic;

namespace GarbeRen.DataIsolation.Interfaces;
public interface ISolveHistoryRevitDao
{
	IList<SolveLogRevitDto> GetSolveLogs();
	void PurgeSolveHistory(IList<SolveLogRevitDto> slgs);
	void UpdateSolveHistory(SolveLogRevitDto slg);
}
