using System;
using System.Collections;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using Autodesk.Revit;
using Autodesk.Revit.DB;
using Autodesk.Revit.DB.ExtensibleStorage;
using Autodesk.Revit.UI;
using GarbeRen.Common;
using GarbeRen.Common.Models;
using GarbeRen.DataIsolation.Interfaces;
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;
namespace GarbeRen.Revit;

/// <summary>
/// LinkTools class contains utility methods for managing link types and paths in Revit.
/// It includes methods for picking slashes in paths, extracting subpaths, and reloading linked CAD files.
/// </summary>

public sealed class LinkTools
{
    /// <summary>
    /// Determines the appropriate slash character to use in a file path based on its content.
    /// </summary>
    /// <remarks>This method checks the provided path for the presence of a forward slash ("/") to decide
    /// whether to return a forward slash or a backslash as the appropriate slash character.</remarks>
    /// <param name="path">The file path to evaluate for slash usage.</param>
    /// <returns>A string representing the appropriate slash character: either "/" if the path contains a forward slash, or "\" if
    /// it does not.</returns>
    public static string PickSlash(string path)
    {
        Logger.LogDebug($"{nameof(LinkTools)}.{nameof(PickSlash)}");
        // Any forward slash anywhere wins, so a mixed path such as "C:/a\b" yields "/".
        var slash = @"\";
        if (path.Contains(value: "/"))
        {
            slash = "/";
        }
        else
        {
            slash = @"\";
        }

        return slash;
    }

    /// <summary>
    /// Extracts a portion of a file path based on a specified separator and link name.
    /// </summary>
    /// <remarks>This method is useful for parsing file paths in environments where different separators are
    /// used, such as in link tools for Autodesk Revit.</remarks>
    /// <param name="path">The full file path from which to extract the subpath.</param>
    /// <param name="slash">The character used to separate directories in the file path.</param>
    /// <param name="linkName">The name of the link to be replaced in the file path.</param>
    /// <returns>The last path segment after removing the specified link name, or the remaining path if it holds no separator.</returns>
    public static string GetSubPath(string path, string slash, string linkName)
    {
        Logger.LogDebug($"{nameof(LinkTools)}.{nameof(GetSubPath)}");
        // Every occurrence of slash plus linkName is removed, not just a trailing one.
        var sPath = path.Replace(oldValue: slash + linkName, newValue: "");
        int substring = sPath.LastIndexOf(value: slash);
        if (substring >= 0)
        {
            // This keeps the text after the last separator. For example, "C:\Proj\Opt\A.dwg" with
            // "\" and "A.dwg" becomes "C:\Proj\Opt" and then "Opt". Without a separator, the whole
            // remaining string is returned.
            sPath = checked(sPath.Substring(startIndex: substring + 1, length: sPath.Count() - (substring + 1)));
        }
        return sPath;
    }

    /// <summary>
    /// Reloads external CAD links that match the given DWG links in every open Revit document whose project folder
    /// holds the specified LSPEC file. Each document is processed within its own transaction.
    /// </summary>
    /// <remarks>This method is specific to Revit and leverages the Revit API to manipulate external CAD
    /// links. Nothing is done unless the project settings ask for linked drawings to be reloaded after solving.
    /// The method processes all documents in the current application session, which may
    /// impact performance depending on the number of open documents.</remarks>
    /// <param name="doc">The document in which to process and reload links</param>
    /// <param name="lspecfile">The file path to the LSPEC file</param>
    /// <param name="ps">Project settings</param>
    /// <param name="dwgLinks">List of DWG-Setup links</param>
    public static void ReloadCADLinksAfterSolvingProject(Document doc, string lspecfile, ProjectSettings ps, List<FileModel> dwgLinks)
    {
        Logger.LogDebug($"{nameof(LinkTools)}.{nameof(ReloadCADLinksAfterSolvingProject)}");
        if (ps is null || !ps.ReloadLinkedDrawingsAfterSolve)
        {
            return;
        }
        var spFile = new FileInfo(fileName: lspecfile);
        foreach (Document docOpened in (IEnumerable)doc.Application.Documents)
        {
            try
            {
                var projDir = GarbeRenDefaults.GetProjectDir(doc: docOpened);
                // Only documents whose project folder is the folder holding the LSPEC file are
                // touched. Both sides are lower-cased, then compared ordinally.
                if (Operators.CompareString(Left: spFile.DirectoryName.ToLower(), Right: projDir.FullName.ToLower(), TextCompare: false) != 0)
                {
                    continue;
                }
                // Each document gets its own transaction. A failure before Commit leaves that
                // transaction uncommitted, and disposal rolls it back, so other documents still
                // get processed.
                using var transaction = new Transaction(document: docOpened, name: "Reload Option Set CAD Links");
                _ = transaction.Start();
                var cadLinks = GetExternalCADLinks(docOpened: docOpened);
                ReloadMatchingCADLinks(cadLinks: cadLinks, dwgLinks: dwgLinks);
                _ = transaction.Commit();
            }
            catch (Exception exception)
            {
                // The failure is logged and the loop moves on to the next document.
                var ex = exception;
                Logger.LogWarning(ex);
                // This resets the Visual Basic error state so the failure does not linger into
                // later calls.
                ProjectData.ClearProjectError();
            }
        }
    }

