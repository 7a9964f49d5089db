/*
 * Applies a linked file option condition to the project by repointing matching links at a new
 * file. ProcessLinkedFileOption chooses a handler from the current path. Revit links are reloaded
 * from the new path. IFC links get a blank .rvt saved beside the new IFC path and are updated
 * through UpdateFromIFC. DWG links are reloaded from the new file. Links are matched by type name
 * against lfo.Elem.Name. The Revit and CAD handlers rebase a "..\..\" new path onto projectDir. In
 * a preview solve they overwrite the condition's CurrentFilePath with the absolute path of the
 * first element in ElemIds.
 */
using Autodesk.Revit.DB;
using Autodesk.Revit.DB.ExtensibleStorage;
using Autodesk.Revit.Exceptions;
using Autodesk.Revit.UI;
using GarbeRen.Common.Models;
using GarbeRen.DataIsolation.Interfaces;
using GarbeRen.DataIsolation.Models;
using GarbeRen.Revit.Models;
using GarbeRen.Revit.Views;
using Microsoft.VisualBasic.CompilerServices;
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq;
using System.Windows;
using System.Windows.Controls;

namespace GarbeRen.Revit
{
    public class LinkedFileOptionService
    {
        public LinkedFileOptionService() { }

        /// <summary>
        /// Dispatch is by substring anywhere in the lower-cased CurrentFilePath, tested in the
        /// order .rvt, .ifc, .dwg. For example "Site.ifc.rvt" contains ".rvt" and goes to
        /// HandleRevitLink, "Site.ifc" goes to HandleIfcLink, and "Site.pdf" throws
        /// NotSupportedException. The test sees the path before any preview override, because the
        /// handlers replace CurrentFilePath only after dispatch.
        /// </summary>
        public static void ProcessLinkedFileOption(Document doc, LinkedFileOpt lfo, LinkedFileOptCond lfoc, ObservableCollection<RevitLinkModel> RevitLinks, List<ElementId> ElemIds, string projectDir, bool IsPreviewSolve, UIApplication uiApp = null)
        {
            Logger.LogDebug($"{nameof(LinkedFileOptionService)}.{nameof(ProcessLinkedFileOption)}");
            string newFilePath = "";
            string extension = lfoc.CurrentFilePath.ToLowerInvariant();
            if (extension.Contains(".rvt") || extension.Contains(".ifc.rvt"))
            {
                HandleRevitLink(doc, lfo, lfoc, RevitLinks, ElemIds, projectDir, IsPreviewSolve, uiApp);
            }
            else
            {
                if (extension.Contains(".ifc"))
                {
                    HandleIfcLink(doc, lfo, lfoc, RevitLinks, projectDir);
                }
                else
                {
                    if (extension.Contains(".dwg"))
                    {
                        // CAD links are gathered from the document here rather than passed in like
                        // RevitLinks.
                        ObservableCollection<CADLinkModel> CADLinks = new ObservableCollection<CADLinkModel>(ProjectTools.GetCADLinks(doc));
                        HandleCadLink(doc, lfo, lfoc, CADLinks, ElemIds, projectDir, IsPreviewSolve);
                    }
                    else
                    {
                        throw new NotSupportedException($"Unsupported linked file type: {lfoc.CurrentFilePath}");
                    }
                }
            }
        }

