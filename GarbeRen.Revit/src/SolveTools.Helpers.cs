/*
 * Helpers for the solve workflow: they open, activate and close Revit documents, upload non-Revit
 * files to a cloud folder, repoint links to cloud models, unload and reload links in every open
 * host document, delete backup folders, mirror levels and run post-mirror solve routines. Several
 * methods share state on ExtApp.thisApp: the solve log sl, TempJobFolders and
 * IsRotatedPlanForMirror. UnloadLinkOfOpeningDocuments returns the list that
 * ReloadLinkOfOpeningDocuments later expects. CloseCurrentDocument activates another document
 * before closing one, and the sync-and-detach routine relies on that for each source file.
 */
using GarbeRen.Common.Models;
using GarbeRen.Revit.Models;
using GarbeRen.Common;
using GarbeRen.Revit.AutoDesk_Platform_Services.Models;
using Autodesk.Revit.UI.Events;

namespace GarbeRen.Revit;

public sealed partial class SolveTools {
    /// <summary>
    /// Runs only for lot jobs. Each local source file is opened attached, synchronized with
    /// central, closed, reopened through OpenAndDetachIfWorkshared, then closed again, and
    /// activeDoc is made active before each close. If opening a path throws, the exception
    /// propagates and the remaining paths are not processed. Failures during sync or reopen are
    /// logged, and the loop moves on.
    /// </summary>
    private static void UpdateAndDetachSourceWorksharedModel(UIApplication app, Document activeDoc, List<RevitProjectFile> revitProjectFiles, bool isLotJob = false) {
        Logger.LogDebug($"{nameof(SolveTools)}.{nameof(UpdateAndDetachSourceWorksharedModel)}");

        if (!isLotJob)
            return;

        // Cloud models and missing files are dropped. Distinct keeps several project files that
        // share one source path from processing that file more than once.
        var sourceFilePaths = revitProjectFiles
            .Where(file => !file.IsCloudModel)
            .Where(file => File.Exists(file.SourceFilePath))
            .Select(file => file.SourceFilePath)
            .Distinct();

        var workSharedPaths = sourceFilePaths.ToList();

        foreach (var path in workSharedPaths) {
            var openOptions = new OpenOptions();
            // Opening with DoNotDetach keeps the central link, so SynchronizeWithCentral below can
            // run against it.
            openOptions.DetachFromCentralOption = DetachFromCentralOption.DoNotDetach;

            var modelPath = ModelPathUtils.ConvertUserVisiblePathToModelPath(path);
            Document? doc = null;

            try {
                doc = app.OpenAndActivateDocument(modelPath, openOptions, false).Document;
            } catch (Exception) {
                throw;
            }

            // A file that is not workshared has nothing to sync or detach, so it is closed unsaved
            // and skipped.
            if (!doc.IsWorkshared) {
                CloseCurrentDocument(app, activeDoc, doc, false);
                continue;
            }

            try {
                // Sync happens before the detached reopen, so the central model holds the latest
                // changes first.
                SynchronizeWithCentral(doc);
                CloseCurrentDocument(app, activeDoc, doc, false);

                // Reload the file as Detached
                doc = OpenAndDetachIfWorkshared(app, path, activeDoc.IsModelInCloud);
                CloseCurrentDocument(app, activeDoc, doc, false);
            } catch (Exception ex) {
                Logger.LogWarning(ex);
            }
        }
    }

    /// <summary>
    /// Reopens an already known document through OpenAndActivateDocument so it becomes the active
    /// one. Cloud models go through their cloud model path, and local ones through PathName. Only
    /// Revit's InvalidOperationException is caught and logged, and any other exception reaches the
    /// caller.
    /// </summary>
    public static void ActivateDocument(UIApplication app, Document doc) {
        Logger.LogDebug($"{nameof(SolveTools)}.{nameof(ActivateDocument)}");

        try {
            if (doc.IsModelInCloud)
                app.OpenAndActivateDocument(doc.GetCloudModelPath(), new OpenOptions(), false);
            else {
                app.OpenAndActivateDocument(doc.PathName);
            }
        } catch (Autodesk.Revit.Exceptions.InvalidOperationException ex) {
            Logger.LogWarning(ex);
        }
    }

    /// <summary>
    /// The activation comes first, so documentToClose is no longer the active document when Close
    /// runs. By default changes are discarded.
    /// </summary>
    public static void CloseCurrentDocument(UIApplication app, Document documentToActivate, Document documentToClose, bool saveModified = false) {
        Logger.LogDebug($"{nameof(SolveTools)}.{nameof(CloseCurrentDocument)}");

        ActivateDocument(app, documentToActivate);
        documentToClose.Close(saveModified);
    }

