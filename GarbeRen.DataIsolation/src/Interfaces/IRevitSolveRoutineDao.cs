/*
 * Has the same list, add, edit and delete shape as IAcadSolveRoutineDao, but for
 * RevitSolveRoutineDto records.
 */
using System.Collections.Generic;
using GarbeRen.DataIsolation.DTOs;

namespace GarbeRen.DataIsolation.Interfaces;
public interface IRevitSolveRoutineDao
{
	IList<RevitSolveRoutineDto> GetSolveRoutines();
	void AddSolveRoutine(RevitSolveRoutineDto sr);
	void EditSolveRoutine(RevitSolveRoutineDto sr, string id);
	void DeleteSolveRoutine(RevitSolveRoutineDto sr);
}
