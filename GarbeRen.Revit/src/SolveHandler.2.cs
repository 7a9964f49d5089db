/*
 * Carries one solved unit from its saved file to its outputs. OpenSolvedUnitDocument opens the
 * file at SolveFilePath, detaching it when the source model is cloud-hosted or workshared. The
 * remaining methods work on that document: they fill project information, point relative links at
 * solved copies, bring tagged plan views to the front, publish DWF/DWFx/PDF, material and IFC/FBX
 * outputs, save (closing and reopening workshared files), queue cloud uploads, close, and delete
 * backups. SolveFilePath, the export flags and the output lists are shared fields, so they must be
 * set before any of these run. Most failures are caught, logged and added to
 * ExtApp.thisApp.sl.GarbeRenFailureMessages instead of being rethrown.
 */
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;
using DynamoRevitDS;
using GarbeRen.Common;
using GarbeRen.Common.Models;
using GarbeRen.Common.ViewModels;
using GarbeRen.DataIsolation.Interfaces;
using GarbeRen.PostHog;
using GarbeRen.Revit;
using GarbeRen.Revit.Models;
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;
using Microsoft.Web.WebView2.Core;
using System;
using System.Collections;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.IO.Abstractions;
using System.Linq;
using System.Runtime.CompilerServices;
using Path = System.IO.Path;

namespace GarbeRen.Revit
{
    public partial class SolveHandler : IExternalEventHandler
    {
        /// <summary>
        /// Returns the opened solved document, or null when opening fails or is cancelled, so
        /// callers must check for null before using the result.
        /// </summary>
        private Document OpenSolvedUnitDocument(UIApplication app, Document doc)
        {
            Logger.LogDebug($"{nameof(SolveHandler)}.{nameof(OpenSolvedUnitDocument)}");
            if (doc.IsModelInCloud || doc.IsWorkshared)
            {
                try
                {
                    // Cloud or workshared sources go through OpenAndDetachIfWorkshared so the
                    // solved copy is opened detached rather than as a central file.
                    return SolveTools.OpenAndDetachIfWorkshared(app, SolveFilePath);
                }
                catch (Autodesk.Revit.Exceptions.OperationCanceledException ex)
                {
                    // The SetProjectError/ClearProjectError pair keeps the Visual Basic Err state
                    // in step with this catch; the exception itself is only logged.
                    ProjectData.SetProjectError(ex);
                    var ex2 = ex;
                    // A user cancellation is logged as a warning only and adds no failure message,
                    // unlike the general catch below.
                    Logger.LogWarning("User canceled the operation while opening the solved model. Exception: " + ex2.Message);
                    ProjectData.ClearProjectError();
                }
                catch (Exception ex3)
                {
                    ProjectData.SetProjectError(ex3);
                    var ex4 = ex3;
                    ExtApp.thisApp.sl.GarbeRenFailureMessages.Add(new FailureMessage(ex4.StackTrace, "An error occurred while opening the solved model."));
                    Logger.LogWarning(ex4);
                    ProjectData.ClearProjectError();
                }

                // Reached only after one of the catches above, so a failed cloud or workshared
                // open yields null.
                return null;
            }

            // Local, non-workshared models are opened and activated directly; the null-conditional
            // gives null if no UIDocument comes back.
            var uiDocument1 = SolveTools.SafelyOpenAndActivateSolveDocument(app, SolveFilePath);
            return uiDocument1?.Document;
        }

