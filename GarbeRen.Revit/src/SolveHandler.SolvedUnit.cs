  using System;
  using System.Collections;
  using System.Collections.Generic;
  using System.IO;
  using System.Linq;
  using System.Runtime.CompilerServices;
  using System.Windows;
  using GarbeRen.Common;
  using GarbeRen.Common.Models;
  using GarbeRen.Common.ViewModels;
  using GarbeRen.DataIsolation.Interfaces;
  using GarbeRen.Revit.Models;
  using Autodesk.Revit.DB;
  using Autodesk.Revit.Exceptions;
  using Autodesk.Revit.UI;
  using Microsoft.VisualBasic;
  using Microsoft.VisualBasic.CompilerServices;
  using GarbeRen.Revit.ViewModels;
  using FailureMessage = GarbeRen.Common.Models.FailureMessage;
  
  namespace GarbeRen.Revit;

  public partial class SolveHandler : IExternalEventHandler
    {
        private Document OpenSolvedUnitDocument(UIApplication app, Document doc)
        {
            // Log the start of the method
            Logger.LogDebug($"{nameof(SolveHandler)}.{nameof (OpenSolvedUnitDocument)}", null);
            // Cloud and workshared models are opened detached, so the solved copy does not write
            // back to the central or cloud model; local models are opened and activated directly.
            if (doc.IsModelInCloud || doc.IsWorkshared)
            {
                try
                {
                    return SolveTools.OpenAndDetachIfWorkshared(app, SolveFilePath, false);
                }
                catch (Autodesk.Revit.Exceptions.OperationCanceledException ex)
                {
                    // Cancellation is logged as a warning only, while other failures also add an
                    // entry to the shared failure message list.
                    ProjectData.SetProjectError(ex);
                    Logger.LogWarning("User canceled the operation while opening the solved model. Exception: " + ex.Message);
                    ProjectData.ClearProjectError();
                }
                catch (Exception ex)
                {
                    ProjectData.SetProjectError(ex);
                    Exception ex2 = ex;
                    ExtApp.thisApp.sl.GarbeRenFailureMessages.Add(new FailureMessage(ex2.StackTrace, "An error occurred while opening the solved model."));
                    Logger.LogWarning(ex2);
                    ProjectData.ClearProjectError();
                }
                // Reached only after a cancel or failure; null tells the caller no solved document
                // is open.
                return null;
            }
            else
            {
                UIDocument solveDocument = SolveTools.SafelyOpenAndActivateSolveDocument(app, SolveFilePath, false);
                if (solveDocument == null)
                    return null;
                else
                    return solveDocument.Document;
            }
        }

    

        /// <summary>
        /// Sets the project information for the solved unit.
        /// </summary>
        /// <param name="docSolve">The document to set the project information for.</param>
        /// <param name="unit">The solved unit to set the project information for.</param>
        private void SetSolvedUnitProjectInformation(Document docSolve, UnitTabViewModel unit)
        {
            Logger.LogDebug($"{nameof(SolveHandler)}.{nameof (SetSolvedUnitProjectInformation)}", null);
            // When the unit uses the general settings, all four fields come from GeneralInfo
            // together; there is no per-field mix.
            string clientName = Conversions.ToString(Interaction.IIf(unit.IsUseGeneralSettingsForJobSection, GeneralInfo.ClientName, unit.ClientName));
            string address = Conversions.ToString(Interaction.IIf(unit.IsUseGeneralSettingsForJobSection, GeneralInfo.ProjectAddress, unit.ProjectAddress));
            string subdivision = Conversions.ToString(Interaction.IIf(unit.IsUseGeneralSettingsForJobSection, GeneralInfo.Subdivision, unit.Subdivision));
            string lotNumber = Conversions.ToString(Interaction.IIf(unit.IsUseGeneralSettingsForJobSection, GeneralInfo.LotNumber, unit.LotNumber));
            var projectValues = new Dictionary<string, string> {
                { "Client Name", clientName },
                { "Project Address", address },
                { "Subdivision", subdivision },
                { "Lot Number", lotNumber }
            };
            SetProjectInformation(docSolve, projectValues);
        }

        private void ReloadSolvedUnitLinks(Document docSolve, List<RevitProjectFile> allProjectFiles, DirectoryInfo diSolved)
        {
            Logger.LogDebug($"{nameof(SolveHandler)}.{nameof (ReloadSolvedUnitLinks)}", null);
            var elements = new FilteredElementCollector(docSolve);
            elements.OfClass(typeof(RevitLinkType));
            foreach (Element element in elements)
            {
                RevitLinkType linkType = (RevitLinkType)element;
                // Nested links are skipped because they load through their parent link rather than
                // from this document.
                if (!linkType.IsExternalFileReference() || linkType.IsNestedLink)
                    continue;
                this.ReloadSolvedUnitLink(linkType, allProjectFiles, diSolved);
            }
        }

       
        private void ReloadSolvedUnitLink(RevitLinkType rlt, List<RevitProjectFile> allProjectFiles, DirectoryInfo diSolved)
        {
            Logger.LogDebug($"{nameof(SolveHandler)}.{nameof (ReloadSolvedUnitLink)}", null);
            var er = rlt.GetExternalFileReference();
            // Only relative links are retargeted; absolute links are left pointing where they
            // were.
            if (er.PathType != PathType.Relative)
                return;

            var path = ModelPathUtils.ConvertModelPathToUserVisiblePath((er.GetAbsolutePath()));
            string linkedFile = System.IO.Path.GetFileNameWithoutExtension(path);
            // Strips the solved suffix so solved and unsolved links match the same project file;
            // only the last occurrence is cut, so a name holding the suffix twice keeps the first
            // copy.
            if (linkedFile.EndsWith(GarbeRenDefaults.SolvedExtension))
                linkedFile = linkedFile.Substring(0, linkedFile.LastIndexOf(GarbeRenDefaults.SolvedExtension));
            var resolvedFiles = allProjectFiles.Where(rpf => rpf.FileName == linkedFile);
            // Links that match no project file in the configuration are left untouched.
            if (resolvedFiles.Count() == 0)
                return;
            // A link whose target already carries the solved suffix keeps its type name; otherwise
            // ".rvt" in the name is swapped for the solved suffix plus ".rvt", so "A.rvt" becomes
            // "A" + SolvedExtension + ".rvt" inside diSolved.
            string solveFilename = path.Contains(GarbeRenDefaults.SolvedExtension + ".rvt") ?
                diSolved.FullName + @"\" + rlt.Name :
                diSolved.FullName + @"\" + rlt.Name.Replace(".rvt", GarbeRenDefaults.SolvedExtension + ".rvt");
            try
            {
                // A failed load is logged and skipped so one bad link does not stop the rest from
                // being relinked.
                rlt.LoadFrom(ModelPathUtils.ConvertUserVisiblePathToModelPath(solveFilename), null);
            }
            catch (Exception ex)
            {
                ProjectData.SetProjectError(ex);
                Logger.LogWarning(ex);
                ProjectData.ClearProjectError();
            }
        }

       
        private void ActivateSolveViews(Document docSolve, UIApplication uiapp)
        {
            Logger.LogDebug($"{nameof(SolveHandler)}.{nameof (ActivateSolveViews)}", null);
            // Retrieve the element id for the primary solved view
            ElementId elementIdSolvedView = SettingTools.GetElemIdProjectSetting(docSolve, SchemaProvider.PrimarySolveViewSchema());
            // Gather all ViewPlan elements in the document
            var viewplanCollector = new FilteredElementCollector(docSolve);
            viewplanCollector.OfClass(typeof(ViewPlan));
            // Convert to a list of ViewPlan elements
            var viewPlans = viewplanCollector.ToElements().ToList();
            // For each view plan that is not a template and has a valid solve view configuration, activate it
            var activeViewPlans = viewPlans
                .Select(vp => (ViewPlan)vp)
                .Select(vp => new { vp, vpDao = ElementDaoFactory.Create(vp) })
                .Select(x => new { x.vp, x.vpDao, solveViewDao = x.vpDao.GetEntity(SchemaProvider.SolveViewSchema((ElementDao)x.vpDao)) })
                .Where(x => !x.vp.IsTemplate && x.solveViewDao.IsValid())
                .Select(x => new { x.vp, x.vpDao });
            // From the active view plans, grab the element each view belongs to
            var activeViews = activeViewPlans
                .Select(vp => vp.vpDao.GetElement())
                .ToList();
            // Activate each view
            // Cast each element to a ViewPlan (we can be sure it's a ViewPlan because we filtered on ViewPlan earlier)
            foreach (ViewPlan vp in activeViews) 
                // The 'ActiveUIDocument' is the document the UI application is currently associated with.
                uiapp.ActiveUIDocument.ActiveView = vp;
            // After activating all views, set the primary solved view as the active view for the document
            uiapp.ActiveUIDocument.ActiveView = (View)docSolve.GetElement(elementIdSolvedView);
        }

      
        private void PublishUnitOutputs(UnitTabViewModel unit, Document doc, Document docSolve, DirectoryInfo diSolved, ProjectSettings ps, bool saveAsCloudModel)
        {
            Logger.LogDebug($"{nameof(SolveHandler)}.{nameof (PublishUnitOutputs)}", null);
            string jobName = unit.JobName;
            string outputLocation = Path.Combine(unit.JobLocation, unit.JobName);

            if (unit.IsOutPutLocationCustom)
                outputLocation = unit.OutputLocation;
            if (unit.IsOutPutNameCustom)
                jobName = unit.OutputName;

            // Cloud export means the original lives in the cloud and the result is saved as a
            // cloud model; in that case DWF/DWFx/PDF and FBX/IFC are not produced here.
            bool isCloudExport = doc.IsModelInCloud && saveAsCloudModel;
            bool hasCadPdfFormats = unit.IsDWF || unit.IsDWFx || unit.IsPDF;

            if (!isCloudExport && hasCadPdfFormats)
            {
                // Create a RevitProjectFile with just the SolvedFileName for PublishFormat_DWF_DWFx_PDF
                var dummyRevitFile = new RevitProjectFile();
                // Only SolvedFileName is filled in, taken from the solved path without extension.
                dummyRevitFile.SolvedFileName = Path.GetFileNameWithoutExtension(SolveFilePath);

                Logger.LogTrace($"Publishing DWF/DWFx/PDF for MultiFamily unit: {unit.UnitTitle}",
                    new System.Collections.Generic.Dictionary<string, string>
                    {
                        { "OutputLocation", outputLocation },
                        { "OutputName", jobName },
                        { "PublishDWF", Conversions.ToString(unit.IsDWF) },
                        { "PublishDWFx", Conversions.ToString(unit.IsDWFx) },
                        { "PublishPDF", Conversions.ToString(unit.IsPDF) }
                    }
                );
                SolveTools.PublishFormat_DWF_DWFx_PDF(outputLocation, jobName, OptSels, doc, docSolve, dummyRevitFile, unit.IsDWF, unit.IsDWFx, unit.IsPDF, false, null, true, UnitOutputFiles);
                Logger.LogTrace($"Finish publishing DWF/DWFx/PDF for MultiFamily unit: {unit.UnitTitle}");
            } 

            try
            {
                // Material export runs only when requested and the tool is installed; its failures
                // are recorded but do not stop the FBX/IFC export below.
                if (ExportXray && SettingTools.IsXrayInstalled())
                    SolveTools.GenerateMaterialForUnit(doc, docSolve, diSolved, SolveFilePath, saveAsCloudModel, ps, UnitConnectOutputFiles);

            }
            catch (Exception ex)
            {
                ProjectData.SetProjectError(ex);
                Exception ex2 = ex;
                ExtApp.thisApp.sl.GarbeRenFailureMessages.Add(new FailureMessage(ex2.StackTrace, "Error exporting Pipeline Connect : " + ex2.Message));
                Logger.LogWarning(ex2);
                ProjectData.ClearProjectError();
            }

            // --- FBX Export ---
            // Export FBX/IFC unless this is a cloud-only export
            if (!isCloudExport)
            {
                SolveTools.ExportIFCAndFBXForUnit(doc, docSolve, diSolved, SolveFilePath, saveAsCloudModel, ExportFBX, ExportIFC);
            }
        }

        /// <summary>
        /// Saves the solved unit document and handles workshared document reopening if necessary.
        /// </summary>
        /// <param name="app">The Revit UI application.</param>
        /// <param name="doc">The original document.</param>
        /// <param name="docSolve">The document to be saved.</param>
        /// <param name="saveAsCloudModel">Indicates whether to save as a cloud model.</param>
        /// <returns>The possibly reopened document if it was workshared.</returns>
        private Document SaveSolvedUnit(UIApplication app, Document doc, Document docSolve, bool saveAsCloudModel)
        {
            Logger.LogDebug($"{nameof(SolveHandler)}.{nameof (SaveSolvedUnit)}", null);
            try
            {
                var so = new SaveAsOptions();
                so.OverwriteExistingFile = true;
                try
                {
                    // A failed SaveAs is recorded but does not end the method, so a workshared
                    // document still goes through the close and reopen cycle.
                    docSolve.SaveAs(SolveFilePath, so);
                }
                catch (Exception ex)
                {
                    ProjectData.SetProjectError(ex);
                    Exception ex2 = ex;
                    ExtApp.thisApp.sl.GarbeRenFailureMessages.Add(new FailureMessage(ex2.StackTrace, "An error occurred while saving the solved model"));
                    Logger.LogDebug($"Failed to save document. Exception: {ex2.Message}");
                    Logger.LogWarning(ex2);
                    ProjectData.ClearProjectError();
                }

                // Workshared documents are closed and reopened after saving; the returned document
                // replaces docSolve for the caller.
                if (docSolve.IsWorkshared)
                    return this.ReopenSavedWorksharedUnit(app, doc, docSolve, saveAsCloudModel);
            }
            catch (Exception ex)
            {
                ProjectData.SetProjectError(ex);
                Exception ex2 = ex;
                // Only failures outside the SaveAs call mark the whole run as failed.
                ExtApp.thisApp.sl.Failed = true;
                ExtApp.thisApp.sl.GarbeRenFailureMessages.Add(new FailureMessage(ex2.StackTrace, "Error saving solved project: " + ex2.Message));
                Logger.LogError("Execute", ex2);
                ProjectData.ClearProjectError();
            }

            // Non-workshared documents, and any failure path, return the same docSolve that was
            // passed in.
            return docSolve;
        }

        /// <summary>
        /// Closes the solved unit document and reopens it if necessary.
        /// </summary>
        /// <param name="app">The Revit UI application.</param>
        /// <param name="doc">The original document.</param>
        /// <param name="docSolve">The solved unit document to be closed and reopened.</param>
        private Document ReopenSavedWorksharedUnit(UIApplication app, Document doc, Document docSolve, bool saveAsCloudModel)
        {
            Logger.LogDebug($"{nameof(SolveHandler)}.{nameof(ReopenSavedWorksharedUnit)}", null);

            // Capture the solved view's UniqueId before closing, so the matching view
            // can be activated again after reopening.
            string savedViewUniqueId = docSolve.ActiveView.UniqueId;

            try
            {
                SolveTools.CloseCurrentDocument(app, doc, docSolve, false);
            }
            catch (Exception ex)
            {
                ProjectData.SetProjectError(ex);
                Exception ex2 = ex;
                ExtApp.thisApp.sl.GarbeRenFailureMessages.Add(new FailureMessage(ex2.StackTrace, "An error occurred while closing the solved model"));
                Logger.LogDebug($"Failed to close model. Exception: {ex2.Message}");
                Logger.LogWarning(ex2);
                ProjectData.ClearProjectError();
            }

            // For cloud models, the solved document is not reopened.
            if (saveAsCloudModel)
                return docSolve; // Return the unactivated solve document

            UIDocument solveDocument = SolveTools.SafelyOpenAndActivateSolveDocument(app, SolveFilePath, doc.IsModelInCloud);
            // If reopening fails, the closed docSolve is returned so the caller still gets a
            // non-null reference.
            var result = docSolve;  // Fallback to originally saved document
            if (solveDocument != null)
                result = solveDocument.Document;
            else
            {
                Logger.LogWarning($"Failed to reopen solved model '{SolveFilePath}' after workshared close-reopen cycle. The solved file has been saved successfully.");
            }
            
            // Restore the solved view by UniqueId
            ActivateMatchingView(solveDocument, savedViewUniqueId);
            return result;
        }

        /// <summary>
        /// Reloads unloaded linked documents in the host project if they belong to the current configuration.
        /// </summary>
        /// <param name="app">The Revit UI application.</param>
        /// <param name="allProjectFiles">List of all project files in the configuration.</param>
        private void ReloadUnloadedHostLinks(UIApplication app, List<RevitProjectFile> allProjectFiles)
        {
            Logger.LogDebug($"{nameof(SolveHandler)}.{nameof (ReloadUnloadedHostLinks)}", null);
            // Iterate over all documents in the Revit application
            IEnumerator enumerator = default;
            try
            {
                enumerator = app.Application.Documents.GetEnumerator();

                // Every open document is checked, so links unloaded in any open host get a chance
                // to reload.
                while (enumerator.MoveNext())
                {
                    Document doc = (Document)enumerator.Current;

                    // Check if the document is valid and not a linked document
                    if (!doc.IsValidObject || doc.IsLinked)
                        continue;

                    this.ReloadUnloadedLinksIn(doc, allProjectFiles);
                }
            }
            finally
            {
                // The enumerator is disposed in the finally block so that it is released even if a
                // reload throws.
                if (enumerator is System.IDisposable)
                    (enumerator as System.IDisposable).Dispose();
            }
        }

        /// <summary>
        /// Reloads unloaded links within the specified host document.
        /// </summary>
        /// <param name="hostDoc">The host document to reload links in.</param>
        /// <param name="allProjectFiles">List of all project files in the configuration.</param>
        private void ReloadUnloadedLinksIn(Document hostDoc, List<RevitProjectFile> allProjectFiles)
        {
            Logger.LogDebug($"{nameof(SolveHandler)}.{nameof (ReloadUnloadedLinksIn)}", null);
            // Create a collector to find all RevitLinkType elements in the document
            var elements = new FilteredElementCollector(hostDoc);
            elements.OfClass(typeof(RevitLinkType));

            foreach (Element element in elements)
            {
                RevitLinkType linkType = (RevitLinkType)element;
                // Check if the linked file is an external file reference and isn't nested
                if (!linkType.IsExternalFileReference() || linkType.IsNestedLink)
                    continue;

                this.ReloadUnloadedLink(linkType, allProjectFiles);
            }
        }

        /// <summary>
        /// Reloads a specific unloaded link if it belongs to the configuration.
        /// </summary>
        /// <param name="rlt">The RevitLinkType representing the link.</param>
        /// <param name="allProjectFiles">List of all project files in the configuration.</param>
        private void ReloadUnloadedLink(RevitLinkType rlt, List<RevitProjectFile> allProjectFiles)
        {
            Logger.LogDebug($"{nameof(SolveHandler)}.{nameof (ReloadUnloadedLink)}", null);
            // Check if the link status is unloaded
            if (rlt.GetExternalFileReference().GetLinkedFileStatus() != LinkedFileStatus.Unloaded)
                return;

            string linkModelPath = ModelPathUtils.ConvertModelPathToUserVisiblePath((rlt.GetExternalFileReference().GetAbsolutePath()));
            // Only links whose path matches a backup entry among the configuration files are
            // reloaded.
            var backupFiles = allProjectFiles.Where(rpf => linkModelPath.Contains(rpf.FileName));
            if (backupFiles.Count() == 0)
                return;
            // Attempt to reload the unloaded link 
            try
            {
                // Reload uses the link's existing path, unlike the solved-unit relink which loads
                // from diSolved.
                rlt.Reload();
            }
            catch (Exception ex)
            {
                ProjectData.SetProjectError(ex);
                Logger.LogWarning(ex);
                ProjectData.ClearProjectError();
            }
        }

        /// <summary>
        /// Adds the solved unit to the cloud model upload list when needed.
        /// </summary>
        /// <param name="doc">The original document.</param>
        /// <param name="fiSolveFile">The file info of the solved file.</param>
        /// <param name="fiSolveRevitFile">The file info of the solved Revit file.</param>
        /// <param name="saveAsCloudModel">Indicates whether to save as a cloud model.</param>
        /// <param name="isVersionLimit">Indicates whether a version limit applies.</param>
        /// <param name="cleanUpFolderIds">List of cleanup folder ids.</param>
        private void EnqueueCloudUpload(Document doc, FileInfo fiSolveFile, FileInfo fiSolveRevitFile, bool saveAsCloudModel, bool isVersionLimit, List<string> cleanUpFolderIds)
        {
            Logger.LogDebug($"{nameof(SolveHandler)}.{nameof(EnqueueCloudUpload)}", null);

            // A unit needs cloud upload when:
            //   a) original is in the cloud and we're not saving as a cloud model, OR
            //   b) we're saving as a cloud model
            bool needsCloudUpload = (doc.IsModelInCloud && !saveAsCloudModel) || saveAsCloudModel;

            if (!needsCloudUpload)
                return;

            var sit = new SolveRevitItem(this.request, this.lspecFile, fiSolveFile, fiSolveRevitFile, this.Mirror, this.ExportFBX, this.ExportIFC);
            // The item is enqueued first even in the serialize case, then taken straight back off
            // below.
            APSTools.CloudModelUploadList.Enqueue(sit);

            // When the original is in the cloud and not saved as a cloud model,
            // take the item back off the list and serialize it to file.
            if (doc.IsModelInCloud && !saveAsCloudModel)
            {
                // Dequeue removes the head of the queue, which is this item only if nothing else
                // was queued before it.
                var sit2 = APSTools.CloudModelUploadList.Dequeue();
                sit2.SerializeObjectToFile();
            }

            // Collect the cleanup folder id of each cloud model with a version limit.
            if (saveAsCloudModel && isVersionLimit)
            {
                string unitCleanUpFolder = SolveTools.GetCleanupFolderId(this.lspecFile, fiSolveRevitFile);
                // Duplicates are skipped, so each folder id is listed once even when several units
                // share a folder.
                if (!cleanUpFolderIds.Contains(unitCleanUpFolder))
                {
                    cleanUpFolderIds.Add(unitCleanUpFolder); // Save folder IDs for later
                }
            }
        }

        /// <summary>
        /// Closes the solved unit document without saving changes.
        /// </summary>
        /// <param name="app">The Revit UI application.</param>
        /// <param name="doc">The original document to restore focus to.</param>
        /// <param name="docSolve">The solved unit document to close.</param>
        private void CloseSolvedUnit(UIApplication app, Document doc, Document docSolve)
        {
            Logger.LogDebug($"{nameof(SolveHandler)}.{nameof (CloseSolvedUnit)}", null);
            try
            {
                // The final flag differs from the workshared close in ReopenSavedWorksharedUnit,
                // which passes false.
                SolveTools.CloseCurrentDocument(app, doc, docSolve, true);
            }
            catch (Exception ex)
            {
                ProjectData.SetProjectError(ex);
                Exception ex2 = ex;
                ExtApp.thisApp.sl.GarbeRenFailureMessages.Add(new FailureMessage(ex2.StackTrace, "An error occurred while closing the solved model"));
                Logger.LogDebug($"Failed to close model. Exception: {ex2.Message}");
                Logger.LogWarning(ex2);
                ProjectData.ClearProjectError();
            }
        }

        /// <summary>
        /// Deletes backup files that are generated during the solve operation.
        /// </summary>
        /// <param name="fiSolveRevitFile">The file info of the solved Revit file.</param>
        private void DeleteSolveBackupFiles(FileInfo fiSolveRevitFile)
        {
            Logger.LogDebug($"{nameof(SolveHandler)}.{nameof (DeleteSolveBackupFiles)}", null);
            // The pattern matches files with an extra dotted segment between the solved suffix and
            // ".rvt", such as "A" + SolvedExtension + ".0001.rvt"; the solved file itself, with no
            // middle segment, does not match.
            var backupFiles = fiSolveRevitFile.Directory.GetFiles($"*{GarbeRenDefaults.SolvedExtension}.*.rvt");
            int i = 0;
            int j = backupFiles.Length;
            while (i < j)
            {
                FileInfo backupFile = backupFiles[i];
                try
                {
                    // Each delete is tried on its own, so a locked file is logged and the rest are
                    // still removed.
                    backupFile.Delete();
                }
                catch (Exception ex)
                {
                    ProjectData.SetProjectError(ex);
                    Logger.LogWarning(ex);
                    ProjectData.ClearProjectError();
                }
                // Overflow checking cannot trip here since i stops at the array length.
                i = checked(i + 1);
            }
        }
    }
