/*
 * Uploads solved local Revit models as Autodesk cloud models by draining the shared
 * `APSTools.CloudModelUploadList` queue. For each item it saves the file to a cloud folder, then
 * may run a partial solve, DWG export, publishing and FBX/IFC export on the saved document. Link
 * handling for open documents is switched on before each drain loop and off after it, and per-item
 * failures go either to `SolveHistory.xml` through a fresh `SolveLog` or to a summary dialog. The
 * worksharing helpers synchronize, relinquish and save open documents. The open helpers fall back
 * to a detach-and-resave path when a plain open fails.
 */
using Autodesk.Revit.ApplicationServices;
using Autodesk.Revit.DB;
using Autodesk.Revit.DB.Analysis;
using Autodesk.Revit.DB.ExtensibleStorage;
using Autodesk.Revit.DB.Plumbing;
using Autodesk.Revit.DB.Structure;
using Autodesk.Revit.Exceptions;
using Autodesk.Revit.UI;
using GarbeRen.Common;
using GarbeRen.Common.Models;
using GarbeRen.Revit.Models;
using GarbeRen.Revit.Views;
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;
using System;
using System.Collections.Generic;
using System.Data;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Runtime.CompilerServices;
using System.Text;
using System.Windows;
using System.Windows.Threading;
using FailureMessage = GarbeRen.Common.Models.FailureMessage;

