/*
 * Reads and saves the list of lot exclude folders as DirectoryInfo entries.
 */
using System.Collections.Generic;
using System.IO;

namespace GarbeRen.DataIsolation.Interfaces;
public interface IExcludeFoldersDao
{
	IList<DirectoryInfo> GetLotExcludeFolders();
	void SaveLotExcludeFolders(IList<DirectoryInfo> excludeFolders);
}
