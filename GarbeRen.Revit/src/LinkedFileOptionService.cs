/*
 * Repoints one linked file, a Revit model, an IFC file or a DWG, to the new path set in an option
 * condition. ProcessLinkedFileOption picks the path by the current file's extension. The Revit and
 * CAD paths resolve a project-relative new path against projectDir, then reload the links whose
 * type name matches the option's element. The IFC path first writes a blank project beside the IFC
 * file, then fills it from the IFC and loads it into every link that shared the old path. Preview
 * solving reads the current path from the first element's external file reference.
 */
using Autodesk.Revit.ApplicationServices;
using Autodesk.Revit.DB;
using Autodesk.Revit.Exceptions;
using Autodesk.Revit.UI;
using GarbeRen.Common.Models;
using GarbeRen.Revit.Models;
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;

namespace GarbeRen.Revit
{
    public class LinkedFileOptionService
    {
        public LinkedFileOptionService()
        {
        }

        /// <summary>
        /// Takes a static entry, so the instance constructor is not needed. ElemIds[0] is only read
        /// for preview solves, so callers doing a preview must pass at least one id.
        /// </summary>
        public static void ProcessLinkedFileOption(Document doc, LinkedFileOpt lfo, LinkedFileOptCond lfoc, ObservableCollection<RevitLinkModel> RevitLinks, List<ElementId> ElemIds, string projectDir, bool IsPreviewSolve, UIApplication uiApp = null)
        {
            Logger.LogDebug($"{nameof(LinkedFileOptionService)}.{nameof(ProcessLinkedFileOption)}");
            var currentPath = lfoc.CurrentFilePath.ToLowerInvariant();
            // ".rvt" is tested before ".ifc", so "site.ifc.rvt" goes to the Revit path and
            // "site.IFC" (lowercased to "site.ifc") to the IFC path. Any path with none of the
            // three extensions throws NotSupportedException.
            if (currentPath.Contains(".rvt") || currentPath.Contains(".ifc.rvt"))
            {
                HandleRevitLink(doc, lfo, lfoc, RevitLinks, ElemIds, projectDir, IsPreviewSolve, uiApp);
            }
            else if (currentPath.Contains(".ifc"))
            {
                HandleIfcLink(doc, lfo, lfoc, RevitLinks, projectDir);
            }
            else if (currentPath.Contains(".dwg"))
            {
                // CAD links are read from the document here, while Revit links come from the
                // caller.
                var CADLinks = new ObservableCollection<CADLinkModel>(ProjectTools.GetCADLinks(doc));
                HandleCadLink(doc, lfo, lfoc, CADLinks, ElemIds, projectDir, IsPreviewSolve);
            }
            else
            {
                throw new System.NotSupportedException($"Unsupported linked file type: {lfoc.CurrentFilePath}");
            }
        }