        private void SetSolvedUnitProjectInformation(Document docSolve, UnitTabViewModel unit)
        {
            Logger.LogDebug($"{nameof(SolveHandler)}.{nameof(SetSolvedUnitProjectInformation)}");
            // Each of the four fields takes the GeneralInfo value when
            // IsUseGeneralSettingsForJobSection is true and the unit's own value otherwise. IIf
            // evaluates both branches, so both properties are read every time.
            SetProjectInformation(docSolve, new Dictionary<string, string>
            {
                {
                    "Client Name",
                    Conversions.ToString(RuntimeHelpers.GetObjectValue(Interaction.IIf(unit.IsUseGeneralSettingsForJobSection, GeneralInfo.ClientName, unit.ClientName)))
                },
                {
                    "Project Address",
                    Conversions.ToString(RuntimeHelpers.GetObjectValue(Interaction.IIf(unit.IsUseGeneralSettingsForJobSection, GeneralInfo.ProjectAddress, unit.ProjectAddress)))
                },
                {
                    "Subdivision",
                    Conversions.ToString(RuntimeHelpers.GetObjectValue(Interaction.IIf(unit.IsUseGeneralSettingsForJobSection, GeneralInfo.Subdivision, unit.Subdivision)))
                },
                {
                    "Lot Number",
                    Conversions.ToString(RuntimeHelpers.GetObjectValue(Interaction.IIf(unit.IsUseGeneralSettingsForJobSection, GeneralInfo.LotNumber, unit.LotNumber)))
                }
            });
        }

        /// <summary>
        /// Only top-level external links are handled; nested links are skipped because they are
        /// reached through another link.
        /// </summary>
        private void ReloadSolvedUnitLinks(Document docSolve, List<RevitProjectFile> allProjectFiles, DirectoryInfo diSolved)
        {
            Logger.LogDebug($"{nameof(SolveHandler)}.{nameof(ReloadSolvedUnitLinks)}");
            var filteredElementCollector = new FilteredElementCollector(docSolve);
            filteredElementCollector.OfClass(typeof(RevitLinkType));
            using var enumerator1 = filteredElementCollector.GetEnumerator();
            while (enumerator1.MoveNext())
            {
                var element = enumerator1.Current;
                var linkType = (RevitLinkType)element;
                if (!((Element)linkType).IsExternalFileReference() || linkType.IsNestedLink)
                    continue;
                ReloadSolvedUnitLink(linkType, allProjectFiles, diSolved);
            }
        }

        /// <summary>
        /// Repoints one relative link at the solved copy in diSolved; absolute paths and links with
        /// no owning project file are left untouched.
        /// </summary>
        private void ReloadSolvedUnitLink(RevitLinkType rlt, List<RevitProjectFile> allProjectFiles, DirectoryInfo diSolved)
        {
            Logger.LogDebug($"{nameof(SolveHandler)}.{nameof(ReloadSolvedUnitLink)}");
            var externalFileReference = ((Element)rlt).GetExternalFileReference();
            if (externalFileReference.PathType != PathType.Relative)
                return;
            var userVisiblePath = ModelPathUtils.ConvertModelPathToUserVisiblePath(externalFileReference.GetAbsolutePath());
            string baseName = Path.GetFileNameWithoutExtension(userVisiblePath);
            // LastIndexOf cuts only the final solved suffix, so "Unit1" followed by the suffix
            // becomes "Unit1" and can match DefinitionProjectAddUnit.
            if (baseName.EndsWith(GarbeRenDefaults.SolvedExtension))
                baseName = baseName.Substring(0, baseName.LastIndexOf(GarbeRenDefaults.SolvedExtension));
            var source = allProjectFiles.Where(f => f.DefinitionProjectAddUnit == baseName);
            // No matching project file means the link is not one of the solved units, so it keeps
            // its current source.
            if (source.Count() == 0)
                return;
            // A link already pointing at a solved file reloads diSolved\<link name> as is;
            // otherwise ".rvt" in the link name is replaced, so "A.rvt" becomes "A" plus the
            // solved suffix plus ".rvt" under diSolved. Replace acts on every ".rvt" in the name.
            string path = (userVisiblePath.Contains(GarbeRenDefaults.SolvedExtension + ".rvt") ? diSolved.FullName + "\\" + ((Element)rlt).Name : diSolved.FullName + "\\" + ((Element)rlt).Name.Replace(".rvt", GarbeRenDefaults.SolvedExtension + ".rvt"));
            try
            {
                // A failed load is only logged and adds no failure message, so the remaining links
                // are still processed.
                rlt.LoadFrom(ModelPathUtils.ConvertUserVisiblePathToModelPath(path), null);
            }
            catch (Exception ex)
            {
                ProjectData.SetProjectError(ex);
                var ex2 = ex;
                Logger.LogWarning(ex2);
                ProjectData.ClearProjectError();
            }
        }