namespace GarbeRen.Revit
{
    public sealed partial class SolveTools
    {
        /// <summary>
        /// Each queued item is read with `Peek` and removed only after its attempt and catch block
        /// finish, so a failing item is still dequeued and the loop moves on. With `showProgress`
        /// false, failures are written to the solve history. With it true, failures are gathered
        /// and shown in one dialog at the end.
        /// </summary>
        public static void UploadAsCloudModelForSolvedModelOnly(string hubId, string projectId, string startingFolderId, UIApplication app, Autodesk.Revit.DB.Document sourceDoc, bool showProgress = false, bool closeSolvedModel = true, List<string> listOfPublishedFiles = null)
        {
            Logger.LogDebug($"{nameof(SolveTools)}.{nameof(UploadAsCloudModelForSolvedModelOnly)}");
            // Paired with the `false` call after the loop, so link management for open documents
            // stays switched on for every upload in the queue.
            ManageAllLinksOfOpeningDocuments(app, true);

            // Warnings are suppressed for the whole drain loop and switched back on only after the
            // queue is empty.
            ExtApp.thisApp.IgnoreWarnings = true;
            var frmProgressBar = ExtApp.thisApp.SolveMultipleProjectsProgress;
            var showUploadProgress = showProgress;
            var failedFiles = new List<FileInfo>();

            // Any earlier progress window is closed and a new upload window is sized to the
            // current queue count. The property is read again because `ShowUploadingProgress`
            // assigns a new window to it.
            if (showProgress)
            {
                if (frmProgressBar != null)
                    frmProgressBar.Close();
                ExtApp.thisApp.ShowUploadingProgress(app, APSTools.CloudModelUploadList.Count);
                frmProgressBar = ExtApp.thisApp.SolveMultipleProjectsProgress;
                frmProgressBar.Message = "Uploading Revit Cloud Models";
            }

            while (APSTools.CloudModelUploadList.Any())
            {
                SolveRevitItem item = null;
                try
                {
                    item = APSTools.CloudModelUploadList.Peek();
                    var sourceFile = item.SolveRevitFile;
                    // An empty folder id is turned into an exception so that the catch below
                    // records the item as failed and the loop continues with the next item.
                    var folderId = APSTools.GetTargetSolvedFolderId(sourceFile, hubId, projectId, startingFolderId);
                    if (String.IsNullOrEmpty(folderId)) {
                        throw new System.ArgumentNullException("folderId", "The folderId cannot be null or empty.");
                    }
                    // The returned document is the source file's own document after it has been
                    // saved to the cloud, so every later step works on the cloud copy.
                    var targetDoc = SaveAsCloudModel(sourceFile, hubId, projectId, folderId, app);
                    // Items with this flag are only uploaded and then closed. Solving and all
                    // exports are skipped.
                    if (!item.SkipSolvingCloudModelPartial)
                    {
                        Autodesk.Revit.DB.Document src = null;
                        // Only lot solves give the partial solve the caller's source document.
                        // Every other request type passes null.
                        if (item.Request == SolveRequest.SolveLot)
                        {
                            src = sourceDoc;
                        }

                        SolveCloudProjectPartial(targetDoc, item.lspecfile, item.Mirror, item.CollectDetails, src);
                        ExportDWG(item.lspecfile, targetDoc, item.Mirror, item.OptSet, item.ExportViews, item.ProjectFile, item.SolveNonRevitFile);
                        if (item.Request == SolveRequest.SolveLot)
                        {
                            Logger.LogTrace("Starting to publish with uploading cloud model", new Dictionary<string, string> { { "OutputLocation", item.OutputLocation }, { "OutputName", item.OutputName }, { "PublishDWF", Conversions.ToString(item.PublishDWF) }, { "PublishDWFx", Conversions.ToString(item.PublishDWFx) }, { "PublishPDF", Conversions.ToString(item.PublishPDF) } });
                            // Publishing runs only for lot solves and hands the caller's
                            // `listOfPublishedFiles` on as `outputFiles`.
                            PublishFormat_DWF_DWFx_PDF(item.OutputLocation, item.OutputName, item.OptSels, sourceDoc, targetDoc, item.ProjectFile, item.PublishDWF, item.PublishDWFx, item.PublishPDF, outputFiles: listOfPublishedFiles);
                            Logger.LogTrace("Finish publishing with uploading cloud model");
                        }
                        if (item.ExportFBX)
                        {
                            ExportFBXViews(targetDoc, item.SolveNonRevitFile);
                        }

                        if (item.ExportIFC)
                        {
                            ExportIFCViews(targetDoc, item.SolveNonRevitFile);
                        }
                    }
                    // With `closeSolvedModel` false the cloud document stays open after the item
                    // is finished.
                    if (closeSolvedModel)
                    {
                        CloseCurrentDocument(app, sourceDoc, targetDoc);
                    }
                }
                catch (Exception ex)
                {
                    var e = ex;
                    // Without the progress UI, a new `SolveLog` replaces `ExtApp.thisApp.sl` and
                    // is marked failed. It gets the exception message plus any pending APS error
                    // text, and is written to `SolveHistory.xml` in the item's project directory.
                    if (!showProgress)
                    {
                        ExtApp.thisApp.sl = new SolveLog(item.Request);
                        var sl = ExtApp.thisApp.sl;
                        sl.Failed = true;
                        sl.ProjectFileName = Path.GetFileNameWithoutExtension(item.SolveRevitFile.FullName);
                        sl.SolvedFilePath = item.SolveRevitFile.FullName;
                        sl.User = Environment.UserName;
                        ExtApp.thisApp.sl.GarbeRenFailureMessages.Add(new FailureMessage(e.StackTrace, "Error uploading solved project: " + e.Message));
                        if (!String.IsNullOrEmpty(APSTools.GetErrorMessage()))
                            ExtApp.thisApp.sl.GarbeRenFailureMessages.Add(new FailureMessage("An error occurred while uploading the cloud model.", "Error uploading solved project: " + APSTools.GetErrorMessage()));
                        sl.UpdateSolveHistory(item.ProjectDir.FullName + "\\SolveHistory.xml");
                    }
                    else
                    {
                        if (showProgress == true)
                        {
                            // With the progress UI on, only the file is remembered here. The
                            // dialog after the loop reports it.
                            failedFiles.Add(item.SolveRevitFile);
                        }
                    }
                    Logger.LogWarning(e);
                }
                // The item is removed here, after its attempt either succeeds or is caught.
                APSTools.CloudModelUploadList.Dequeue();
                if (showProgress)
                {
                    frmProgressBar.ElapsedTime = DateAndTime.Now.Subtract(frmProgressBar.StartTime);
                    // `checked` makes an overflow of the counter throw instead of wrapping round.
                    frmProgressBar.CurrentValue = checked(frmProgressBar.CurrentValue + 1);
                    frmProgressBar.WakeUp();
                }
            }
            // Clearing `IsSolving` marks the upload window as finished once the queue is empty.
            if (showProgress)
                frmProgressBar.IsSolving = false;
            ExtApp.thisApp.IgnoreWarnings = false;
            ManageAllLinksOfOpeningDocuments(app, false);
            // The dialog lists the full path of every file that failed, one per line, under a
            // heading line.
            if (showProgress && failedFiles.Any()) {
                var listOfFailedFiles = new StringBuilder();
                listOfFailedFiles.AppendLine("The following projects have failed to upload:");
                failedFiles.ForEach(file => listOfFailedFiles.AppendLine(file.FullName));
                MessageBox.Show(listOfFailedFiles.ToString(), "An error occurred while uploading the cloud model", MessageBoxButton.OK, MessageBoxImage.Warning);
            }
        }