        /// <summary>
        /// Resolves the target path, then walks RevitLinks, handling links whose type name matches
        /// lfo.Elem.Name; the helpers' return value decides whether the walk stops.
        /// </summary>
        private static void HandleRevitLink(
            Document doc,
            LinkedFileOpt lfo,
            LinkedFileOptCond lfoc,
            ObservableCollection<RevitLinkModel> RevitLinks,
            List<ElementId> ElemIds,
            string projectDir,
            bool IsPreviewSolve,
            UIApplication uiApp)
        {
            Logger.LogDebug($"{nameof(LinkedFileOptionService)}.{nameof(HandleRevitLink)}");
            string newFilePath = "";

            if (IsPreviewSolve)
            {
                string tempPath = "";
                // ElemIds must hold at least one element with an external file reference; its
                // absolute user-visible path replaces CurrentFilePath.
                ExternalFileReference efr = ExternalFileUtils.GetExternalFileReference(doc, ElemIds[0]);
                ModelPath mp = efr.GetAbsolutePath();
                tempPath = ModelPathUtils.ConvertModelPathToUserVisiblePath(mp);
                lfoc.CurrentFilePath = tempPath;
            }

            // A relative new path is rebased on projectDir: the first six characters, which this
            // branch expects to be "..\..\", are dropped, then the first folder too. Example:
            // "..\..\Proj\Links\A.rvt" becomes "Proj\Links\A.rvt", splits into "Proj" and
            // "Links\A.rvt", and yields projectDir + "\Links\A.rvt". The remaining text must
            // contain a backslash for strings[1] to exist.
            if (lfoc.NewFilePath.Contains(@"..\..\"))
            {
                newFilePath = lfoc.NewFilePath.Substring(6, lfoc.NewFilePath.Length - 6);
                string[] strings = newFilePath.Split(new[] { @"\" }, 2, StringSplitOptions.RemoveEmptyEntries);
                newFilePath = @"\" + strings[1];
                newFilePath = projectDir + newFilePath;
            }
            else
            {
                newFilePath = lfoc.NewFilePath;
            }

            foreach (RevitLinkModel rlm in RevitLinks)
            {
                if (rlm.RevitLinkType.Name != lfo.Elem.Name)
                    continue;

                bool shouldBreak;
                if (IsPreviewSolve)
                {
                    shouldBreak = HandleRevitLinkPreviewSolve(rlm, lfoc, newFilePath);
                }
                else
                {
                    shouldBreak = HandleRevitLinkStandardSolve(rlm, lfoc, newFilePath, uiApp);
                }

                if (shouldBreak)
                    break;
            }
        }

        /// <summary>
        /// Only a link that is not Unloaded is repointed and reloaded, and that ends the walk; an
        /// unloaded match returns false so the next matching link is tried.
        /// </summary>
        private static bool HandleRevitLinkPreviewSolve(RevitLinkModel rlm, LinkedFileOptCond lfoc, string newFilePath)
        {
            Logger.LogDebug($"{nameof(LinkedFileOptionService)}.{nameof(HandleRevitLinkPreviewSolve)}");
            LinkedFileStatus lfs = rlm.RevitLinkType.GetLinkedFileStatus();
            if (lfs != LinkedFileStatus.Unloaded)
            {
                // The model keeps the condition's path as written, including any "..\..\" prefix,
                // while the link is loaded from the resolved newFilePath.
                rlm.FilePath = lfoc.NewFilePath;
                rlm.RevitLinkType.LoadFrom(ModelPathUtils.ConvertUserVisiblePathToModelPath(newFilePath), null);
                rlm.RevitLinkType.Reload();
                return true;
            }
            return false;
        }

        /// <summary>
        /// Repoints the link whatever its load state and always returns true, so the walk stops at
        /// the first matching link even when loading fails. For an absolute-path link with uiApp
        /// given, SolveTools unloads the link type in open documents first, and the returned list
        /// is reloaded afterwards on success and on failure alike.
        /// </summary>
        private static bool HandleRevitLinkStandardSolve(RevitLinkModel rlm, LinkedFileOptCond lfoc, string newFilePath, UIApplication uiApp)
        {
            Logger.LogDebug($"{nameof(LinkedFileOptionService)}.{nameof(HandleRevitLinkStandardSolve)}");
            List<RevitLinkType> unloadedLinks = new List<RevitLinkType>();
            // Captured before FilePath is overwritten so the failure message names the path that
            // was being replaced.
            string oldFilePathForError = rlm.FilePath;
            try
            {
                if ((uiApp is not null) && (rlm.RevitLinkType.PathType == PathType.Absolute))
                    unloadedLinks = SolveTools.UnloadLinkOfOpeningDocuments(uiApp, rlm.RevitLinkType);
                rlm.FilePath = lfoc.NewFilePath;
                rlm.RevitLinkType.LoadFrom(ModelPathUtils.ConvertUserVisiblePathToModelPath(newFilePath), null);
                rlm.RevitLinkType.Reload();
                if (unloadedLinks.Count > 0)
                    SolveTools.ReloadLinkOfOpeningDocuments(uiApp, unloadedLinks);
                return true;
            }
            catch (Exception ex)
            {
                // On failure an entry naming the old path is added to the shared failure messages;
                // FileArgumentNotFoundException is only recorded there, other exceptions are also
                // logged.
                ExtApp.thisApp.sl.Failed = false;
                ExtApp.thisApp.sl.GarbeRenFailureMessages.Add(new GarbeRen.Common.Models.FailureMessage("", "Error executing Solve LinkedFileOptions with path: '" + oldFilePathForError + "'"));
                if (!(ex is FileArgumentNotFoundException))
                    Logger.LogWarning(ex);
                if (unloadedLinks.Count > 0)
                    SolveTools.ReloadLinkOfOpeningDocuments(uiApp, unloadedLinks);
                return true;
            }
        }

        /// <summary>
        /// For each link whose type name matches, a blank metric project is saved at NewFilePath +
        /// ".rvt" so UpdateFromIFC has a .rvt target. Every link in RevitLinks sharing the matched
        /// link's old FilePath, compared case-sensitively, then gets the IFC path as its FilePath,
        /// is updated from the IFC file into that .rvt, and is loaded from it.
        /// </summary>
        private static void HandleIfcLink(
            Document doc,
            LinkedFileOpt lfo,
            LinkedFileOptCond lfoc,
            ObservableCollection<RevitLinkModel> RevitLinks,
            string projectDir)
        {
            Logger.LogDebug($"{nameof(LinkedFileOptionService)}.{nameof(HandleIfcLink)}");
            string newFilePath = "";

            foreach (RevitLinkModel rlm in RevitLinks)
            {
                if (rlm.RevitLinkType.Name != lfo.Elem.Name)
                    continue;

                // Captured before the inner loop changes FilePath, so links that share the path,
                // this one included, are still found.
                string oldFilePath = rlm.FilePath;
                Autodesk.Revit.ApplicationServices.Application app = doc.Application;
                SaveAsOptions options = new SaveAsOptions();

                // Create new ifc link
                Transaction trans = new(doc, "Link");
                string newFilePathForDoc = lfoc.NewFilePath;
                // Example: "C:\Links\Site.ifc" gives the .rvt path "C:\Links\Site.ifc.rvt".
                newFilePath = newFilePathForDoc + ".rvt";
                string newFilePathForUpdate = newFilePath;
                trans.Start();
                Document ifcLinkDoc = doc.Application.NewProjectDocument(UnitSystem.Metric);
                SaveAsOptions itemize = new SaveAsOptions();
                itemize.OverwriteExistingFile = true;
                // A blank metric project is saved over newFilePath, which is the IFC path with
                // ".rvt" appended.
                ifcLinkDoc.SaveAs(newFilePath, itemize);
                // The new project is closed right after saving; only the file on disk is used
                // below.
                ifcLinkDoc.Close();
                doc.Regenerate();
                trans.Commit();

                // Fix already present ifc links
                foreach (RevitLinkModel sameRevitModel in RevitLinks)
                {
                    if (String.Compare(oldFilePath, sameRevitModel.FilePath, false) == 0)
                    {
                        ModelPath mpath = ModelPathUtils.ConvertUserVisiblePathToModelPath(lfoc.NewFilePath);
                        sameRevitModel.FilePath = lfoc.NewFilePath;
                        using (Transaction t = new(doc, "Solve Project"))
                        {
                            t.Start();
                            // UpdateFromIFC runs in its own committed transaction; LoadFrom and
                            // Reload below run after that transaction has ended.
                            sameRevitModel.RevitLinkType.UpdateFromIFC(doc, lfoc.NewFilePath, newFilePath, false);
                            t.Commit();
                        }
                        sameRevitModel.RevitLinkType.LoadFrom(ModelPathUtils.ConvertUserVisiblePathToModelPath(newFilePath), null);
                        sameRevitModel.RevitLinkType.Reload();
                    }
                    // Every link in the list is reloaded on each pass, not only the ones that were
                    // updated.
                    sameRevitModel.RevitLinkType.Reload();
                }
            }
        }

        /// <summary>
        /// Resolves the new path as HandleRevitLink does, then for each CAD link whose type name
        /// matches lfo.Elem.Name, swaps every CAD link sharing its old FilePath, compared
        /// case-sensitively, to the new file, each in its own committed transaction.
        /// </summary>
        private static void HandleCadLink(
            Document doc,
            LinkedFileOpt lfo,
            LinkedFileOptCond lfoc,
            ObservableCollection<CADLinkModel> CADLinks,
            List<ElementId> ElemIds,
            string projectDir,
            bool IsPreviewSolve)
        {
            Logger.LogDebug($"{nameof(LinkedFileOptionService)}.{nameof(HandleCadLink)}");
            string newFilePath = "";

            if (IsPreviewSolve)
            {
                // As in HandleRevitLink, ElemIds[0] must have an external file reference; its
                // absolute path overwrites CurrentFilePath.
                IEnumerable<ElementId> efrs = ExternalFileUtils.GetAllExternalFileReferences(doc);
                ExternalFileReference efr = ExternalFileUtils.GetExternalFileReference(doc, ElemIds[0]);
                ExternalFileReferenceType eft = efr.ExternalFileReferenceType;
                ModelPath mp = efr.GetAbsolutePath();
                string tempPath = ModelPathUtils.ConvertModelPathToUserVisiblePath(mp);
                lfoc.CurrentFilePath = tempPath;
            }

            // Same rebasing as in HandleRevitLink: "..\..\X\Y.dwg" becomes projectDir + "\Y.dwg".
            if (lfoc.NewFilePath.Contains(@"..\..\"))
            {
                newFilePath = lfoc.NewFilePath.Substring(6, lfoc.NewFilePath.Length - 6);
                string[] strings = newFilePath.Split(new[] { @"\" }, 2, StringSplitOptions.RemoveEmptyEntries);
                newFilePath = @"\" + strings[1];
                newFilePath = projectDir + newFilePath;
            }
            else
            {
                newFilePath = lfoc.NewFilePath;
            }

            foreach (CADLinkModel clm in CADLinks)
            {
                if (clm.CADLinkType.Name != lfo.Elem.Name)
                    continue;

                // Read before the inner loop, which also rewrites this link's FilePath, so later
                // comparisons still use the old value.
                string oldFilePath = clm.FilePath;
                ModelPath mPath = ModelPathUtils.ConvertUserVisiblePathToModelPath(newFilePath);

                foreach (CADLinkModel samecad in CADLinks)
                {
                    if (!(String.Compare(oldFilePath, samecad.FilePath, false) == 0))
                        continue;

                    using Transaction trans = new(doc, "Swap Link");
                    trans.Start();
                    // The model's FilePath keeps the condition's path as written, while LoadFrom
                    // uses the resolved newFilePath.
                    samecad.FilePath = lfoc.NewFilePath;
                    samecad.CADLinkType.LoadFrom(newFilePath);
                    samecad.CADLinkType.Reload();
                    trans.Commit();
                }
            }
        }
    }
}