        /// <summary>
        /// Opens every non-template plan view that carries a valid SolveViewSchema entity, then
        /// makes the view stored in the primary-view project setting the active one.
        /// </summary>
        private void ActivateSolveViews(Document docSolve, UIApplication uiapp)
        {
            Logger.LogDebug($"{nameof(SolveHandler)}.{nameof(ActivateSolveViews)}");
            var primarySolveViewElemId = SettingTools.GetElemIdProjectSetting(docSolve, SchemaProvider.PrimarySolveViewSchema());
            var filteredElementCollector = new FilteredElementCollector(docSolve);
            filteredElementCollector.OfClass(typeof(ViewPlan));
            var list = filteredElementCollector.ToElements().ToList();
            var activeSolvedPlanViews = from vp in list.Select(e => (ViewPlan)e)
                                        let vpDao = ElementDaoFactory.Create(vp)
                                        let entDao = vpDao.GetEntity(SchemaProvider.SolveViewSchema((ElementDao)vpDao))
                                        where !((View)vp).IsTemplate && entDao.IsValid()
                                        let viewP = (ElementDao)vpDao
                                        select viewP.GetElement();
            // Setting ActiveView on each view in turn opens them one after another in collector
            // order.
            foreach (var element in activeSolvedPlanViews.ToList())
            {
                var viewPlan = (ViewPlan)element;
                uiapp.ActiveUIDocument.ActiveView = viewPlan;
            }

            // Runs last so the primary solve view is the one left active.
            uiapp.ActiveUIDocument.ActiveView = (View)docSolve.GetElement(primarySolveViewElemId);
        }

        private void PublishUnitOutputs(UnitTabViewModel unit, Document doc, Document docSolve, DirectoryInfo diSolved, ProjectSettings ps, bool saveAsCloudModel)
        {
            Logger.LogDebug($"{nameof(SolveHandler)}.{nameof(PublishUnitOutputs)}");
            // Output folder defaults to JobLocation\JobName and the file name to JobName; the
            // custom flags below replace either one.
            string jobNameOnly = unit.JobName;
            string parentDirectory = Path.Combine(unit.JobLocation, unit.JobName);
            if (unit.IsOutPutLocationCustom)
            {
                parentDirectory = unit.OutputLocation;
            }

            if (unit.IsOutPutNameCustom)
            {
                jobNameOnly = unit.OutputName;
            }

            // The first clause equals !(IsModelInCloud && saveAsCloudModel). A cloud model saved
            // as a cloud model skips publishing, while a local model publishes whenever at least
            // one of DWF, DWFx or PDF is selected.
            if (((!doc.IsModelInCloud) ? true : !saveAsCloudModel) && ((unit.IsDWF || unit.IsDWFx) || unit.IsPDF))
            {
                var fileData = new RevitProjectFile();
                // The RevitProjectFile passed to the publisher carries only the solved file name,
                // taken from SolveFilePath without its extension.
                fileData.SolvedFileName = Path.GetFileNameWithoutExtension(SolveFilePath);
                Logger.LogTrace($"Publishing DWF/DWFx/PDF for MultiFamily unit: {unit.UnitTitle}", new Dictionary<string, string>
                {
                    { "OutputLocation", parentDirectory },
                    { "OutputName", jobNameOnly },
                    { "PublishDWF", Conversions.ToString(unit.IsDWF) },
                    { "PublishDWFx", Conversions.ToString(unit.IsDWFx) },
                    { "PublishPDF", Conversions.ToString(unit.IsPDF) }
                });
                SolveTools.PublishFormat_DWF_DWFx_PDF(parentDirectory, jobNameOnly, OptSels, doc, docSolve, fileData, unit.IsDWF, unit.IsDWFx, unit.IsPDF, isVariableReport: false, null, isUnit: true, UnitOutputFiles);
                Logger.LogTrace($"Finish publishing DWF/DWFx/PDF for MultiFamily unit: {unit.UnitTitle}");
            }

            try
            {
                // The material export runs only when ExportXray is set and the add-in reports it
                // installed; its errors are recorded without stopping the IFC/FBX step below.
                if (ExportXray && SettingTools.IsXrayInstalled())
                {
                    SolveTools.GenerateMaterialForUnit(doc, docSolve, diSolved, SolveFilePath, saveAsCloudModel, ps, UnitConnectOutputFiles);
                }
            }
            catch (Exception ex)
            {
                ProjectData.SetProjectError(ex);
                var ex2 = ex;
                ExtApp.thisApp.sl.GarbeRenFailureMessages.Add(new FailureMessage(ex2.StackTrace, "Error exporting Pipeline Connect : " + ex2.Message));
                Logger.LogWarning(ex2);
                ProjectData.ClearProjectError();
            }

            // Same cloud condition as the publish step, so IFC and FBX are exported for local
            // models or when not saving as a cloud model.
            if (!(doc.IsModelInCloud && saveAsCloudModel))
            {
                SolveTools.ExportIFCAndFBXForUnit(doc, docSolve, diSolved, SolveFilePath, saveAsCloudModel, ExportFBX, ExportIFC);
            }
        }

