/*
 * Supports a Revit solve workflow: opening, synchronizing and detaching workshared source models
 * for lot jobs, switching and closing documents, making temporary folders for cloud processing,
 * uploading non-Revit files to an Autodesk cloud folder, repointing links to cloud models,
 * unloading and reloading links across open documents, deleting backup folders and running
 * post-mirror solve routines. Document handling funnels through CloseCurrentDocument, which always
 * activates another document before closing the target. Upload failures are not rethrown; they
 * replace the shared ExtApp.thisApp.sl with a failed SolveLog written to SolveHistory.xml beside
 * the lspec file. UnloadLinkOfOpeningDocuments returns the list that ReloadLinkOfOpeningDocuments
 * later uses to restore the same links.
 */
using Autodesk.Revit.DB;
using Autodesk.Revit.DB.Analysis;
using Autodesk.Revit.UI;
using GarbeRen.Common;
using GarbeRen.Common.Enums;
using GarbeRen.Common.Models;
using GarbeRen.Revit.AutoDesk_Platform_Services;
using GarbeRen.Revit.AutoDesk_Platform_Services.Models;
using GarbeRen.Revit.Models;
using GarbeRen.Revit.RevitTaskManager;
using Microsoft.VisualBasic.CompilerServices;
using PCON.Pipeline.SharedLib;
using QLM_LIBRARY;
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Runtime.CompilerServices;
using BindingFlags = System.Reflection.BindingFlags;
using FailureMessage = GarbeRen.Common.Models.FailureMessage;
using FileAttributes = System.IO.FileAttributes;
using Path = System.IO.Path;
using Process = System.Diagnostics.Process;

namespace GarbeRen.Revit
{
    public sealed partial class SolveTools
    {
        #region Private Methods

        #region Solve Tools

        /// <summary>
        /// For lot jobs, each distinct local source path that exists on disk is opened still
        /// attached to central. Non-workshared models are closed and skipped. Workshared ones are
        /// synchronized, closed, reopened detached through OpenAndDetachIfWorkshared and closed
        /// again without saving. activeDoc is reactivated before every close. An exception while
        /// opening is rethrown and ends the loop. Exceptions from the later steps are only logged,
        /// and the next path is processed.
        /// </summary>
        private static void UpdateAndDetachSourceWorksharedModel(UIApplication app, Document activeDoc, List<RevitProjectFile> revitProjectFiles, bool isLotJob = false)
        {
            Logger.LogDebug($"{nameof(SolveTools)}.{nameof(UpdateAndDetachSourceWorksharedModel)}");

            // Non-lot jobs return here without opening or changing any file.
            if (!isLotJob)
                return;

            // Retrieve a list of distinct file paths from RevitProjectFiles
            // that are not cloud models and whose source file exists.
            var distinctFilePaths = revitProjectFiles
                                   .Where(file => !file.IsCloudModel)
                                   .Where(file => File.Exists(file.SourceFilePath))
                                   .Select(file => file.SourceFilePath)
                                   .Distinct();

            // Convert the enumerable results to a list.
            var result = distinctFilePaths.ToList();

            // Attempt to update local work from the central location, save as a
            // local model, and then detach the source model.
            foreach (var mp in result)
            {
                var openOptions = new OpenOptions();
                // DoNotDetach keeps the central link, so the SynchronizeWithCentral call below has
                // a central model to sync with.
                openOptions.DetachFromCentralOption = DetachFromCentralOption.DoNotDetach;
                var mpath = ModelPathUtils.ConvertUserVisiblePathToModelPath(mp);

                Document sourceDoc = null;

                try
                {
                    sourceDoc = app.OpenAndActivateDocument(mpath, openOptions, false).Document;
                }
                catch (Exception ex)
                {
                    throw ex;
                }

                // Check if the document is shared
                if (!sourceDoc.IsWorkshared)
                {
                    // Close the document without saving if it is not shared.
                    CloseCurrentDocument(app, activeDoc, sourceDoc, false);
                    // A non-workshared model has no central to sync with or detach from, so
                    // nothing more is done with it.
                    continue;
                }

                try
                {
                    // Synchronize the source document with the central location
                    SynchronizeWithCentral(sourceDoc);

                    // Close the document to release the lock
                    CloseCurrentDocument(app, activeDoc, sourceDoc, false);

                    // Reopen and detach the document if it is shared
                    sourceDoc = OpenAndDetachIfWorkshared(app, mp, activeDoc.IsModelInCloud);

                    // Close the document without saving
                    CloseCurrentDocument(app, activeDoc, sourceDoc, false);
                }
                catch (Exception ex)
                {
                    // Logged as a warning so that one failing model does not stop the remaining
                    // source paths.
                    Logger.LogWarning(ex);
                } // end try-catch
            } // end foreach
        }

