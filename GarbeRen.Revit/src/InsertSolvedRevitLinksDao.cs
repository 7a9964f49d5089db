using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Text.RegularExpressions;
using Autodesk.Revit.DB;
using GarbeRen.Revit.Models;

namespace GarbeRen.Revit;

/// <summary>
/// Reads the solved Revit models kept in an option set's folder under the solved-sets folder.
/// </summary>
public class InsertSolvedRevitLinksDao
{
    /// <summary>Revit's own backups of a model, such as "A.0001.rvt".</summary>
    private static readonly Regex BackupName = new Regex(@"\.\d{4}\.rvt$", RegexOptions.IgnoreCase);

    /// <summary>
    /// One entry per .rvt model in the folder (Revit backups left out). A model that one of the
    /// document's Revit links already points at is listed disabled, so it cannot be linked twice.
    /// </summary>
    public List<SolvedRevitFile> GetSolvedRevitLocalFile(DirectoryInfo osFolder, IList<RevitLinkType> rvtLinks)
    {
        Logger.LogDebug($"{nameof(InsertSolvedRevitLinksDao)}.{nameof(GetSolvedRevitLocalFile)}");

        var linkedPaths = new HashSet<string>(StringComparer.OrdinalIgnoreCase);
        foreach (var rlt in rvtLinks ?? new List<RevitLinkType>())
        {
            if (!rlt.IsExternalFileReference()) continue;
            linkedPaths.Add(ModelPathUtils.ConvertModelPathToUserVisiblePath(rlt.GetExternalFileReference().GetAbsolutePath()));
        }

        var files = new List<SolvedRevitFile>();
        foreach (var fi in osFolder.GetFiles("*.rvt").Where(f => !BackupName.IsMatch(f.Name)))
        {
            var srf = new SolvedRevitLocalFile(fi);
            srf.IsEnabled = !linkedPaths.Contains(fi.FullName);
            files.Add(srf);
        }
        return files;
    }
}