        /// <summary>
        /// Opens and activates the local file, records its relative-path links, saves it to the
        /// given cloud folder and then repoints those links. The returned value is the same
        /// document, now a cloud model. The hub and project ids are parsed as GUIDs after a leading
        /// `b.` is stripped. For example, `b.` followed by a 36-character GUID leaves only the
        /// GUID, and a string that is not in GUID form makes the `Guid` constructor throw.
        /// </summary>
        internal static Autodesk.Revit.DB.Document SaveAsCloudModel(FileInfo file, string hubId, string projectId, string folderId, UIApplication app)
        {
            Logger.LogDebug($"{nameof(SolveTools)}.{nameof(SaveAsCloudModel)}");
            var targetHubGuid = new Guid(GetHubProjectIdForRevitAPI(hubId));
            var targetProjectGuid = new Guid(GetHubProjectIdForRevitAPI(projectId));
            // The model name comes from the file's base name, made unique within the target folder
            // by `APSTools`.
            var cloudModelName = APSTools.GetUniqueCloudModelName(projectId, folderId, Path.GetFileNameWithoutExtension(file.FullName));

            var srcDoc = app.OpenAndActivateDocument(file.FullName).Document;
            var revitLinks = new FilteredElementCollector(srcDoc).OfClass(typeof(RevitLinkType)).Select(rlt => (RevitLinkType)rlt);
            // Keeps only link types that are external file references, not nested links, and whose
            // stored path type is `Relative`. They are gathered from the local file before the
            // save changes its location.
            var localRelativePathLinkedFiles = revitLinks.Where(rlt => rlt.IsExternalFileReference() && !rlt.IsNestedLink).Select(rlt => new { rlt, efr = rlt.GetExternalFileReference() }).Where(a => a.efr.PathType == PathType.Relative).Select(a => a.rlt).ToList();

            // Save the source file as a cloud model using the Revit API

            srcDoc.SaveAsCloudModel(targetHubGuid, targetProjectGuid, folderId, cloudModelName);

            // The links are redirected only after the document has become a cloud model.
            RedirectLocalRelativeLinkToCloudLink(srcDoc, localRelativePathLinkedFiles);

            return srcDoc;
        }