        /// <summary>
        /// this method will activate a document
        /// </summary>
        /// <param name="app"></param>
        /// <param name="doc"></param>
        public static void ActivateDocument(UIApplication app, Document doc)
        {
            Logger.LogDebug($"{nameof(SolveTools)}.{nameof(ActivateDocument)}");

            try
            {
                // Cloud models have no usable local PathName, so they are reopened through their
                // cloud model path. Local models are reopened by file path, which brings an
                // already open document to the front.
                if (doc.IsModelInCloud)
                {
                    app.OpenAndActivateDocument(doc.GetCloudModelPath(), new OpenOptions(), false);
                }
                else
                {
                    app.OpenAndActivateDocument(doc.PathName);
                }
            }
            catch (Autodesk.Revit.Exceptions.InvalidOperationException ex)
            {
                // Only Revit's InvalidOperationException is caught and logged here; any other
                // exception type reaches the caller.
                Logger.LogWarning(ex);
            }
        }

        /// <summary>
        /// This method will close active document
        /// </summary>
        public static void CloseCurrentDocument(UIApplication app, Document documentToActivate, Document documentToClose, bool saveModified)
        {
            Logger.LogDebug($"{nameof(SolveTools)}.{nameof(CloseCurrentDocument)}");

            // The Revit API cannot close the active document, so another document is activated
            // first. With saveModified set to false, unsaved changes in documentToClose are
            // discarded.
            ActivateDocument(app, documentToActivate);
            documentToClose.Close(saveModified);
        }

        /// <summary>
        /// Returns an empty string unless a token is present and saveAsCloudModel is true. In that
        /// case it creates &lt;cloud processing dir&gt;\&lt;new GUID&gt;\&lt;category&gt; and
        /// returns that full path; for example, category "Solved" gives a path ending in
        /// \&lt;guid&gt;\Solved. A new GUID on each call keeps concurrent jobs in separate folders.
        /// </summary>
        public static string GetSolvedPathInTemporaryFolderForCloudProcessing(
            bool saveAsCloudModel,
            string category)
        {
            Logger.LogDebug($"{nameof(SolveTools)}.{nameof(GetSolvedPathInTemporaryFolderForCloudProcessing)}");

            var solvedPath = "";
            if (GarbeRen.Revit.AutoDesk_Platform_Services.TokenHandler.CurrentToken != null && saveAsCloudModel)
            {
                var di_cloudProcessingDir = GarbeRenDefaults.GetCloudProcessingDir();
                var guidString = Guid.NewGuid().ToString();
                var di_cpDir = new DirectoryInfo(di_cloudProcessingDir.FullName + "\\" + guidString);
                // The GUID folder itself is recorded in TempJobFolders, not the category
                // subfolder, so the whole job folder is tracked as temporary.
                ExtApp.thisApp.TempJobFolders.Add(di_cpDir.FullName);
                var di_cloudProcessingDirCategory = new DirectoryInfo(di_cpDir.FullName + "\\" + category);
                // DirectoryInfo.Create also creates any missing parent directories, so the GUID
                // folder is created by this single call.
                di_cloudProcessingDirCategory.Create();
                solvedPath = di_cloudProcessingDirCategory.FullName;

                return solvedPath;
            }
            else
            {
                return solvedPath;
            }
        }