        /// <summary>
        /// Saves the solved document over SolveFilePath and returns the document callers should
        /// keep using, which is a reopened instance for workshared files.
        /// </summary>
        private Document SaveSolvedUnit(UIApplication app, Document doc, Document docSolve, bool saveAsCloudModel)
        {
            Logger.LogDebug($"{nameof(SolveHandler)}.{nameof(SaveSolvedUnit)}");
            try
            {
                var saveAsOptions = new SaveAsOptions();
                saveAsOptions.OverwriteExistingFile = true;
                try
                {
                    // A failed save is recorded but does not stop the workshared close and reopen
                    // below.
                    docSolve.SaveAs(SolveFilePath, saveAsOptions);
                }
                catch (Exception ex)
                {
                    ProjectData.SetProjectError(ex);
                    var ex2 = ex;
                    ExtApp.thisApp.sl.GarbeRenFailureMessages.Add(new FailureMessage(ex2.StackTrace, "An error occurred while saving the solved model"));
                    Logger.LogDebug("Failed to save document. Exception: " + ex2.Message);
                    Logger.LogWarning(ex2);
                    ProjectData.ClearProjectError();
                }

                if (docSolve.IsWorkshared)
                    return ReopenSavedWorksharedUnit(app, doc, docSolve, saveAsCloudModel);
            }
            catch (Exception ex3)
            {
                ProjectData.SetProjectError(ex3);
                var ex4 = ex3;
                ExtApp.thisApp.sl.Failed = true;
                ExtApp.thisApp.sl.GarbeRenFailureMessages.Add(new FailureMessage(ex4.StackTrace, "Error saving solved project: " + ex4.Message));
                Logger.LogError("Execute", ex4);
                ProjectData.ClearProjectError();
            }

            return docSolve;
        }