    /// <summary>
    /// Returns an empty string unless an APS token exists and saveAsCloudModel is true. Otherwise
    /// it creates &lt;cloud processing dir&gt;\&lt;new GUID&gt;\&lt;category&gt; and returns that
    /// full path. For example, category "Solved" yields a fresh "...\&lt;GUID&gt;\Solved" on each
    /// call.
    /// </summary>
    public static string GetSolvedPathInTemporaryFolderForCloudProcessing(bool saveAsCloudModel, string category) {
        Logger.LogDebug($"{nameof(SolveTools)}.{nameof(GetSolvedPathInTemporaryFolderForCloudProcessing)}");

        var path = "";

        var tokenExists = AutoDesk_Platform_Services.TokenHandler.CurrentToken is not null;

        if (tokenExists && saveAsCloudModel) {
            var cloudProcessingDi = GarbeRenDefaults.GetCloudProcessingDir();
            var guid = Guid.NewGuid().ToString();
            DirectoryInfo guidCopiedFolder = new(cloudProcessingDi.FullName + "\\" + guid);
            // The GUID folder, not the category subfolder, is recorded, so TempJobFolders refers
            // to the whole job folder.
            ExtApp.thisApp.TempJobFolders.Add(guidCopiedFolder.FullName);

            DirectoryInfo solvedDi = new(guidCopiedFolder.FullName + "\\" + category);
            solvedDi.Create();

            path = solvedDi.FullName;
            return path;
        } else {

            return path;

        }
    }

    /// <summary>
    /// Upload failures never reach the caller. They replace ExtApp.thisApp.sl with a new failed log
    /// titled "Upload Attempts" and append it to SolveHistory.xml in the lspec file's directory.
    /// </summary>
    public static void UploadNonRevitFiles(UIApplication uiApp, string hubId, string projectId, string folderId, List<FileInfo> filesToUpload, string lspecfile) {
        Logger.LogDebug($"{nameof(SolveTools)}.{nameof(UploadNonRevitFiles)}");

        try {
            APSTools.UploadItemAlongSideSolvedModel(hubId, projectId, folderId, uiApp, filesToUpload, lspecfile, false);
        } catch (Exception ex) {
            ExtApp.thisApp.sl = new(SolveRequest.None);
            ExtApp.thisApp.sl.Failed = true;
            ExtApp.thisApp.sl.ProjectFileName = "Upload Attempts";
            ExtApp.thisApp.sl.User = Environment.UserName;
            ExtApp.thisApp.sl.GarbeRenFailureMessages.Add(new(ex.StackTrace, "Error uploading solved file: " + ex.Message));

            DirectoryInfo diProj = new FileInfo(lspecfile).Directory;
            ExtApp.thisApp.sl.UpdateSolveHistory(diProj.FullName + "\\SolveHistory.xml");

            Logger.LogError(nameof(UploadNonRevitFiles), ex);
        }
    }

    /// <summary>
    /// Lot-job variant: the target hub, project and folder come from rootAPSFolder rather than from
    /// the lspec settings. Nothing is uploaded unless the lspec setting for non-Revit uploads is
    /// on.
    /// </summary>
    public static void UploadNonRevitFiles_LotJobSolve(UIApplication uiApp, string lspecfile, APSFolder rootAPSFolder, bool includedXrayCategory = true, List<string>? listOfPublishedFiles = null) {
        Logger.LogDebug($"{nameof(SolveTools)}.{nameof(UploadNonRevitFiles_LotJobSolve)}");

        try {
            // Thrown inside the try, so a missing folder ends up as a failure entry in the solve
            // history instead of propagating.
            if (rootAPSFolder is null)
                throw new ArgumentNullException("hubId, projectId, folderId", "The hubId, projectId, and folderId cannot be null or empty.");

            var hubId = rootAPSFolder.HubId;
            var projectId = rootAPSFolder.ProjectId;
            var folderId = rootAPSFolder.Id;

            var isUploadNonRevitSet = GarbeRenXml.GetAutodeskDocsIncludeNonRevitFileInACCUploadSettings(lspecfile);
            var di = new FileInfo(lspecfile).Directory;

            if (isUploadNonRevitSet) {
                var filesToUpload = APSTools.GetNonRevitModelFilesToUpload(di, true, null, includedXrayCategory);

                // A published file is added only if it exists and no queued file already has the
                // same extension. If a ".pdf" is queued, a published ".pdf" is skipped. The
                // comparison is case-sensitive, so ".PDF" would still be added.
                if (listOfPublishedFiles is not null && listOfPublishedFiles.Any()) {
                    foreach (var publishedFpath in listOfPublishedFiles) {
                        FileInfo fi = new(publishedFpath);
                        if (fi.Exists)
                            if (!filesToUpload.Any(x => x.Extension.Equals(fi.Extension)))
                                filesToUpload.Add(fi);
                    }

                }
                // That overload catches its own upload errors, so the catch below sees only
                // failures from the null check, settings or file gathering.
                UploadNonRevitFiles(uiApp, hubId, projectId, folderId, filesToUpload, lspecfile);
            }

        } catch (Exception ex) {
            ExtApp.thisApp.sl = new(SolveRequest.None);
            ExtApp.thisApp.sl.Failed = true;
            ExtApp.thisApp.sl.ProjectFileName = "Upload Attempts";
            ExtApp.thisApp.sl.User = Environment.UserName;
            ExtApp.thisApp.sl.GarbeRenFailureMessages.Add(new(ex.StackTrace, "Error uploading solved file: " + ex.Message));

            DirectoryInfo diProj = new FileInfo(lspecfile).Directory;
            ExtApp.thisApp.sl.UpdateSolveHistory(diProj.FullName + "\\SolveHistory.xml");

            Logger.LogError(nameof(UploadNonRevitFiles_LotJobSolve), ex);
        }
    }