        /// <summary>
        /// Hands the given file list to APSTools for upload to the given hub, project and folder.
        /// Any failure is absorbed here and is not seen by the caller.
        /// </summary>
        public static void UploadNonRevitFiles(UIApplication uiApp, string hubId, string projectId, string folderId, List<FileInfo> filesToUpload, string lspecfile)
        {
            Logger.LogDebug($"{nameof(SolveTools)}.{nameof(UploadNonRevitFiles)}");

            try
            {
                //3. Upload item files for APS
                // Upload ALL files to user-selected ACC directory

                APSTools.UploadItemAlongSideSolvedModel(hubId, projectId, folderId, uiApp, filesToUpload, lspecfile, false);
            }
            catch (Exception ex)
            {
                // A new SolveLog replaces whatever log was in ExtApp.thisApp.sl. It is marked
                // failed, carries the stack trace and message, and is written to SolveHistory.xml
                // in the lspec file's folder.
                ExtApp.thisApp.sl = new SolveLog(SolveRequest.None);
                ExtApp.thisApp.sl.Failed = true;
                ExtApp.thisApp.sl.ProjectFileName = "Upload Attempts";
                ExtApp.thisApp.sl.User = Environment.UserName;
                ExtApp.thisApp.sl.GarbeRenFailureMessages.Add(new FailureMessage(ex.StackTrace, "Error uploading solved file: " + ex.Message));
                var LSdi = new FileInfo(lspecfile).Directory;
                ExtApp.thisApp.sl.UpdateSolveHistory(LSdi.FullName + "\\SolveHistory.xml");

                Logger.LogError(nameof(UploadNonRevitFiles), ex);
            } // end try-catch
        }

        /// <summary>
        /// Takes hub, project and folder ids from rootAPSFolder and uploads nothing when the lspec
        /// setting for non-Revit uploads is off. Otherwise it collects files from the lspec folder
        /// with the solved category included, and adds published files that exist and are not yet
        /// listed. Every exception, including a null rootAPSFolder, is caught below and logged to
        /// the solve history.
        /// </summary>
        public static void UploadNonRevitFiles_LotJobSolve(UIApplication uiApp, string lspecfile, APSFolder rootAPSFolder, bool includedXrayCategory = true, List<string> listOfPublishedFiles = null)
        {
            Logger.LogDebug($"{nameof(SolveTools)}.{nameof(UploadNonRevitFiles_LotJobSolve)}");

            try
            {
                if (rootAPSFolder is null)
                {
                    // This throw is caught by this method's own catch block, so a null folder ends
                    // up as a failure entry in SolveHistory.xml rather than an exception for the
                    // caller.
                    throw new ArgumentNullException("hubId, projectId, folderId", "The hubId, projectId, and folderId cannot be null or empty.");
                }

                var hubId = rootAPSFolder.HubId;
                var projectId = rootAPSFolder.ProjectId;
                var folderId = rootAPSFolder.Id;
                //1. Get the ACC Hub, Project ACC Target directory, and ACC Destination remediation

                var uploadNonRevitFilesToACCAsAdditionalModels = GarbeRenXml.GetAutodeskDocsIncludeNonRevitFileInACCUploadSettings(lspecfile);

                //2. Set files to be upload to the cloud

                var di_projectDir = new FileInfo(lspecfile).Directory;

                if (uploadNonRevitFilesToACCAsAdditionalModels)
                {
                    List<FileInfo> filesToUpload;

                    filesToUpload = APSTools.GetNonRevitModelFilesToUpload(di_projectDir, true, null, includedXrayCategory);

                    if (listOfPublishedFiles != null && listOfPublishedFiles.Any())
                    {
                        foreach (var item in listOfPublishedFiles)
                        {
                            var di = new FileInfo(item);
                            if (di.Exists)
                            {
                                // Duplicates are detected by ordinal string comparison of
                                // FullName, so the same file spelled with different casing counts
                                // as a different file.
                                if (!filesToUpload.Any(x => x.FullName == di.FullName))
                                {
                                    filesToUpload.Add(di);
                                }
                            }
                        }
                    }

                    // This overload has its own catch, so upload errors are recorded there, and
                    // the catch below handles only errors from the steps before it.
                    UploadNonRevitFiles(uiApp, hubId, projectId, folderId, filesToUpload, lspecfile);
                }
            }
            catch (Exception ex)
            {
                ExtApp.thisApp.sl = new SolveLog(SolveRequest.None);
                ExtApp.thisApp.sl.Failed = true;
                ExtApp.thisApp.sl.ProjectFileName = "Upload Attempts";
                ExtApp.thisApp.sl.User = Environment.UserName;
                ExtApp.thisApp.sl.GarbeRenFailureMessages.Add(new FailureMessage(ex.StackTrace, "Error uploading solved file: " + ex.Message));
                var LSdi = new FileInfo(lspecfile).Directory;
                ExtApp.thisApp.sl.UpdateSolveHistory(LSdi.FullName + "\\SolveHistory.xml");

                Logger.LogError(nameof(UploadNonRevitFiles_LotJobSolve), ex);
            } // end try-catch
        }

