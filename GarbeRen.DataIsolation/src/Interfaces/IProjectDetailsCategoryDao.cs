/*
 * Saves and reads the list of project detail categories for a file the caller names.
 */
using GarbeRen.DataIsolation.DTOs;
using System.Collections.Generic;

namespace GarbeRen.DataIsolation.Interfaces;
public interface IProjectDetailsCategoryDao
{
	void SaveProjectDetails(string filename, IList<ProjectDetailsCategoryDto> cats);
	IList<ProjectDetailsCategoryDto> GetProjectDetails(string filename);
}