        /// <summary>
        /// Closes the workshared solved document and, unless it is saved as a cloud model, reopens
        /// it from SolveFilePath and restores the view that was active.
        /// </summary>
        private Document ReopenSavedWorksharedUnit(UIApplication app, Document doc, Document docSolve, bool saveAsCloudModel)
        {
            Logger.LogDebug($"{nameof(SolveHandler)}.{nameof(ReopenSavedWorksharedUnit)}");
            // The view's UniqueId is captured before closing because element handles from the
            // closed document cannot be used afterwards.
            string uid = ((Element)docSolve.ActiveView).UniqueId;
            try
            {
                SolveTools.CloseCurrentDocument(app, doc, docSolve, false);
            }
            catch (Exception ex)
            {
                ProjectData.SetProjectError(ex);
                var ex2 = ex;
                ExtApp.thisApp.sl.GarbeRenFailureMessages.Add(new FailureMessage(ex2.StackTrace, "An error occurred while closing the solved model"));
                Logger.LogDebug("Failed to close model. Exception: " + ex2.Message);
                Logger.LogWarning(ex2);
                ProjectData.ClearProjectError();
            }

            if (!saveAsCloudModel)
            {
                // If reopening fails, the original docSolve reference is returned and the saved
                // file on disk is unaffected.
                var uiDocument = SolveTools.SafelyOpenAndActivateSolveDocument(app, SolveFilePath, doc.IsModelInCloud);
                var result = docSolve;
                if (uiDocument != null)
                    result = uiDocument.Document;
                else
                {
                    Logger.LogWarning($"Failed to reopen solved model '{SolveFilePath}' after workshared close-reopen cycle. The solved file has been saved successfully.");
                }
                ActivateMatchingView(uiDocument, uid);
                return result;
            }

            return docSolve;
        }

        /// <summary>
        /// Walks every open document and reloads unloaded unit links in each valid document that is
        /// not itself a link.
        /// </summary>
        private void ReloadUnloadedHostLinks(UIApplication app, List<RevitProjectFile> allProjectFiles)
        {
            Logger.LogDebug($"{nameof(SolveHandler)}.{nameof(ReloadUnloadedHostLinks)}");
            DocumentSet documents = app.Application.Documents;
            // DocumentSet gives a non-generic enumerator, so it is disposed in the finally block
            // only if it implements IDisposable.
            var enumerator1 = (IEnumerator)documents.GetEnumerator();
            try
            {
                while (enumerator1.MoveNext())
                {
                    var hostDoc = (Document)enumerator1.Current;
                    if (!hostDoc.IsValidObject || hostDoc.IsLinked)
                        continue;
                    ReloadUnloadedLinksIn(hostDoc, allProjectFiles);
                }
            }
            finally
            {
                (enumerator1 as IDisposable)?.Dispose();
            }
        }

        private void ReloadUnloadedLinksIn(Document hostDoc, List<RevitProjectFile> allProjectFiles)
        {
            Logger.LogDebug($"{nameof(SolveHandler)}.{nameof(ReloadUnloadedLinksIn)}");
            var collector = new FilteredElementCollector(hostDoc);
            collector.OfClass(typeof(RevitLinkType));
            using var enumerator1 = collector.GetEnumerator();
            while (enumerator1.MoveNext())
            {
                var element = enumerator1.Current;
                var linkType = (RevitLinkType)element;
                if (!((Element)linkType).IsExternalFileReference() || linkType.IsNestedLink)
                    continue;
                ReloadUnloadedLink(linkType, allProjectFiles);
            }
        }

        /// <summary>
        /// Reloads a link from its stored path only when it is currently unloaded and belongs to
        /// one of the project files.
        /// </summary>
        private void ReloadUnloadedLink(RevitLinkType rlt, List<RevitProjectFile> allProjectFiles)
        {
            Logger.LogDebug($"{nameof(SolveHandler)}.{nameof(ReloadUnloadedLink)}");
            var status = ((Element)rlt).GetExternalFileReference().GetLinkedFileStatus();
            if (status != LinkedFileStatus.Unloaded)
                return;
            var linkedPath = ModelPathUtils.ConvertModelPathToUserVisiblePath(((Element)rlt).GetExternalFileReference().GetAbsolutePath());
            // Ownership is a plain substring test on the absolute path, so a name that is part of
            // a longer file name also counts as a match.
            var ownerMatches = allProjectFiles.Where(f => linkedPath.Contains(f.DefinitionProjectAddUnit));
            if (ownerMatches.Count() == 0)
                return;
            try
            {
                rlt.Reload();
            }
            catch (Exception ex)
            {
                ProjectData.SetProjectError(ex);
                var ex2 = ex;
                Logger.LogWarning(ex2);
                ProjectData.ClearProjectError();
            }
        }