        /// <summary>
        /// Acts only on cloud-hosted documents that have at least one link. It lists the cloud
        /// Revit models in the host's folder, groups them by name, and reloads each top-level link
        /// whose name is a group key from the last model in that group. Links that resolve to the
        /// host model itself are skipped. The document is then synchronized or saved so the new
        /// link paths persist.
        /// </summary>
        public static void RedirectLocalRelativeLinkToCloudLink(Document docSolve, List<RevitLinkType> links)
        {
            Logger.LogDebug($"{nameof(SolveTools)}.{nameof(RedirectLocalRelativeLinkToCloudLink)}");

            // Exit early if the document is not in the cloud or no links are available
            if (!docSolve.IsModelInCloud || !links.Any())
                return;

            // Extract necessary IDs for the API call
            var projectId = docSolve.GetProjectId();
            var folderId = docSolve.GetCloudFolderId();
            var currentModelGuid = docSolve.GetCloudModelPath().GetModelGUID().ToString();

            // Retrieve the list of models in the cloud folder
            var listOfProjectsModels = APSTools.GetAPSItems(projectId, folderId);
            // Only cloud Revit models take part. They are sorted by GetSortKey before grouping,
            // and the loop below takes the last item of each group.
            var orderedProjectModels = listOfProjectsModels
                                       .Where(item => item is APSRevitCloudModel)
                                       .OrderBy(item => APSTools.GetSortKey(item.NameWithoutExtension));

            // With no cloud Revit models in the folder there is nothing to point links at, and the
            // method returns without saving.
            if (!orderedProjectModels.Any())
                return;

            var groupedModels = APSTools.GetItemGroups(orderedProjectModels.ToList());

            // Iterate through all links to check for local paths
            foreach (var linkedModel in links.Where(l => l.IsNestedLink == false)) // Only process top-level links
            {
                var linkedModelName = linkedModel.Name;

                // Matching is by exact equality between the link type name and a group key; links
                // with no matching group keep their current path.
                if (!groupedModels.ContainsKey(linkedModelName))
                {
                    // Skip if the linked model is not found
                    continue;
                }

                var linkedRvtModel = groupedModels[linkedModelName].LastOrDefault() as APSRevitCloudModel;
                // A link resolving to the host's own model GUID would make the document link to
                // itself, so it is skipped.
                if (linkedRvtModel.ModelGuid == currentModelGuid)
                    continue;

                // The cloud path is built for the region of the host document's cloud model.
                var getNewModelUrn = ModelPathUtils.ConvertCloudGUIDsToCloudPath(
                    docSolve.GetCloudModelPath().Region,
                    new Guid(linkedRvtModel.ProjectGuid),
                    new Guid(linkedRvtModel.ModelGuid)
                    );

                // The link type to reload is looked up again in docSolve by name, and the first
                // element with that name is used.
                var _collector2 = new FilteredElementCollector(docSolve);
                _collector2.OfClass(typeof(RevitLinkType));
                var linkedFileToBeUpdated = (RevitLinkType)_collector2
    .Where(e => e.Name == linkedModelName)
    .FirstOrDefault();

                if (linkedFileToBeUpdated is null)
                {
                    continue;
                }

                try
                {
                    // A failed reload is logged and the remaining links are still processed; the
                    // document is saved afterwards either way.
                    linkedFileToBeUpdated.LoadFrom(getNewModelUrn, null);
                }
                catch (Exception ex)
                {
                    Logger.LogWarning(ex);
                }
            }

            // Synchronize a workshared model, otherwise save the cloud model.
            if (docSolve.IsWorkshared)
            {
                SynchronizeWithCentral(docSolve);
            }
            else
            {
                docSolve.SaveCloudModel();
            }
        }

