/*
 * Lists the project details files for a given file as an ObservableCollection, writes a job XML
 * from a SolveLotDto, and reads a job back given an isRevit flag.
 */
using GarbeRen.DataIsolation.DTOs;
using System.Collections.ObjectModel;
using System.IO;

namespace GarbeRen.DataIsolation.Interfaces;
public interface ISolveLotDao
{
	ObservableCollection<ProjectDetailsFileDto> GetProjectDetailsFiles(FileInfo fiApj);
	void CreateJobXml(SolveLotDto solveLot);
	SolveLotDto GetJob(bool isRevit);
}