        /// <summary>
        /// Adds the solved files to the cloud upload queue when the source model is in the cloud or
        /// the result is saved as a cloud model; a local source not saved to the cloud returns at
        /// once.
        /// </summary>
        private void EnqueueCloudUpload(Document doc, FileInfo fiSolveFile, FileInfo fiSolveRevitFile, bool saveAsCloudModel, bool isVersionLimit, List<string> cleanUpFolderIds)
        {
            Logger.LogDebug($"{nameof(SolveHandler)}.{nameof(EnqueueCloudUpload)}");
            // True for a cloud source whose result is saved locally; with saveAsCloudModel true
            // the item just waits in the queue.
            var cloudContext = doc.IsModelInCloud && !saveAsCloudModel;
            if (!cloudContext && !saveAsCloudModel)
                return;
            var cloudItem = new SolveRevitItem(request, lspecFile, fiSolveFile, fiSolveRevitFile, Mirror, ExportFBX, ExportIFC);
            APSTools.CloudModelUploadList.Enqueue(cloudItem);
            if (cloudContext)
            {
                // Dequeue removes the head of the queue, which is this item only when the queue
                // was empty before; that item is then written to a file instead of staying queued.
                var firstQueued = APSTools.CloudModelUploadList.Dequeue();
                firstQueued.SerializeObjectToFile();
            }

            if (saveAsCloudModel && isVersionLimit)
            {
                // With a version limit, the cleanup folder for this solved file is recorded once,
                // so repeated units in the same folder add no duplicate ids.
                string cleanUpFolderId = SolveTools.GetCleanupFolderId(lspecFile, fiSolveRevitFile);
                if (!cleanUpFolderIds.Contains(cleanUpFolderId))
                {
                    cleanUpFolderIds.Add(cleanUpFolderId);
                }
            }
        }

        /// <summary>
        /// Closes the solved document with the final argument true, unlike the false used in the
        /// workshared reopen cycle; a close error is recorded and swallowed.
        /// </summary>
        private void CloseSolvedUnit(UIApplication app, Document doc, Document docSolve)
        {
            Logger.LogDebug($"{nameof(SolveHandler)}.{nameof(CloseSolvedUnit)}");
            try
            {
                SolveTools.CloseCurrentDocument(app, doc, docSolve, true);
            }
            catch (Exception ex)
            {
                ProjectData.SetProjectError(ex);
                var ex2 = ex;
                ExtApp.thisApp.sl.GarbeRenFailureMessages.Add(new FailureMessage(ex2.StackTrace, "An error occurred while closing the solved model"));
                Logger.LogDebug("Failed to close model. Exception: " + ex2.Message);
                Logger.LogWarning(ex2);
                ProjectData.ClearProjectError();
            }
        }

        private void DeleteSolveBackupFiles(FileInfo fiSolveRevitFile)
        {
            Logger.LogDebug($"{nameof(SolveHandler)}.{nameof(DeleteSolveBackupFiles)}");
            // The pattern needs an extra dot segment after the solved suffix, so numbered backup
            // copies such as name plus suffix plus ".0003.rvt" match while the solved file itself
            // does not.
            var array = fiSolveRevitFile.Directory.GetFiles("*" + GarbeRenDefaults.SolvedExtension + ".*.rvt");
            for (int i = 0; i < array.Length; i = checked(i + 1))
            {
                var fileInfo = array[i];
                try
                {
                    // Each delete is attempted on its own; a locked or missing file is logged and
                    // the loop moves on to the next one.
                    fileInfo.Delete();
                }
                catch (Exception ex)
                {
                    ProjectData.SetProjectError(ex);
                    var ex2 = ex;
                    Logger.LogWarning(ex2);
                    ProjectData.ClearProjectError();
                }
            }
        }
    }
}