        /// <summary>
        /// Like the upload loop, but every queued file goes into one target folder, with the hub
        /// and project read from the spec file. There is no progress UI, every document is always
        /// closed, and each failure is always written to the solve history. With
        /// `modifyRevitProjectFiles` set, the matching project entry in the spec file is rewritten
        /// to point at the new cloud model.
        /// </summary>
        private static void ExportCloudModelToSpecificFolder(string lspecfile, UIApplication app, Autodesk.Revit.DB.Document sourceDoc, string targetFolderId, bool modifyRevitProjectFiles = false)
        {
            Logger.LogDebug($"{nameof(SolveTools)}.{nameof(ExportCloudModelToSpecificFolder)}");
            ManageAllLinksOfOpeningDocuments(app, true);

            var hubId = GarbeRenXml.GetAutodeskDocsSelHubSettings(lspecfile);
            var projectId = GarbeRenXml.GetAutodeskDocsSelProjectSettings(lspecfile);

            // Items are peeked and dequeued the same way as in the upload loop, so a failed item
            // does not stall the queue.
            while (APSTools.CloudModelUploadList.Any())
            {
                SolveRevitItem item = null;
                try
                {
                    item = APSTools.CloudModelUploadList.Peek();
                    var sourceFile = item.SolveRevitFile;

                    var targetDoc = SaveAsCloudModel(sourceFile, hubId, projectId, targetFolderId, app);

                    if (modifyRevitProjectFiles)
                    {
                        // Modify save every Revit solved files to Cloud Models
                        var RevitProjectFilesList = GarbeRenXml.GetRevitProjectFiles(lspecfile);
                        // The match compares `SolvedFileName` with the file name including its
                        // extension, and only the first match is used. If nothing matches, the
                        // spec file is left unchanged.
                        var revitProjectFile = RevitProjectFilesList.Where(x => x.SolvedFileName == sourceFile.Name).FirstOrDefault();
                        if (revitProjectFile != null)
                        {
                            // The new entry keeps the solve order, names, rule, mirror flag and
                            // GUID of the old one. It adds the cloud project id, folder id,
                            // project GUID and model GUID read from the saved document, and
                            // `EditProjectFile` finds the entry to replace by the old GUID.
                            var updatedProjectFile = new RevitProjectFile(revitProjectFile.SolveOrder, revitProjectFile.FileName, revitProjectFile.SolvedFileName, revitProjectFile.Rule, revitProjectFile.DontMirror, revitProjectFile.GUID, targetDoc.GetProjectId(), targetDoc.GetCloudFolderId(false), targetDoc.GetCloudModelPath().GetProjectGUID().ToString(), targetDoc.GetCloudModelPath().GetModelGUID().ToString());
                            SettingTools.EditProjectFile(lspecfile, updatedProjectFile, revitProjectFile.GUID);
                        }
                    }

                    CloseCurrentDocument(app, sourceDoc, targetDoc);
                }
                catch (Exception ex)
                {
                    var e = ex;

                    // Failures here always replace `ExtApp.thisApp.sl` with a new failed log and
                    // append it to the item's `SolveHistory.xml`.
                    ExtApp.thisApp.sl = new SolveLog(item.Request);
                    var sl = ExtApp.thisApp.sl;
                    sl.Failed = true;
                    sl.ProjectFileName = Path.GetFileNameWithoutExtension(item.SolveRevitFile.FullName);
                    sl.SolvedFilePath = item.SolveRevitFile.FullName;
                    sl.User = Environment.UserName;
                    ExtApp.thisApp.sl.GarbeRenFailureMessages.Add(new FailureMessage(e.StackTrace, "Error uploading solved project: " + e.Message));
                    if (!String.IsNullOrEmpty(APSTools.GetErrorMessage()))
                        ExtApp.thisApp.sl.GarbeRenFailureMessages.Add(new FailureMessage("An error occurred while uploading the cloud model.", "Error uploading solved project: " + APSTools.GetErrorMessage()));
                    sl.UpdateSolveHistory(item.ProjectDir.FullName + "\\SolveHistory.xml");

                    Logger.LogWarning(e);
                }
                APSTools.CloudModelUploadList.Dequeue();
            }

            ManageAllLinksOfOpeningDocuments(app, false);
        }

        /// <summary>
        /// Removes a leading `b.` so the id can be parsed as a GUID. For example, `b.abc` becomes
        /// `abc`, and any string without that prefix is returned unchanged.
        /// </summary>
        private static string GetHubProjectIdForRevitAPI(string inputString)
        {
            Logger.LogDebug($"{nameof(SolveTools)}.{nameof(GetHubProjectIdForRevitAPI)}");

            if (inputString.StartsWith("b."))
                return inputString.Substring(2);
            else
                return inputString;
        }