        /// <summary>
        /// Walks every valid, non-linked open document and handles its top-level link types. With
        /// isUnload true, every such link is unloaded. With false, only links whose status is
        /// Unloaded are reloaded, so loaded links are left as they are. Failures are logged per
        /// link and do not stop the loop.
        /// </summary>
        public static void ManageAllLinksOfOpeningDocuments(UIApplication uiApp, bool isUnload)
        {
            Logger.LogDebug($"{nameof(SolveTools)}.{nameof(ManageAllLinksOfOpeningDocuments)}");

            foreach (Document doc in uiApp.Application.Documents)
            {
                if (!doc.IsValidObject || doc.IsLinked)
                {
                    continue;
                }

                var _collector = new FilteredElementCollector(doc);
                _collector.OfClass(typeof(RevitLinkType));
                foreach (RevitLinkType linkRevit in _collector)
                {
                    if (linkRevit.IsNestedLink)
                    {
                        continue;
                    }

                    try
                    {
                        if (isUnload)
                        {
                            linkRevit.Unload(null);
                        }
                        else
                        {
                            if (linkRevit.GetLinkedFileStatus() == LinkedFileStatus.Unloaded)
                            {
                                linkRevit.Reload();
                            }
                        } // end unload
                    } // end proper revit link
                    catch (Exception ex)
                    {
                        Logger.LogWarning(ex);
                    }
                } // end foreach revit link in doc
            } // end foreach doc
        }

        /// <summary>
        /// Overload that reads hub, project and folder ids and the upload setting from the lspec
        /// file. It collects files from diProj using the caller's category flags and option sets,
        /// then delegates to the first overload for the upload and its failure logging. Errors
        /// while reading settings or collecting files are not caught here.
        /// </summary>
        public static void UploadNonRevitFiles(UIApplication uiApp, string lspecfile, DirectoryInfo diProj,
                                               bool includedSolvedCategory, List<OptSet> optSets = null,
                                               bool includedXrayCategory = true)
        {
            Logger.LogDebug($"{nameof(SolveTools)}.{nameof(UploadNonRevitFiles)}");

            //1. Get the ACC Hub, Project ACC Target directory, and ACC Destination remediation

            var hubId = GarbeRenXml.GetAutodeskDocsSelHubSettings(lspecfile);
            var projectId = GarbeRenXml.GetAutodeskDocsSelProjectSettings(lspecfile);
            var folderId = GarbeRenXml.GetAutodeskDocsSelFolderSettings(lspecfile);
            var uploadNonRevitFilesToACCAsAdditionalModels = GarbeRenXml.GetAutodeskDocsIncludeNonRevitFileInACCUploadSettings(lspecfile);

            if (uploadNonRevitFilesToACCAsAdditionalModels)
            {
                var filesToUpload = APSTools.GetNonRevitModelFilesToUpload(diProj, includedSolvedCategory, optSets, includedXrayCategory);

                UploadNonRevitFiles(uiApp, hubId, projectId, folderId, filesToUpload, lspecfile);
            }
        }

        /// <summary>
        /// In each valid, non-linked open document, unloads the first loaded top-level link whose
        /// name matches linkRevit.Name and returns those link types. Links that are already
        /// unloaded are neither unloaded again nor returned, so a later
        /// ReloadLinkOfOpeningDocuments leaves them unloaded.
        /// </summary>
        public static List<RevitLinkType> UnloadLinkOfOpeningDocuments(UIApplication uiApp, RevitLinkType linkRevit)
        {
            Logger.LogDebug($"{nameof(SolveTools)}.{nameof(UnloadLinkOfOpeningDocuments)}");

            var linkRevitList = new List<RevitLinkType>();

            foreach (Document doc in uiApp.Application.Documents)
            {
                if (!doc.IsValidObject || doc.IsLinked)
                {
                    continue;
                }

                var _collector = new FilteredElementCollector(doc);
                _collector.OfClass(typeof(RevitLinkType));
                foreach (RevitLinkType linkRevitMain in _collector)
                {
                    if (linkRevitMain.IsNestedLink || linkRevitMain.GetLinkedFileStatus() == LinkedFileStatus.Unloaded)
                    {
                        continue;
                    }

                    // Links are matched by link name, so the same link in another open
                    // document is also unloaded.
                    if (linkRevit.Name == linkRevitMain.Name)
                    {
                        linkRevitMain.Unload(null);
                        linkRevitList.Add(linkRevitMain);
                        // At most one link per document is unloaded; later same-named links in
                        // that document stay loaded.
                        break;
                    }
                } // end foreach revit link in doc
            } // end foreach doc

            return linkRevitList;
        }

