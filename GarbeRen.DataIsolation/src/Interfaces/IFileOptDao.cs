/*
 * Lists, edits, finds and deletes file options. A single option is found either by project
 * information path and file model, or by a guid string.
 */
using GarbeRen.DataIsolation.DTOs;
using System.Collections.Generic;

namespace GarbeRen.DataIsolation.Interfaces;
public interface IFileOptDao
{
	IList<FileOptDto> GetFileOpts();
	bool EditFileOpt(string autodeskProjectInformationPath, FileOptDto fileOpt);
	FileOptDto GetFileOpt(string autodeskProjectInformationPath, FileModelDto fileModel);
	FileOptDto GetFileOpt(string guid);
	void DeleteFileOpt(FileOptDto fileOpt);
}