    /// <summary>
    /// Applies only to cloud documents that have links. It lists the Revit cloud models in the
    /// solved document's own folder and reloads each top-level link whose name matches a group. The
    /// link is reloaded from the group's last model unless that model is the solved document
    /// itself. The document is then synced or saved.
    /// </summary>
    public static void RedirectLocalRelativeLinkToCloudLink(Document docSolve, List<RevitLinkType> links) {
        Logger.LogDebug($"{nameof(SolveTools)}.{nameof(RedirectLocalRelativeLinkToCloudLink)}");

        if (!docSolve.IsModelInCloud || !links.Any())
            return;

        var projectId = docSolve.GetProjectId();
        var destinationFolderId = docSolve.GetCloudFolderId(false);

        var cloudModelGuid = docSolve.GetCloudModelPath().GetModelGUID().ToString();

        // Sorted by GetSortKeyForVersion before grouping. LastOrDefault below takes the final
        // entry of a group as the model to use.
        var accRvtModelsInFolder = APSTools.GetAPSItems(projectId, destinationFolderId)
            .Where(item => item is APSRevitCloudModel)
            .OrderBy(item => APSTools.GetSortKeyForVersion(item.NameWithoutExtension));

        if (!accRvtModelsInFolder.Any())
            return;

        var itemGroups = APSTools.GetItemGroups(accRvtModelsInFolder.ToList());

        var linkRevitToProcess = links.Where(link => !link.IsNestedLink);

        foreach (var revitLink in linkRevitToProcess) {
            var linkName = revitLink.Name;

            // The link type's Name must equal a group key exactly. Links without a match keep
            // their current source.
            if (!itemGroups.ContainsKey(linkName))
                continue;

            var cloudModelToUse = (APSRevitCloudModel)itemGroups[linkName].LastOrDefault();

            // Skipped so a link is never pointed back at the model being solved.
            var isSameCloudModel = cloudModelToUse.ModelGuid == cloudModelGuid;
            if (isSameCloudModel)
                continue;

            // The cloud path is built in the region of the solved document's cloud model.
            var cloudModelPath = ModelPathUtils.ConvertCloudGUIDsToCloudPath(
                docSolve.GetCloudModelPath().Region,
                new Guid(cloudModelToUse.ProjectGuid),
                new Guid(cloudModelToUse.ModelGuid));

            // The link is looked up again by Id in docSolve, and the load is skipped if that
            // element is not found there.
            var cloudLinkToUse = new FilteredElementCollector(docSolve)
                .OfClass(typeof(RevitLinkType))
                .Where(elem => elem.Id.Equals(revitLink.Id))
                .FirstOrDefault() as RevitLinkType;

            if (cloudLinkToUse is not null) {
                try {
                    cloudLinkToUse.LoadFrom(cloudModelPath, null);
                } catch (Exception ex) {
                    // A failed load is logged, and the remaining links are still processed.
                    Logger.LogWarning(ex);
                }
            }
        }

        // Runs whenever at least one cloud model was found in the folder, even if no link was
        // reloaded.
        if (docSolve.IsWorkshared)
            SynchronizeWithCentral(docSolve);
        else
            docSolve.SaveCloudModel();
    }

