/*
 * Lists, adds, edits and deletes project file DTOs. Edit names its target by a separate string id.
 */
using System.Collections.Generic;
using GarbeRen.DataIsolation.DTOs;

namespace GarbeRen.DataIsolation.Interfaces;
public interface IRevitProjectFileDao
{
	IList<RevitProjectFileDto> GetRevitProjectFiles();
	void AddProjectFile(RevitProjectFileDto rpf);
	void EditProjectFile(RevitProjectFileDto rpf, string id);
	void DeleteProjectFile(RevitProjectFileDto rpf);
}