        private static void HandleRevitLink(Document doc, LinkedFileOpt lfo, LinkedFileOptCond lfoc,
            ObservableCollection<RevitLinkModel> RevitLinks, List<ElementId> ElemIds, string projectDir, bool IsPreviewSolve, UIApplication uiApp)
        {
            Logger.LogDebug($"{nameof(LinkedFileOptionService)}.{nameof(HandleRevitLink)}");
            var newFilePathLocal = "";
            // In a preview the condition's current path is replaced with the link's real absolute
            // path taken from the first element id.
            if (IsPreviewSolve)
            {
                var currentFilePath = "";
                var ext = ExternalFileUtils.GetExternalFileReference(doc, ElemIds[0]);
                var mp = ext.GetAbsolutePath();
                currentFilePath = ModelPathUtils.ConvertModelPathToUserVisiblePath(mp);
                lfoc.CurrentFilePath = currentFilePath;
            }
            // Relative example: "..\..\Models\Arch\a.rvt" with projectDir "C:\Proj" becomes
            // "Models\Arch\a.rvt" after Substring(6), splits into "Models" and "Arch\a.rvt", and
            // ends as "C:\Proj\Arch\a.rvt". The first folder after the prefix is dropped.
            if (lfoc.NewFilePath.Contains(@"..\..\"))
            {
                newFilePathLocal = lfoc.NewFilePath.Substring(6);
                var sep = new string[] { @"\" };
                var arrRelPath = newFilePathLocal.Split(sep, 2, StringSplitOptions.RemoveEmptyEntries);
                newFilePathLocal = @"\" + arrRelPath[1];
                newFilePathLocal = projectDir + newFilePathLocal;
            }
            else
            {
                newFilePathLocal = lfoc.NewFilePath;
            }
            // Links match by type name. The loop stops at the first match whose handler returns
            // true.
            foreach (var rlm in RevitLinks)
            {
                if (rlm.RevitLinkType.Name != lfo.Elem.Name)
                    continue;
                bool shouldBreak;
                if (IsPreviewSolve)
                    shouldBreak = HandleRevitLinkPreviewSolve(rlm, lfoc, newFilePathLocal);
                else
                {
                    shouldBreak = HandleRevitLinkStandardSolve(rlm, lfoc, newFilePathLocal, uiApp);
                }
                if (shouldBreak)
                    break;
            }
        }

        private static bool HandleRevitLinkPreviewSolve(RevitLinkModel rlm, LinkedFileOptCond lfoc, string newFilePath)
        {
            Logger.LogDebug($"{nameof(LinkedFileOptionService)}.{nameof(HandleRevitLinkPreviewSolve)}");
            var status = rlm.RevitLinkType.GetLinkedFileStatus();
            // A link whose status is NotFound is skipped with false, so the loop tries the next
            // link with the same name.
            if (status != LinkedFileStatus.NotFound)
            {
                // The model keeps the new path as written in the condition, possibly relative,
                // while LoadFrom uses the resolved path.
                rlm.FilePath = lfoc.NewFilePath;
                var modelPath = ModelPathUtils.ConvertUserVisiblePathToModelPath(newFilePath);
                rlm.RevitLinkType.LoadFrom(modelPath, null);
                rlm.RevitLinkType.Reload();
                return true;
            }
            else
            {
                return false;
            }
        }

        private static bool HandleRevitLinkStandardSolve(RevitLinkModel rlm, LinkedFileOptCond lfoc, string newFilePath, UIApplication uiApp)
        {
            Logger.LogDebug($"{nameof(LinkedFileOptionService)}.{nameof(HandleRevitLinkStandardSolve)}");
            List<RevitLinkType> unloadedLinkedDocuments = [];
            var ex_CurrentFilePath = rlm.FilePath;
            try
            {
                // This runs only with a UIApplication and an absolute path. The link types
                // SolveTools returns are reloaded after the LoadFrom, also when it fails.
                if (uiApp != null && rlm.RevitLinkType.PathType == PathType.Absolute)
                    unloadedLinkedDocuments = SolveTools.UnloadLinkOfOpeningDocuments(uiApp, rlm.RevitLinkType);
                rlm.FilePath = lfoc.NewFilePath;
                var modelPath = ModelPathUtils.ConvertUserVisiblePathToModelPath(newFilePath);
                rlm.RevitLinkType.LoadFrom(modelPath, null);
                rlm.RevitLinkType.Reload();
                if (unloadedLinkedDocuments.Count > 0)
                    SolveTools.ReloadLinkOfOpeningDocuments(uiApp, unloadedLinkedDocuments);
                return true;
            }
            catch (Exception ex)
            {
                // The error is recorded in the solve log with the link's path before the change,
                // and true is still returned, so no further matching link is tried.
                ExtApp.thisApp.sl.Failed = false;
                ExtApp.thisApp.sl.GarbeRenFailureMessages.Add(new GarbeRen.Common.Models.FailureMessage("", $"Error executing Solve LinkedFileOptions with path: '{ex_CurrentFilePath}'"));
                // A missing-file error is only recorded in the solve log, while other errors are
                // also written to the log file.
                if (ex is not FileArgumentNotFoundException)
                    Logger.LogWarning(ex);
                if (unloadedLinkedDocuments.Count > 0)
                    SolveTools.ReloadLinkOfOpeningDocuments(uiApp, unloadedLinkedDocuments);
                return true;
            }
        }

        private static void HandleIfcLink(Document doc, LinkedFileOpt lfo, LinkedFileOptCond lfoc,
            ObservableCollection<RevitLinkModel> RevitLinks, string projectDir)
        {
            Logger.LogDebug($"{nameof(LinkedFileOptionService)}.{nameof(HandleIfcLink)}");
            var newFilePathLocal = "";
            string oldFile;
            foreach (var rlm in RevitLinks)
            {
                if (rlm.RevitLinkType.Name != lfo.Elem.Name)
                    continue;
                oldFile = rlm.FilePath;
                // The blank project and the IFC update use the IFC path with ".rvt" appended.
                newFilePathLocal = lfoc.NewFilePath + ".rvt";
                using var trans = new Transaction(doc, "Link");
                trans.Start();
                // The blank metric project is saved over any existing file at that path and
                // closed, giving UpdateFromIFC a target file.
                var tempDoc = doc.Application.NewProjectDocument(UnitSystem.Metric);
                var so2 = new SaveAsOptions();
                so2.OverwriteExistingFile = true;
                tempDoc.SaveAs(newFilePathLocal, so2);
                tempDoc.Close();
                doc.Regenerate();
                trans.Commit();
                // get revitlinks
                foreach (var rlInst in RevitLinks)
                {
                    // Every link loaded from the same old file is updated, not just the one whose
                    // name matched.
                    if (oldFile == rlInst.FilePath)
                    {
                        var modelPath = ModelPathUtils.ConvertUserVisiblePathToModelPath(lfoc.NewFilePath);
                        rlInst.FilePath = lfoc.NewFilePath;
                        using (var transIFCUpdate = new Transaction(doc, "Solve Project"))
                        {
                            transIFCUpdate.Start();
                            // Converts the IFC into the .rvt written above. The link is then
                            // loaded from that .rvt, not from the IFC itself.
                            RevitLinkType.UpdateFromIFC(doc, lfoc.NewFilePath, newFilePathLocal, false);
                            transIFCUpdate.Commit();
                        }
                        rlInst.RevitLinkType.LoadFrom(ModelPathUtils.ConvertUserVisiblePathToModelPath(newFilePathLocal),
                            null);
                        rlInst.RevitLinkType.Reload();
                    }
                    // Every link in the list is reloaded on each pass, including those not sharing
                    // the old path.
                    rlInst.RevitLinkType.Reload();
                }
            }
        }

        private static void HandleCadLink(Document doc, LinkedFileOpt lfo, LinkedFileOptCond lfoc,
            ObservableCollection<CADLinkModel> CADLinks, List<ElementId> ElemIds, string projectDir, bool IsPreviewSolve)
        {
            Logger.LogDebug($"{nameof(LinkedFileOptionService)}.{nameof(HandleCadLink)}");
            var newFilePathLocal = "";
            string oldFile;
            if (IsPreviewSolve)
            {
                var ext = ExternalFileUtils.GetExternalFileReference(doc, ElemIds[0]);
                var mp = ext.GetAbsolutePath();
                var currentFilePath = ModelPathUtils.ConvertModelPathToUserVisiblePath(mp);
                lfoc.CurrentFilePath = currentFilePath;
            }
            // Same relative-path rule as for Revit links: the first six characters and the first
            // folder are dropped, and the rest is joined to projectDir.
            if (lfoc.NewFilePath.Contains(@"..\..\"))
            {
                newFilePathLocal = lfoc.NewFilePath.Substring(6);
                var sep = new string[] { @"\" };
                var arrRelPath = newFilePathLocal.Split(sep, 2, StringSplitOptions.RemoveEmptyEntries);
                newFilePathLocal = @"\" + arrRelPath[1];
                newFilePathLocal = projectDir + newFilePathLocal;
            }
            else
            {
                newFilePathLocal = lfoc.NewFilePath;
            }
            foreach (var cadl in CADLinks)
            {
                if (cadl.CADLinkType.Name != lfo.Elem.Name)
                    continue;
                oldFile = cadl.FilePath;
                var newModelPath = ModelPathUtils.ConvertUserVisiblePathToModelPath(newFilePathLocal);
                // Swaps every CAD link that used the matched link's old file, each in its own
                // transaction. The model keeps the unresolved new path while the type loads the
                // resolved one.
                foreach (var cadInst in CADLinks)
                {
                    if (oldFile != cadInst.FilePath)
                        continue;
                    using var trans = new Transaction(doc, "Swap Link");
                    trans.Start();
                    cadInst.FilePath = lfoc.NewFilePath;
                    cadInst.CADLinkType.LoadFrom(newFilePathLocal);
                    cadInst.CADLinkType.Reload();
                    trans.Commit();
                }
            }
        }
    }
}