    /// <summary>
    /// Visits every valid, non-linked open document. It either unloads all top-level link types or
    /// reloads only those whose status is Unloaded. Failures for each link are logged, and the loop
    /// continues.
    /// </summary>
    public static void ManageAllLinksOfOpeningDocuments(UIApplication uiApp, bool isUnload) {
        Logger.LogDebug($"{nameof(SolveTools)}.{nameof(ManageAllLinksOfOpeningDocuments)}");

        foreach (Document doc in uiApp.Application.Documents) {
            if (!doc.IsValidObject || doc.IsLinked)
                continue;
            var fec = new FilteredElementCollector(doc);
            fec.OfClass(typeof(RevitLinkType));

            foreach (RevitLinkType linkRevit in fec) {
                if (linkRevit.IsNestedLink)
                    continue;
                try {
                    if (isUnload)
                        linkRevit.Unload(null);
                    else {
                        var status = linkRevit.GetLinkedFileStatus();
                        if (status == LinkedFileStatus.Unloaded)
                            linkRevit.Reload();
                    }
                } catch (Exception ex) {
                    Logger.LogWarning(ex);
                }
            }
        }
    }

    /// <summary>
    /// Overload that reads hub, project and folder ids from the lspec settings and gathers the
    /// files from diProj. It uploads only when the non-Revit upload setting is on.
    /// </summary>
    public static void UploadNonRevitFiles(UIApplication uiApp, string lspecfile, DirectoryInfo

        diProj, bool includedSolvedCategory, List<OptSet>? optSets = null, bool includedXrayCategory = true) {
        Logger.LogDebug($"{nameof(SolveTools)}.{nameof(UploadNonRevitFiles)}");

        var hubId = GarbeRenXml.GetAutodeskDocsSelHubSettings(lspecfile);
        var projectid = GarbeRenXml.GetAutodeskDocsSelProjectSettings(lspecfile);
        var folderId = GarbeRenXml.GetAutodeskDocsSelFolderSettings(lspecfile);
        var isUploadNonRevitSet = GarbeRenXml.GetAutodeskDocsIncludeNonRevitFileInACCUploadSettings(lspecfile);

        if (isUploadNonRevitSet) {
            var filesToUpload = APSTools.GetNonRevitModelFilesToUpload(diProj, includedSolvedCategory, optSets, includedXrayCategory);
            UploadNonRevitFiles(uiApp, hubId, projectid, folderId, filesToUpload, lspecfile);
        }
    }

    /// <summary>
    /// Returns the link types actually unloaded, so ReloadLinkOfOpeningDocuments can restore
    /// exactly those. Matching is by link name in every open host document, and the break
    /// stops at the first match in each document.
    /// </summary>
    public static List<RevitLinkType> UnloadLinkOfOpeningDocuments(UIApplication uiApp, RevitLinkType linkRevit) {
        Logger.LogDebug($"{nameof(SolveTools)}.{nameof(UnloadLinkOfOpeningDocuments)}");

        var linkRevitUnloaded = new List<RevitLinkType>();
        foreach (Document doc in uiApp.Application.Documents) {
            if (!doc.IsValidObject || doc.IsLinked)
                continue;
            var fec = new FilteredElementCollector(doc);
            fec.OfClass(typeof(RevitLinkType));

            foreach (RevitLinkType rvtlink in fec) {
                // Links that are already unloaded are skipped, so they stay out of the returned
                // list and are not reloaded later by ReloadLinkOfOpeningDocuments.
                if (rvtlink.IsNestedLink || rvtlink.GetLinkedFileStatus() == LinkedFileStatus.Unloaded)
                    continue;
                else if (linkRevit.Name == rvtlink.Name) {
                    rvtlink.Unload(null);
                    linkRevitUnloaded.Add(rvtlink);
                    break;
                }
            }
        }
        return linkRevitUnloaded;
    }

    public static void ReloadLinkOfOpeningDocuments(UIApplication uiApp, List<RevitLinkType> linkRevitList) {
        Logger.LogDebug($"{nameof(SolveTools)}.{nameof(ReloadLinkOfOpeningDocuments)}");

        foreach (Document doc in uiApp.Application.Documents) {
            if (!doc.IsValidObject || doc.IsLinked)
                continue;
            var fec = new FilteredElementCollector(doc);
            fec.OfClass(typeof(RevitLinkType));
            foreach (RevitLinkType rvtLink in fec) {
                if (rvtLink.IsNestedLink)
                    continue;
                else if (linkRevitList.Any(o => o.Id.Equals(rvtLink.Id) && o.Document.Equals(doc)))
                    rvtLink.Reload();
            }
        }
    }