    /// <summary>
    /// Retrieves a list of external CAD link types from the specified Revit document.
    /// </summary>
    /// <param name="docOpened">The Revit document from which to retrieve the CAD link types.</param>
    /// <returns>A list of CAD link types that reference external files.</returns>
    private static List<CADLinkType> GetExternalCADLinks(Document docOpened)
    {
        Logger.LogDebug($"{nameof(LinkTools)}.{nameof(GetExternalCADLinks)}");
        var FilteredElementCollector = new FilteredElementCollector(document: docOpened);
        var FilteredElementCollector1 = FilteredElementCollector.OfClass(type: typeof(CADLinkType));
        // Only types that reference an external file are kept, since the reload compares against a
        // file path.
        return FilteredElementCollector1.Cast<CADLinkType>().Where(predicate: (CADLinkType clt) => { return clt.IsExternalFileReference(); }).ToList();
    }

    /// <summary>
    /// Reloads the specified CAD links if they match any of the provided DWG links.
    /// </summary>
    /// <remarks>This method checks each CAD link's file path against the provided DWG links. If a match is
    /// found, the CAD link is reloaded.</remarks>
    /// <param name="cadLinks">A list of CAD links to be checked and potentially reloaded.</param>
    /// <param name="dwgLinks">A list of DWG file links to compare against the CAD links.</param>
    private static void ReloadMatchingCADLinks(List<CADLinkType> cadLinks, List<FileModel> dwgLinks)
    {
        Logger.LogDebug($"{nameof(LinkTools)}.{nameof(ReloadMatchingCADLinks)}");
        foreach (var cLink in cadLinks)
        {
            foreach (var dLink in dwgLinks)
            {
                // Matching is case-sensitive on the full absolute path, unlike the lower-cased
                // folder check in ReloadCADLinksAfterSolvingProject, so "C:\P\a.dwg" and
                // "c:\p\a.dwg" do not match. Stopping at the first match reloads each CAD link at
                // most once.
                if (Operators.CompareString(Left: ModelPathUtils.ConvertModelPathToUserVisiblePath(cLink.GetExternalFileReference().GetAbsolutePath()), Right: dLink.FilePath, TextCompare: false) == 0)
                {
                    cLink.Reload();
                    break;
                }
            }
        }
    }

