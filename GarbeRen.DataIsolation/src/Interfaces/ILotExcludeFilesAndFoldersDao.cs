/*
 * Reads and saves two separate FileInfo lists: one for the lot stage and one for post-lot.
 */
using System.Collections.Generic;
using System.IO;

namespace GarbeRen.DataIsolation.Interfaces;
public interface ILotExcludeFilesAndFoldersDao
{
	IList<FileInfo> GetLotExcludeFilesAndFolders();
	void SaveLotExcludeFilesAndFolders(IList<FileInfo> files);
	IList<FileInfo> GetPostLotExcludeFilesAndFolders();
	void SavePostLotExcludeFilesAndFolders(IList<FileInfo> files);
}