        /// <summary>
        /// Reloads, in each valid, non-linked open document, the top-level links recorded by
        /// UnloadLinkOfOpeningDocuments. An empty list reloads nothing.
        /// </summary>
        public static void ReloadLinkOfOpeningDocuments(UIApplication uiApp, List<RevitLinkType> linkRevitList)
        {
            Logger.LogDebug($"{nameof(SolveTools)}.{nameof(ReloadLinkOfOpeningDocuments)}");

            foreach (Document doc in uiApp.Application.Documents)
            {
                if (!doc.IsValidObject || doc.IsLinked)
                {
                    continue;
                }

                var _collector = new FilteredElementCollector(doc);
                _collector.OfClass(typeof(RevitLinkType));
                foreach (RevitLinkType linkRevit in _collector)
                {
                    if (linkRevit.IsNestedLink)
                    {
                        continue;
                    }

                    // This matches by element id within the document each unloaded link came from.
                    if (linkRevitList.Any(di => di.Id.Equals(linkRevit.Id) && di.Document.Equals(doc)))
                        linkRevit.Reload();
                }
            } // end foreach doc
        }

        /// <summary>
        /// Does nothing when no names are given. Each folder whose name exactly equals a listed
        /// name is deleted recursively. Folders that fail to delete are collected and reported as
        /// one failure message added to slvLog. Exceptions are not rethrown, so the remaining
        /// folders are still attempted.
        /// </summary>
        public static void DeleteUnusedBackupFolders(List<string> notUsedBackupFolderNames,
                                                     DirectoryInfo[] directoriesInSolveFolder,
                                                     SolveLog slvLog)
        {
            Logger.LogDebug($"{nameof(SolveTools)}.{nameof(DeleteUnusedBackupFolders)}");

            if (notUsedBackupFolderNames.Any())
            {
                var failedFolders = new List<DirectoryInfo>();

                foreach (var diFolder in directoriesInSolveFolder)
                {
                    // Use LINQ to determine if any of the backup folder names exist within the Solve directory
                    var bln_BackupFoldersMatch = notUsedBackupFolderNames.Any(folderName => folderName == diFolder.Name);

                    // if folder exists within the user's backup folder name options, delete the folder
                    if (bln_BackupFoldersMatch)
                    {
                        try
                        {
                            // Delete(true) removes the folder with all its files and subfolders.
                            diFolder.Delete(true);
                        }
                        catch (Exception)
                        {
                            failedFolders.Add(diFolder);
                        }
                    }
                }

                // Check if there are any failed folders
                if (failedFolders.Any())
                {
                    // With two failed folders, A and B, the text becomes the header followed by
                    // A's and B's DirectoryInfo text, each ending with a space and CRLF.
                    var failedFolder = "Failed to delete folder: \r\n";
                    failedFolders.ForEach(di => failedFolder += $"{di} \r\n");

                    // Create and add the failure message to the solve log
                    slvLog.GarbeRenFailureMessages.Add(new FailureMessage(
                        failedFolder,
                        "Please check the folder permissions and try again. If the issue persists, manually delete the folder.")
                    );
                }
            }
        }

        /// <summary>
        /// Reads every solve routine defined in the lspec file. ExecuteSolveRoutines receives the
        /// PostSolve_PostMirror phase and the lspec FileInfo together with the option selections.
        /// </summary>
        public static void Exec_SolveRoutinePhase_PostSolve_PostMirror(string lspecfile,
                                                                       Document doc,
                                                                       List<OptSel> optSels)
        {
            Logger.LogDebug($"{nameof(SolveTools)}.{nameof(Exec_SolveRoutinePhase_PostSolve_PostMirror)}");

            var di = new FileInfo(lspecfile);
            var slvRoutines = new List<RevitSolveRoutine>();
            //Execute the Post-Solve Post-Mirror Solve Routines (macros)
            slvRoutines = SettingTools.GetSolveRoutines(lspecfile);
            ExecuteSolveRoutines(doc, di, optSels, slvRoutines,
                RevitSolveRoutine.SolveRoutinePhase.PostSolve_PostMirror);
        }
        #endregion


        #endregion Private Methods
    }
}
