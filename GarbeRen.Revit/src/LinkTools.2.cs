/*
 * Keeps Revit links in step with option sets: it picks path separators and folder names, reloads
 * DWG links in open documents whose project folder holds a given spec file, and, when an option
 * set's code changes, repoints linked Revit models and rewrites their stored code. Revit link
 * types count only when they carry a valid master set schema entity, whose OptionSetCode field
 * ties them to an option set. The path update matches links by the new code and the metadata
 * update by the old code, so paths are only repointed for links whose metadata already holds the
 * new code. Errors for a single document or link are logged as warnings and the loop goes on.
 */
#region using
using System;
using System.Collections.Generic;
using System.Linq;
using Autodesk.Revit.DB;
using GarbeRen.Common.Models;
using GarbeRen.DataIsolation;
using GarbeRen.DataIsolation.DTOs;
using GarbeRen.DataIsolation.Interfaces;
#endregion
using System.IO;
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;

namespace GarbeRen.Revit;

public static class LinkTools
{
    /// <summary>
    /// Returns "/" if the path holds any forward slash, otherwise a backslash, so a mixed path such
    /// as "C:/a\b" gives "/".
    /// </summary>
    public static string PickSlash(string path)
    {
        Logger.LogDebug($"{nameof(LinkTools)}.{nameof(PickSlash)}");
        var ret = @"\";
        if (path.Contains("/"))
            ret = "/";
        else
            ret = @"\";

        return ret;
    }


    /// <summary>
    /// Removes every occurrence of slash plus linkName, then keeps only the text after the last
    /// remaining slash. For example, "P\Opt1\Link.rvt" with "\" and "Link.rvt" becomes "P\Opt1" and
    /// then "Opt1". If no slash is left, the whole remainder is returned.
    /// </summary>
    public static string GetSubPath(string path, string slash, string linkName)
    {
        Logger.LogDebug($"{nameof(LinkTools)}.{nameof(GetSubPath)}");
        var ret = path.Replace(slash + linkName, "");
        var lastslash = ret.LastIndexOf(slash);
        if (lastslash >= 0) ret = ret.Substring(lastslash + 1, ret.Count() - (lastslash + 1));
        return ret;
    }

    public static void ReloadCADLinksAfterSolvingProject(
        Document doc, string lspecfile, ProjectSettings ps, List<FileModel> dwgLinks)
    {
        Logger.LogDebug($"{nameof(LinkTools)}.{nameof(ReloadCADLinksAfterSolvingProject)}");

        if (ps == null || !ps.ReloadLinkedDrawingsAfterSolve) return;
        var fileToOptionSet = new FileInfo(lspecfile);

        foreach (Document docOpened in doc.Application.Documents)
        {
            try
            {
                var optionSetDirectory = GarbeRenDefaults.GetProjectDir(docOpened);
                // Both folder paths are lowered before the ordinal compare, so only open documents
                // whose project folder matches the spec file's folder in any casing are processed.
                if (Operators.CompareString(fileToOptionSet.DirectoryName.ToLower(), optionSetDirectory.FullName
                        .ToLower(), false) != 0)
                {
                    continue;
                }

                // Each matching document gets its own transaction, because reloading link types
                // changes the document.
                using (var t = new Transaction(docOpened, "Reload Option Set CAD Links"))
                {
                    t.Start();

                    var cadLinks = GetExternalCADLinks(docOpened);
                    ReloadMatchingCADLinks(cadLinks, dwgLinks);

                    t.Commit();
                }
            }
            catch (Exception ex)
            {
                // A failure in one document is logged and the loop moves to the next. A
                // transaction disposed without Commit is rolled back.
                ProjectData.SetProjectError(ex);
                Logger.LogWarning(ex);
                ProjectData.ClearProjectError();
            }
        }
    }

    private static List<CADLinkType> GetExternalCADLinks(Document docOpened)
    {
        Logger.LogDebug($"{nameof(LinkTools)}.{nameof(GetExternalCADLinks)}");

        // Only CAD link types that point to an external file are kept, since the others have no
        // file reference to reload.
        return new FilteredElementCollector(docOpened).OfClass(typeof(CADLinkType))
            .Cast<CADLinkType>()
            .Where(clt => clt.IsExternalFileReference())
            .ToList();
    }

    private static void ReloadMatchingCADLinks(List<CADLinkType> cadLinks, List<FileModel> dwgLinks)
    {
        Logger.LogDebug($"{nameof(LinkTools)}.{nameof(ReloadMatchingCADLinks)}");

        foreach (var cadLinkType in cadLinks)
        {
            foreach (var dwgLink in dwgLinks)
            {
                // The link's absolute path is compared exactly and case-sensitively with each
                // listed file path. The first match reloads the link and breaks, so a link is
                // reloaded only once even if its path is listed twice.
                var cadLinkPath =
                    ModelPathUtils.ConvertModelPathToUserVisiblePath(cadLinkType.GetExternalFileReference()
                        .GetAbsolutePath());

                if (Operators.CompareString(cadLinkPath, dwgLink.FilePath, false) == 0)
                {
                    cadLinkType.Reload();
                    break;
                }
            }
        }
    }