    /// <summary>
    /// Updates the file paths of Revit link types in the specified document when the option set code changes.
    /// </summary>
    /// <param name="doc">The Revit document containing the link types.</param>
    /// <param name="oldOptionSet">The previous option set.</param>
    /// <param name="newOptionSet">The new option set with updated settings.</param>
    public static void UpdateRevitLinkTypePaths(Document doc, OptSet oldOptionSet, OptSet newOptionSet)
    {
        Logger.LogDebug($"{nameof(LinkTools)}.{nameof(UpdateRevitLinkTypePaths)}");
        if (oldOptionSet is null || newOptionSet is null) throw new ArgumentNullException("OptionSet parameters cannot be null.");
        // This exact, case-sensitive comparison returns early, so a change only in letter case
        // still continues to the case-insensitive match below.
        if (Operators.CompareString(Left: oldOptionSet.Code, Right: newOptionSet.Code, TextCompare: false) == 0) return;
        var schema = SchemaProvider.MasterSetDataSchema();
        var FilteredElementCollector = new FilteredElementCollector(document: doc);
        var FilteredElementCollector1 = FilteredElementCollector.OfClass(type: typeof(RevitLinkType));
        var linkTypes = FilteredElementCollector1
            .Select(rltTmp => (RevitLinkType)rltTmp)
            .Select(rltTmp => new { rltTmp, rltTmpDao = ElementDaoFactory.Create(e: rltTmp) })
            .Where(a => a.rltTmpDao.GetEntity(schema).IsValid())
            .Select(a => a.rltTmp)
            .ToList();
        foreach (var rltTmp in linkTypes)
        {
            var rltTmpDao = ElementDaoFactory.Create(e: rltTmp);
            var entity = rltTmpDao.GetEntity(schema: schema);
            // Only links whose stored code already equals the new code are repointed, so nothing
            // happens unless that code was written beforehand, as
            // UpdateRevitLinkTypeMetadataForRenamedOptionSet does. The code match ignores case.
            if (!entity.IsValid() || Operators.CompareString(Left: entity.Get<string>(name: "OptionSetCode").ToLower(), Right: newOptionSet.Code.ToLower(), TextCompare: false) != 0)
            {
                continue;
            }
            string sourcePath = ModelPathUtils.ConvertModelPathToUserVisiblePath(rltTmp.GetExternalFileReference().GetAbsolutePath());
            // Replace is case-sensitive and hits every occurrence in the whole path, folders
            // included. For example, "A1" to "B2" turns "C:\A1\House_A1.rvt" into
            // "C:\B2\House_B2.rvt".
            string targetPath = sourcePath.Replace(oldOptionSet.Code, newOptionSet.Code);
            try
            {
                // A missing target leaves the link pointing at its current file, with no warning.
                if (File.Exists(path: targetPath))
                    rltTmp.LoadFrom(ModelPathUtils.ConvertUserVisiblePathToModelPath(userVisiblePath: targetPath), (WorksetConfiguration)null);
            }
            catch (Exception exception)
            {
                var ex = exception;
                Logger.LogWarning(ex);
                ProjectData.ClearProjectError();
            }
        }
    }

    /// <summary>
    /// Updates the option set code stored on linked model types, and their names, when an option set is renamed.
    /// </summary>
    /// <param name="doc">The Revit document containing the linked models.</param>
    /// <param name="oldOptionSet">The original option set.</param>
    /// <param name="newOptionSet">The renamed option set.</param>
    public static void UpdateRevitLinkTypeMetadataForRenamedOptionSet(Document doc, OptSet oldOptionSet, OptSet newOptionSet)
    {
        Logger.LogDebug($"{nameof(LinkTools)}.{nameof(UpdateRevitLinkTypeMetadataForRenamedOptionSet)}");
        var schema = SchemaProvider.MasterSetDataSchema();
        // Codes differing only in case pass this check. The stored code is then overwritten with
        // the new casing, while the name Replace below changes nothing.
        if (Operators.CompareString(Left: oldOptionSet.Code, Right: newOptionSet.Code, TextCompare: false) == 0) return;

        var FilteredElementCollector = new FilteredElementCollector(document: doc);
        var FilteredElementCollector1 = FilteredElementCollector.OfClass(type: typeof(RevitLinkType));
        var linkTypes = FilteredElementCollector1
            .Select(rltTmp => (RevitLinkType)rltTmp)
            .Select(rltTmp => new { rltTmp, rltTmpDao = ElementDaoFactory.Create(e: rltTmp) })
            .Where(a => a.rltTmpDao.GetEntity(schema).IsValid())
            .Select(a => a.rltTmp)
            .ToList();

        foreach (var rltTmp in linkTypes)
        {
            var rltTmpDao = ElementDaoFactory.Create(e: rltTmp);
            var entity = rltTmpDao.GetEntity(schema: schema);
            if (entity.IsValid() && Operators.CompareString(Left: entity.Get<string>(name: "OptionSetCode").ToLower(), Right: oldOptionSet.Code.ToLower(), TextCompare: false) == 0)
            {
                // Setting the stored code and the name modifies the document, so the caller must
                // have a transaction open on doc. This method starts none.
                entity.Set<string>(name: "OptionSetCode", value: newOptionSet.Code);
                rltTmpDao.SetEntity(entity: entity);
                // The name is changed only where the exact-case old code appears, and every
                // occurrence of it is replaced.
                rltTmp.Name = rltTmp.Name.Replace(oldOptionSet.Code, newOptionSet.Code);
            }
        }
    }
}