        /// <summary>
        /// Exports each 3D view flagged for FBX to its own file in the solve file's directory,
        /// named after the solve file's base name and the view name. For example, `Lot1.rvt` with
        /// view `3D Front` gives `Lot1.3D Front`. An exception stops the remaining views and is
        /// added to `ExtApp.thisApp.sl`, which must already exist.
        /// </summary>
        public static void ExportFBXViews(Autodesk.Revit.DB.Document doc, FileInfo fiSolveFile)
        {
            Logger.LogDebug($"{nameof(SolveTools)}.{nameof(ExportFBXViews)}");
                        
            try
            {
                var fbxOptions = new FBXExportOptions();
                foreach (var vm in SettingTools.GetExport3DViews(doc))
                {
                    if (vm.ExportFBX)
                    {
                        // A one-view set is built for each export, so every flagged view produces
                        // a separate file.
                        var fbxViewSet = new ViewSet();
                        fbxViewSet.Insert(vm.View);
                        doc.Export(fiSolveFile.DirectoryName, Path.GetFileNameWithoutExtension(fiSolveFile.FullName) + "." + vm.View.Name, fbxViewSet, fbxOptions);
                    }
                }
            }
            catch (Exception ex)
            {
                var e = ex;
                ExtApp.thisApp.sl.GarbeRenFailureMessages.Add(new FailureMessage(e.StackTrace, "Error exporting FBX : " + e.Message));
                Logger.LogError(nameof(ExportFBXViews), e);
            }
        }

