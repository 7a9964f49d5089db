/*
 * Declares add, list, edit and delete operations for AcadSolveRoutineDto records.
 */
using System.Collections.Generic;
using GarbeRen.DataIsolation.DTOs;

namespace GarbeRen.DataIsolation.Interfaces;
public interface IAcadSolveRoutineDao
{
	void AddSolveRoutine(AcadSolveRoutineDto sr);
	IList<AcadSolveRoutineDto> GetSolveRoutines();
	/// <summary>
	/// Edit takes the new data and a separate string id that names the record to change.
	/// </summary>
	void EditSolveRoutine(AcadSolveRoutineDto sr, string id);
	void DeleteSolveRoutine(AcadSolveRoutineDto sr);
}
