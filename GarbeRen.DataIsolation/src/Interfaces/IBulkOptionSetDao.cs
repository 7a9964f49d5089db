/*
 * Declares one boolean check of an OptSetDto against the project.
 */
using GarbeRen.DataIsolation.DTOs;

namespace GarbeRen.DataIsolation.Interfaces;
public interface IBulkOptionSetDao
{
	bool CheckOptionNotExistInProject(OptSetDto ost);
}