        /// <summary>
        /// Exports each 3D view flagged for IFC using one shared options object, with the file
        /// named like the FBX export. The export runs inside a transaction that is never committed,
        /// so disposing it at the end of the `using` block rolls back any changes the export made.
        /// Errors stop the loop and are recorded in the current solve log.
        /// </summary>
        public static void ExportIFCViews(Autodesk.Revit.DB.Document doc, FileInfo fiSolveFile)
        {
            Logger.LogDebug($"{nameof(SolveTools)}.{nameof(ExportIFCViews)}");
                      
            try
            {
                using (var transaction = new Transaction(doc, "Export IFC"))
                {
                    transaction.Start();
                    var ifcOptions = new IFCExportOptions();
                    // Fixed export settings apply to every view: IFC4, space boundary level 1,
                    // split walls and columns, and the named option strings.
                    ifcOptions.FileVersion = IFCVersion.IFC4;
                    ifcOptions.SpaceBoundaryLevel = 1;
                    ifcOptions.WallAndColumnSplitting = true;
                    ifcOptions.AddOption("ExportVisibleElementsInView", "True");
                    ifcOptions.AddOption("ExportInternalRevitPropertySets", "True");
                    ifcOptions.AddOption("ExportIFCCommonPropertySets", "True");
                    ifcOptions.AddOption("TessellationLevelOfDetail", "0.5");
                    ifcOptions.AddOption("UseActiveViewGeometry", "True");
                    ifcOptions.AddOption("UseFamilyAndTypeNameForReference", "True");

                    foreach (var vm in SettingTools.GetExport3DViews(doc))
                    {
                        if (vm.ExportIFC)
                        {
                            // Only the view filter changes between iterations, so each file
                            // contains just the elements of its own view.
                            ifcOptions.FilterViewId = vm.View.Id;
                            doc.Export(fiSolveFile.DirectoryName, Path.GetFileNameWithoutExtension(fiSolveFile.FullName) + "." + vm.View.Name, ifcOptions);
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                var e = ex;
                ExtApp.thisApp.sl.GarbeRenFailureMessages.Add(new FailureMessage(e.StackTrace, "Error exporting IFC : " + e.Message));
                Logger.LogError(nameof(ExportIFCViews), e);
            }
        }

        /// <summary>
        /// Does nothing for non-workshared documents. `RelinquishOptions(false)` keeps the user's
        /// borrowed elements and worksets after the sync, and a failed sync is only logged.
        /// </summary>
        public static void SynchronizeWithCentral(Autodesk.Revit.DB.Document doc)
        {
            Logger.LogDebug($"{nameof(SolveTools)}.{nameof(SynchronizeWithCentral)}");
                       
            if (!doc.IsWorkshared)
                return;
            var twOptions = new TransactWithCentralOptions();
            var scOptions = new SynchronizeWithCentralOptions();
            // Leave and do not touch your workset comment
            scOptions.Comment = "Synchronized by 'GarbeRen' with user acceptance.";
            var roOptions = new RelinquishOptions(false);
            scOptions.SetRelinquishOptions(roOptions);
            try
            {
                doc.SynchronizeWithCentral(twOptions, scOptions);
            }
            catch (Exception ex)
            {
                Logger.LogWarning(ex);
            }
        }

        /// <summary>
        /// `RelinquishOptions(true)` gives up everything the current user holds. Unlike the sync
        /// helper, exceptions from this call are not caught here.
        /// </summary>
        public static void RelinquishAllWorksetsOfCurrentUser(Autodesk.Revit.DB.Document doc)
        {
            Logger.LogDebug($"{nameof(SolveTools)}.{nameof(RelinquishAllWorksetsOfCurrentUser)}");
                        
            if (!doc.IsWorkshared)
                return;
            var twOptions = new TransactWithCentralOptions();
            var roOptions = new RelinquishOptions(true);
            WorksharingUtils.RelinquishOwnership(doc, roOptions, twOptions);
        }

        /// <summary>
        /// Saves every open document, other than invalid, linked or read-only ones, that matches a
        /// selected project file. A failure on one document is logged and the loop goes on to the
        /// next.
        /// </summary>
        public static void SaveAnyOpenDocumentsMatchingSelectedProjectFiles(Autodesk.Revit.ApplicationServices.Application app, List<RevitProjectFile> SelProjFiles, bool showWarning = false)
        {
            Logger.LogDebug($"{nameof(SolveTools)}.{nameof(SaveAnyOpenDocumentsMatchingSelectedProjectFiles)}");
            
            foreach (Autodesk.Revit.DB.Document doc in app.Documents)
            {
                if (!doc.IsValidObject || doc.IsLinked || doc.IsReadOnlyFile)
                    continue;

                var docPath = doc.PathName;
                // Workshared local copies are matched by their central model's path. For example,
                // a local copy whose central is `C:\Central\Lot1.rvt` is compared as `Lot1`.
                if (doc.IsWorkshared)
                    docPath = ModelPathUtils.ConvertModelPathToUserVisiblePath(doc.GetWorksharingCentralModelPath());

                var bShouldSave = false;
                // Non-cloud documents match a project entry when both base file names are equal,
                // ignoring the directory and extension.
                IEnumerable<RevitProjectFile> revitProjects = SelProjFiles.Where(p => Path.GetFileNameWithoutExtension(p.FileName) == Path.GetFileNameWithoutExtension(docPath));
                // Cloud models instead match only on an exact SolvedFilePath, which replaces
                // the name match.
                if (doc.IsModelInCloud)
                    revitProjects = SelProjFiles.Where(p => p.SolvedFilePath == docPath);
                if (revitProjects.Any())
                    bShouldSave = true;

                if (bShouldSave)
                {
                    try
                    {
                        // The sync returns at once for non-workshared documents, so for them this
                        // call has no effect.
                        SynchronizeWithCentral(doc);

                        // Only non-workshared cloud models use `SaveCloudModel`. Workshared cloud
                        // models and all local files go through `Save`.
                        if (doc.IsModelInCloud && !doc.IsWorkshared)
                            doc.SaveCloudModel();
                        else
                        {
                            doc.Save();
                        }
                    }
                    catch (Exception ex)
                    {
                        var e = ex;
                        if (showWarning)
                            Logger.messageLogProvider.ShowErrorDialogWhenUnhandledExceptionWithErrorLevel("saving the mode");
                        Logger.LogWarning(e);
                    }
                }
            }
        }

        /// <summary>
        /// Opens a local file detached with its worksets preserved, so it no longer depends on its
        /// old central model. A detached workshared model is saved as a new central over the same
        /// path, overwriting it. A model that is not workshared is saved over the same path only
        /// when `isSourceModelInCloud` is set. The user's ownership is then relinquished and the
        /// model synchronized before the document is returned.
        /// </summary>
        public static Autodesk.Revit.DB.Document OpenAndDetachIfWorkshared(UIApplication app, string filePath, bool isSourceModelInCloud = false)
        {
            Logger.LogDebug($"{nameof(SolveTools)}.{nameof(OpenAndDetachIfWorkshared)}");
            
            // Only files that exist on local or network disk are accepted, so a missing path fails
            // at once rather than inside Revit.
            if (!File.Exists(filePath))
                throw new System.IO.FileNotFoundException($"File not found: {filePath}", filePath);

            Autodesk.Revit.DB.Document doc;

            var openOptions = new OpenOptions();
            openOptions.DetachFromCentralOption = DetachFromCentralOption.DetachAndPreserveWorksets;

            var modelPath = ModelPathUtils.ConvertUserVisiblePathToModelPath(filePath);
            doc = app.OpenAndActivateDocument(modelPath, openOptions, false).Document;
            var saveAsOptions = new SaveAsOptions();
            saveAsOptions.OverwriteExistingFile = true;

            if (doc.IsWorkshared && doc.IsDetached)
            {
                var wso = new WorksharingSaveAsOptions();
                wso.SaveAsCentral = true;
                saveAsOptions.SetWorksharingOptions(wso);
                doc.SaveAs(modelPath, saveAsOptions);

            }
            else if (isSourceModelInCloud)
                doc.SaveAs(modelPath, saveAsOptions);

            // Relinquishing comes before synchronizing, and both calls return at once if the
            // document is not workshared.
            RelinquishAllWorksetsOfCurrentUser(doc);
            SynchronizeWithCentral(doc);

            return doc;
        }

        /// <summary>
        /// Tries a plain open first. A Revit `InvalidOperationException` triggers a retry through
        /// the detach path, which returns the newly activated UI document. Every other failure,
        /// including a failed retry or a cancel, is logged and yields null, so callers must check
        /// for null.
        /// </summary>
        public static UIDocument SafelyOpenAndActivateSolveDocument(UIApplication app, string filePath, bool isSourceModelInCloud = false)
        {
            Logger.LogDebug($"{nameof(SolveTools)}.{nameof(SafelyOpenAndActivateSolveDocument)}");
            

            try
            {
                return app.OpenAndActivateDocument(filePath);
            }
            catch (Autodesk.Revit.Exceptions.InvalidOperationException ex)
            {
                var e = ex;
                Logger.LogWarning($"Revit local/central model conflict detected while opening '{filePath}'. Retrying with detach. Exception: {e.Message}");

                try
                {
                    var doc = OpenAndDetachIfWorkshared(app, filePath, isSourceModelInCloud);
                    // If the retry returns a null or invalid document, control falls through to
                    // the final `return null`.
                    if (doc != null && doc.IsValidObject)
                        return app.ActiveUIDocument;
                }
                catch (Exception ex2)
                {
                    var e2 = ex2;
                    Logger.LogWarning($"Both open attempts failed for '{filePath}'. Original error: {e.Message}. Retry error: {e2.Message}");
                    Logger.LogWarning(e2);
                }
            }
            catch (Autodesk.Revit.Exceptions.OperationCanceledException ex)
            {
                Logger.LogWarning($"User canceled the operation while opening the solved model '{filePath}'. Exception: {ex.Message}");
            }
            catch (Autodesk.Revit.Exceptions.FileNotFoundException ex)
            {
                Logger.LogWarning(ex);
            }
            catch (Autodesk.Revit.Exceptions.FileAccessException ex)
            {
                Logger.LogWarning(ex);
            }
            catch (Exception ex)
            {
                var e = ex;
                Logger.LogWarning($"Unexpected error opening solve document '{filePath}': {e.Message}");
                Logger.LogWarning(e);
                // Only unexpected exceptions are checked for a disk-space cause, using the
                // directory of the file being opened.
                RecordDiskSpaceIfNeeded(e, new FileInfo(filePath).DirectoryName);
            }

            return null;
        }

        /// <summary>
        /// Acts only when the exception message contains `disk space`, compared case-insensitively.
        /// It then adds the disk information for the given path to `ExtApp.thisApp.sl`, and adds
        /// nothing when that information comes back empty.
        /// </summary>
        public static void RecordDiskSpaceIfNeeded(Exception ex, string projectPath)
        {
            Logger.LogDebug($"{nameof(SolveTools)}.{nameof(RecordDiskSpaceIfNeeded)}");
            
            if (ex.Message.IndexOf("disk space", StringComparison.OrdinalIgnoreCase) >= 0)
            {
                var diskSpaceStr = FileTools.GetDiskSpaceInfo(projectPath);
                if (!string.IsNullOrEmpty(diskSpaceStr))
                    ExtApp.thisApp.sl.GarbeRenFailureMessages.Add(new FailureMessage("", $"Disk space at time of failure: {diskSpaceStr}"));
            }
        }
    }
}