    /// <summary>
    /// Deletes every folder whose full path contains any of the given names, recursively. Matching
    /// is by substring, so "Backup_1" also matches "Backup_10". Folders that fail to delete are
    /// collected into one failure message on slvLog. Nothing happens when the name list is empty.
    /// </summary>
    public static void DeleteUnusedBackupFolders(List<string> notUsedBackupFolderNames, DirectoryInfo[] directoriesInSolveFolder, SolveLog slvLog) {
        Logger.LogDebug($"{nameof(SolveTools)}.{nameof(DeleteUnusedBackupFolders)}");

        if (notUsedBackupFolderNames.Any()) {
            var failedFolder = new List<DirectoryInfo>();
            foreach (var folder in directoriesInSolveFolder) {
                var found = notUsedBackupFolderNames.Any(x => folder.FullName.Contains(x));
                if (found) {
                    try {
                        folder.Delete(true);
                    } catch (Exception) {
                        failedFolder.Add(folder);
                    }
                }
            }

            if (failedFolder.Any()) {
                var tempFailedMsg = "Failed to delete folder: \r\n";
                failedFolder.ForEach(folder => tempFailedMsg += $"{folder}\r\n");
                slvLog.GarbeRenFailureMessages.Add(new(tempFailedMsg, "Please check the folder permissions and try again. If the issue persists, manually delete the folder."));
            }
        }
    }

    public static void Exec_SolveRoutinePhase_PostSolve_PostMirror(string lspecfile, Document doc, List<OptSel> optSels) {
        Logger.LogDebug($"{nameof(SolveTools)}.{nameof(Exec_SolveRoutinePhase_PostSolve_PostMirror)}");

        FileInfo fiLspec = new(lspecfile);
        List<Models.RevitSolveRoutine> srs = [];

        // Only routines of the PostSolve_PostMirror phase are executed from the list loaded from
        // the lspec file.
        srs = SettingTools.GetSolveRoutines(lspecfile);

        // Execute PostSolve_PostMirror SolveRoutines
        ExecuteSolveRoutines(doc, fiLspec, optSels, srs, Models.RevitSolveRoutine.SolveRoutinePhase.PostSolve_PostMirror);
    }

    /// <summary>
    /// Mirrors every level in place across a vertical plane through the origin, inside one
    /// transaction. Any exception is logged, and the transaction is then disposed without Commit,
    /// so Revit rolls it back.
    /// </summary>
    public static void MirrorLevelsBack(Document doc) {
        try {
            Logger.LogDebug($"{nameof(SolveTools)}.{nameof(MirrorLevelsBack)}");

            var elems = new FilteredElementCollector(doc).OfClass(typeof(Level)).ToElements();

            Plane mirrorPlane;
            // A normal of (0,1,0) flips y, and (1,0,0) flips x. With an x normal, a point at
            // (3,5,0) moves to (-3,5,0).
            if (ExtApp.thisApp.IsRotatedPlanForMirror)
                mirrorPlane = Plane.CreateByNormalAndOrigin(new XYZ(0, 1, 0), new XYZ(0, 0, 0));
            else {
                mirrorPlane = Plane.CreateByNormalAndOrigin(new XYZ(1, 0, 0), new XYZ(0, 0, 0));
            }

            using (var trans = new Transaction(doc)) {
                trans.Start("Mirror Levels Back");
                var ids = new List<ElementId>();
                var dictLevelPinnedState = new Dictionary<ElementId, bool>();

                foreach (Level level in elems) {
                    // The pinned state is recorded before unpinning, so each level's original
                    // state can be restored after the mirror.
                    dictLevelPinnedState[level.Id] = level.Pinned;

                    if (level.Pinned)
                        level.Pinned = false;
                    ids.Add(level.Id);
                }

                // With false, the levels are moved rather than copied, so no duplicate levels are
                // created.
                ElementTransformUtils.MirrorElements(doc, ids, mirrorPlane, false);

                foreach (Level level in elems) {
                    if (dictLevelPinnedState[level.Id])
                        level.Pinned = true;
                }

                trans.Commit();
            }
        } catch (Exception ex) {
            Logger.LogWarning(ex);
        }
    }

    /// <summary>
    /// Unsubscribes first so the handler runs only once, then raises the continuation event. The
    /// null-forgiving operator assumes _continueAfterCommandEvent was set before this handler was
    /// attached.
    /// </summary>
    private static void OnIdling(object sender, IdlingEventArgs e) {
        ((UIApplication)sender).Idling -= OnIdling;
        _continueAfterCommandEvent!.Raise();
    }
}