    public static void UpdateRevitLinkTypePaths(Document doc, OptSet oldOptionSet, OptSet newOptionSet)
    {
        Logger.LogDebug($"{nameof(LinkTools)}.{nameof(UpdateRevitLinkTypePaths)}");

        if (oldOptionSet == null || newOptionSet == null)
            throw new ArgumentNullException("OptionSet parameters cannot be null.");

        // An unchanged code means there is nothing to repoint.
        if (Operators.CompareString(oldOptionSet.Code, newOptionSet.Code, false) == 0) return;

        var masterSetSchema = SchemaProvider.MasterSetDataSchema();
        var collector = new FilteredElementCollector(doc);
        collector.OfClass(typeof(RevitLinkType));

        var elements = collector.
            Select(rltTmp => (RevitLinkType)rltTmp).
            Select(rltTmp => new { rltTmp, rltTmpDao = ElementDaoFactory.Create(rltTmp) }).
            Where(a => a.rltTmpDao.GetEntity(masterSetSchema).IsValid()).
            Select(a => a.rltTmp).
            ToList();

        foreach (var rltTmp in elements)
        {
            var rltDao = ElementDaoFactory.Create(rltTmp);
            var metadataEnt = rltDao.GetEntity(masterSetSchema);
            if (!metadataEnt.IsValid()) continue;

            // The code compare ignores case, and only links already tagged with the new code are
            // repointed.
            if (Operators.CompareString(metadataEnt.Get<string>("OptionSetCode").ToLower(), newOptionSet.Code.ToLower(),
                    false) != 0)
            {
                continue;
            }

            var rltExtRef = rltTmp.GetExternalFileReference();
            var rltPath = ModelPathUtils.ConvertModelPathToUserVisiblePath(rltExtRef.GetAbsolutePath());

            // The code is replaced in the option set's own folder and file names only, as the
            // rename on disk does, and the match is case-sensitive unlike the code comparison above.
            var rltDir = Path.GetDirectoryName(rltPath);
            // For example, "D:\P\A1\A1_Model.rvt" with old code "A1" and new code "B2" becomes
            // "D:\P\B2\B2_Model.rvt".
            var updatedPath = Path.Combine(Path.GetDirectoryName(rltDir), Path.GetFileName(rltDir).Replace(oldOptionSet.Code, newOptionSet.Code), Path.GetFileName(rltPath).Replace(oldOptionSet.Code, newOptionSet.Code));

            try
            {
                // The link is reloaded only if the renamed file exists. Otherwise it keeps its old
                // path.
                if (File.Exists(updatedPath)) rltTmp.LoadFrom(ModelPathUtils.ConvertUserVisiblePathToModelPath(updatedPath), null);
            }
            catch (Exception ex)
            {
                ProjectData.SetProjectError(ex);
                Logger.LogWarning(ex);
                ProjectData.ClearProjectError();
            }
        }
    }

    /// <summary>
    /// Retags every master set link whose stored code equals the old code, ignoring case. No
    /// transaction is started here, so the caller must have one open for the changes to be allowed.
    /// </summary>
    public static void UpdateRevitLinkTypeMetadataForRenamedOptionSet(Document doc, OptSet oldOptionSet,
        OptSet newOptionSet)
    {
        Logger.LogDebug($"{nameof(LinkTools)}.{nameof(UpdateRevitLinkTypeMetadataForRenamedOptionSet)}");

        var masterSetSchema = SchemaProvider.MasterSetDataSchema();

        if (Operators.CompareString(oldOptionSet.Code, newOptionSet.Code, false) == 0) return;

        var collector = new FilteredElementCollector(doc);
        collector.OfClass(typeof(RevitLinkType));

        var elements = collector.
            Select(rltTmp => (RevitLinkType)rltTmp).
            Select(rltTmp => new { rltTmp, rltTmpDao = ElementDaoFactory.Create(rltTmp) }).
            Where(a => a.rltTmpDao.GetEntity(masterSetSchema).IsValid()).
            Select(a => a.rltTmp).
            ToList();

        foreach (var rltTmp in elements)
        {
            var rltDao = ElementDaoFactory.Create(rltTmp);
            var metadataEnt = rltDao.GetEntity(masterSetSchema);
            if (!metadataEnt.IsValid()) continue;

            if (Operators.CompareString(metadataEnt.Get<string>("OptionSetCode").ToLower(), oldOptionSet.Code.ToLower(),
                    false) != 0)
            {
                continue;
            }

            // The changed entity is written back to the element through SetEntity.
            metadataEnt.Set("OptionSetCode", newOptionSet.Code);
            rltDao.SetEntity(metadataEnt);
            // The type name is changed by case-sensitive replacement, so "A1 Model" becomes "B2
            // Model", but "a1 Model" keeps its name even though its metadata was retagged.
            rltTmp.Name = rltTmp.Name.Replace(oldOptionSet.Code, newOptionSet.Code);
        }
    }
}
