/*
 * Runs a batch upgrade of Revit models inside Revit's external-event context. Execute asks whether
 * the models are in Autodesk Construction Cloud, then lets the user pick a folder, and one of two
 * paths runs. The local path copies the folder beside itself into a folder named after the running
 * product and version, then opens each file found there detached, saves it and closes it. The
 * cloud path maps a Desktop Connector path to an APS hub, project and folder, creates a "Revit
 * <version>" folder, and has CopyACCFolder recursively download items, upgrade non-cloud .rvt
 * files and upload them into a mirrored tree. Copy and transfer failures, and each model the code
 * tries to open, become SolveLogs that ExportReport writes out at the end.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.IO;
using System.Linq;
using System.Reflection.Emit;
using System.Threading;
using System.Windows.Forms;
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;
using GarbeRen.Common;
using GarbeRen.Common.Models;
using GarbeRen.Revit.AutoDesk_Platform_Services;
using GarbeRen.Revit.AutoDesk_Platform_Services.Models;
using GarbeRen.Revit.Database_Tools;
using GarbeRen.Revit.Models;
using Microsoft.VisualBasic.FileIO;
using ZENRERO.Pipeline.SharedLib;
using ZENRERO.Pipeline.SharedLib.Models;
using ZENRERO.Pipeline.SharedLib.ResourceFiles;
using ZENRERO.Pipeline.SharedLib.Services;
using ZENRERO.Pipeline.SharedLib.Services.LoggerServices;
using QlmLicenseLib;
using static ZENRERO.Pipeline.SharedLib.ResourceFiles.Defaults;
using Document = Autodesk.Revit.DB.Document;
using Element = Autodesk.Revit.DB.Element;
using Exception = System.Exception;
using Level = Autodesk.Revit.DB.Level;
using Math = System.Math;
using Parameter = Autodesk.Revit.DB.Parameter;
using TaskDialog = Autodesk.Revit.UI.TaskDialog;

namespace GarbeRen.Revit;

/// <summary>
/// Revit calls Execute when the paired ExternalEvent is raised, so the document open and save calls
/// below run where the Revit API allows them.
/// </summary>
public class UpgradeProjectHandler : IExternalEventHandler
{
    public ProgressBarDialog pg;
    public ExternalEvent exEvent;
    /// <summary>
    /// Collects one SolveLog per attempted model or failed copy across the whole run, and
    /// ExportReport reads it afterwards. The constructor creates it once.
    /// </summary>
    private List<SolveLog> solveLogs;

    /// <summary>
    /// The ProgressBarDialog passed in is shown once a folder is chosen and closed by
    /// SendMessageToUser or at the end of Execute.
    /// </summary>
    public UpgradeProjectHandler(ProgressBarDialog _pg)
    {
        solveLogs = new List<SolveLog>();
        pg = _pg;
    }

    public void Execute(UIApplication app)
    {
        try
        {
            // The flag stays set for the whole run. The outer finally clears it even on the early
            // returns inside this try block and after exceptions.
            ExtApp.thisApp.IgnoreWarnings = true;
            Logger.LogInfo($"{nameof(UpgradeProjectHandler)}");
            var td = new TaskDialog("Upgrade Projects");
            td.MainInstruction = "Upgrade Projects";
            td.MainContent = "Would you like to run the upgrade on models in the cloud? Cloud models will need to be handled using the upgrade tool in ACC";
            td.CommonButtons = TaskDialogCommonButtons.Yes | TaskDialogCommonButtons.No;
            td.DefaultButton = TaskDialogResult.Yes;
            var result = td.Show();

            List<APSHub> aPSHubs = null;
            // "Yes" selects the cloud path, so hubs must be available before any folder is chosen.
            // "No" leaves aPSHubs null, and only the local branch runs then.
            if (result == TaskDialogResult.Yes)
            {
                aPSHubs = APSTools.GetAPSHubs(); // Check if the files are in the cloud
                if (aPSHubs is null || aPSHubs.Count == 0)
                {
                    SendMessageToUser("Error", "No APS Hubs found. Please ensure you are logged in to Autodesk Construction Cloud through GarbeRen", pg);
                    return;
                }
            }
            
            // mappa ends up holding the folder the reports are written to. error marks a cancelled
            // folder selection.
            FolderBrowserDialog dullaut = new FolderBrowserDialog();
            var error = false;
            var mappa = "";
            if (dullaut.ShowDialog() == DialogResult.OK)
            {
                pg.Show();
                // The destination is a sibling of the selected folder, not a child. Example:
                // selecting D:\Jobs\Models with product text P and version 2025 gives D:\Jobs\P
                // 2025.
                var Destination = Path.GetDirectoryName(dullaut.SelectedPath) + @"\" + app.Application.Product.ToString() + " " + app.Application.VersionNumber.ToString();
                mappa = Destination;
                // Each mode checks that the selected path matches it. A local run refuses Desktop
                // Connector folders, and a cloud run requires one.
                if (result == TaskDialogResult.No)
                {
                    // Check if the directory is in the DC\ACCDocs folder
                    if (dullaut.SelectedPath.Contains(@"DC\ACCDocs"))
                    {
                        SendMessageToUser("Warning", "Projects within the Desktop Connector need to follow the models in cloud process. Please run the command again and select \"Yes\" if upgrading models in the cloud.", pg);
                        return; // return if the projects are in the DC folder
                    }

                    Logger.LogDebug($"Running upgrade in Revit {app.Application.VersionNumber}");

                    pg.Update(0, "Begin Upgrade - Copying Files");

                    // Copy all files from the selected directory to the destination directory
                    var copyResults = FileTools.CopyAllWithErrorHandling(dullaut.SelectedPath, Destination);
                    // Only failed copies get a SolveLog here. Successful copies are counted for
                    // the status text and are then picked up by the search below.
                    var successCount = copyResults.Where(r => r.Success).Count();
                    var failureCount = copyResults.Where(r => !r.Success).Count();
                    foreach (var item in copyResults.Where(r => !r.Success))
                    {
                        var newSolveLog = GetNewSolveLogForUpgrade();
                        newSolveLog.SolvedFilePath = item.SourcePath;
                        newSolveLog.ProjectFileName = Path.GetFileNameWithoutExtension(item.SourcePath);
                        newSolveLog.Failed = true;
                        var failureMessage = new FailureMessage(item.ErrorMessage, $"Failed to copy file to: {item.DestinationPath}");
                        newSolveLog.GarbeRenFailureMessages.Add(failureMessage);
                        solveLogs.Add(newSolveLog);
                    }

                    pg.Update(10, $"File Copy Complete - Success: {successCount}, Failed: {failureCount}"); // update max for total files to be upgraded

                    // The search runs on the copies, so the upgrade only changes the new folder
                    // and leaves the originals untouched.
                    var files = FileTools.SearchFiles(Destination);
                    foreach (var file in files)
                    {
                        // Every file gets its own log, and the finally at the end of this loop
                        // adds it to solveLogs whether the open succeeded, failed or was
                        // cancelled.
                        var newSolveLog = GetNewSolveLogForUpgrade();
                        newSolveLog.SolvedFilePath = file;
                        try
                        {
                            var path = ModelPathUtils.ConvertUserVisiblePathToModelPath(file);
                            var openOptions = new OpenOptions();
                            // Opening detached with worksets kept makes a workshared model save as
                            // a standalone file without touching its central model. Saving in this
                            // Revit version writes the file in this version's format.
                            openOptions.DetachFromCentralOption = DetachFromCentralOption.DetachAndPreserveWorksets;
                            var opts = new SaveOptions();

                            var activeDoc = app.Application.OpenDocumentFile(path, openOptions);
                            try
                            {
                                activeDoc.Save(opts);
                            }
                            catch (Exception exs)
                            {
                                newSolveLog.Failed = true;
                                var failureMessage = new FailureMessage(exs.Message, $"Failed to save file: {file}");
                                newSolveLog.GarbeRenFailureMessages.Add(failureMessage);
                                Logger.LogDebug($"Failed to save {file}: {exs.Message}");
                                Logger.LogWarning(exs);
                            }
                            finally
                            {
                                // Close(false) is safe here because Save has already run. The
                                // forced collection frees memory from the closed document before
                                // the next, possibly large, model is opened.
                                activeDoc.Close(false);
                                GC.Collect();
                                GC.WaitForPendingFinalizers();
                            }

                            var total = files.Count;
                            // Progress is the file's 1-based position in the list. GetIncrement
                            // turns 3 of 4 files into 75.
                            var done = files.IndexOf(file) + 1;
                            pg.Update(GetIncrement(ref total, ref done), $"Upgrading {file}");
                        }
                        catch (Autodesk.Revit.Exceptions.OperationCanceledException oce)
                        {
                            Logger.LogDebug($"User cancelled opening file: {file}");
                            var total = files.Count;
                            var done = files.IndexOf(file) + 1;
                            pg.Update(GetIncrement(ref total, ref done), $"Cancelled: {file}");
                        }
                        catch (Exception ex)
                        {
                            newSolveLog.Failed = true;
                            // Memory failures are recognised only by the "enough memory" text in
                            // the exception message. They get their own label and an extra forced
                            // collection so later files have a better chance to open.
                            var isMemoryError = ex.Message is not null && ex.Message.Contains("enough memory");
                            var errorLabel = isMemoryError ? "Memory error opening" : "Failed to open";
                            var failureMessage = new FailureMessage(ex.Message, $"{errorLabel} file: {file}");
                            newSolveLog.GarbeRenFailureMessages.Add(failureMessage);
                            Logger.LogDebug($"{errorLabel} {file}: {ex.Message}");
                            Logger.LogWarning(ex);
                            var total = files.Count;
                            var done = files.IndexOf(file) + 1;
                            pg.Update(GetIncrement(ref total, ref done), $"Failed: {file}");
                            if (isMemoryError)
                            {
                                GC.Collect();
                                GC.WaitForPendingFinalizers();
                            }

                        }
                        finally
                        {
                            solveLogs.Add(newSolveLog);
                        }
                    }
                }
                else
                {
                    if (!dullaut.SelectedPath.Contains(@"DC\ACCDocs"))
                    {
                        SendMessageToUser("Warning", "Local projects need to follow the local model process. Please run the command again and select \"No\" if upgrading local models.", pg);
                        return; // return if the projects are not in the DC folder
                    }

                    Logger.LogDebug($"Running upgrade in Revit {app.Application.VersionNumber}");

                    pg.Update(0, "Begin Upgrade");

                    // Splitting on backslashes finds the segments after ACCDocs. For
                    // ...\DC\ACCDocs\HubA\ProjB\Project Files\Models, hubName is HubA, ProjectName
                    // is ProjB and folderStruct is ["Project Files", "Models"].
                    var path = dullaut.SelectedPath.Split('\\');
                    var folderStruct = new List<string>();
                    var markerPosition = Array.IndexOf(path, "ACCDocs");
                    string? hubName = "";
                    string? ProjectName = "";
                    // At least a hub and a project segment must follow ACCDocs. Otherwise hubName
                    // and ProjectName stay empty and folderStruct stays empty.
                    if (markerPosition >= 0 && path.Length > markerPosition + 2)
                    {
                        hubName = path[markerPosition + 1];
                        ProjectName = path[markerPosition + 2];
                        for (int i = markerPosition + 3; i <= path.Length - 1; i++)
                        {
                            folderStruct.Add(path[i]);
                        }
                    }              

                    // Hub and project are matched by exact display name against the names taken
                    // from the Desktop Connector path.
                    var hub = aPSHubs.Where(x => x.Name == hubName).FirstOrDefault();
                    var projects = APSTools.GetAPSProjects(hub.Id);
                    var project = projects.Where(x => x.Name == ProjectName).FirstOrDefault();
                    var topFolders = APSTools.GetProjectTopAPSFolders(hub.Id, project.Id);
                    // The walk starts at the top folder named in folderStruct[0], or at the first
                    // top folder returned when the project folder itself was selected.
                    var currentDirectory = folderStruct.Count > 0 ? topFolders.FirstOrDefault(x => x.Name == folderStruct[0]) : topFolders.FirstOrDefault();
                    if (folderStruct.Count > 0)
                    {
                        // folderStruct[0] already names currentDirectory, so GetStartingFolder
                        // descends through the remaining names. A null result means some segment
                        // had no matching child folder.
                        currentDirectory = currentDirectory is null ? null : GetStartingFolder(folderStruct, currentDirectory);
                        if (currentDirectory is null)
                        {
                            SendMessageToUser("Error", $"The selected folder path does not match any folders in the Autodesk Construction Cloud project.", pg);
                            return;
                        }
                    }
                    var newFolderName = $"Revit {app.Application.VersionNumber}";
                    // The version folder is created inside the selected cloud folder. A null
                    // result is reported as the folder already existing and ends the run before
                    // anything is downloaded.
                    var newRevitFolder = APSTools.CreateAPSFolder(hub.Id, project.Id, currentDirectory.Id, newFolderName);
                    if (newRevitFolder == null)
                    {
                        SendMessageToUser("Error", $"An error occurred when creating the \"{newFolderName}\" folder in ACC because it already exists.", pg);
                        return;
                    }

                    // Downloads and upgrades happen in this local temp folder, and the reports are
                    // written there too. CreateDirectory also succeeds if the folder exists
                    // already.
                    var localTemp = Directory.CreateDirectory($@"C:\Temp\GarbeRen\{project.Name}-{app.Application.Product.ToString()} {app.Application.VersionNumber.ToString()}"); //create a new temp directory for model checks
                    mappa = localTemp.FullName;
                    // CopyACCFolder reads these static FileTools fields. initialFolderId lets the
                    // walk skip the folder just created, and app is used to open the downloaded
                    // models, so both must be set before the call.
                    FileTools.initialFolderId = newRevitFolder.Id;
                    FileTools.app = app;
                    // The project type decides the isBim360 flag passed to every upload in the
                    // walk.
                    bool isbim360 = project.Type.ToLower().Contains("bim360");

                    CopyACCFolder(hub.Id, project.Id, currentDirectory.Id, newRevitFolder.Id, localTemp.FullName, dullaut.SelectedPath, isbim360, pg);
                }
            }
            // An empty selection means the folder dialog was cancelled. This skips the pause and
            // the completion message, but ExportReport still runs.
            if (dullaut.SelectedPath == "")
            {
                error = true;
            }


            if (!error)
            {
                Thread.Sleep(2000);
            }

            // When no branch set mappa, the report target falls back to the selected path. For a
            // cancelled dialog that is empty, and ExportReport returns without writing.
            mappa = string.IsNullOrEmpty(mappa) ? dullaut.SelectedPath : mappa;

            ExportReport(mappa); // Export the report file with the solve logs

            pg.Close();

            if (!error)
            {
                TaskDialog.Show("Upgrade Complete", "All projects have been upgraded successfully.");
            }
        }
        catch (Exception ex)
        {
            Logger.LogCritical($"Error in {nameof(UpgradeProjectHandler)}.Execute", ex);
            SendMessageToUser("Error", "An error occurred while upgrading projects. Please check the logs for more details.", pg);
        }
        finally
        {
            ExtApp.thisApp.IgnoreWarnings = false;
            // The ExtApp.thisApp.sl field, assigned on each GetNewSolveLogForUpgrade call, is
            // cleared once the run ends.
            ExtApp.thisApp.sl = null;
        }
    }



    /// <summary>
    /// Export the report file with the solve logs
    /// </summary>
    private void ExportReport(string selectedPath)
    {
        Logger.LogDebug($"{nameof(UpgradeProjectHandler)}.{nameof(ExportReport)}");

        // Nothing is written when the folder does not exist or no logs were collected.
        if (!Path.Exists(selectedPath) || solveLogs.Count == 0) return;

        // The prefix number only advances after a successful write, so a report that fails to
        // write gives its number to the next one. Example: a log for Tower.rvt written first
        // becomes No1_Tower_UpgradeReport.txt.
        int fileCount = 1;
        foreach (var result in solveLogs)
        {
            // ProjectFileName is rebuilt from SolvedFilePath for every log, replacing any name set
            // earlier.
            result.ProjectFileName = Path.GetFileNameWithoutExtension(result.SolvedFilePath);
            var reportName = $"No{fileCount}_{result.ProjectFileName}";
            var reportPath = Path.Combine(selectedPath, $"{reportName}_UpgradeReport.txt");

            try
            {
                UpgradeReportExporter.ToFile(result, reportPath);
                fileCount++;
            }
            catch (Exception ex)
            {
                Logger.LogWarning(ex);
            }
        }
    }

    /// <summary>
    /// Every log starts with SolveRequest.None and is also stored in ExtApp.thisApp.sl, so that
    /// field always holds the newest log until Execute clears it.
    /// </summary>
    private SolveLog GetNewSolveLogForUpgrade()
    {
        SolveLog slog = new SolveLog(SolveRequest.None);
        ExtApp.thisApp.sl = slog;
        return slog;
    }

    /// <summary>
    /// folderPath[0] names currentFolder itself. Each call lists currentFolder's children, looks
    /// for folderPath[1], and recurses with the first name dropped. For ["Project Files", "Models"]
    /// it finds Models under Project Files, recurses with ["Models"], and returns that folder. It
    /// returns null when no child matches.
    /// </summary>
    public APSFolder GetStartingFolder(List<string> folderPath, APSFolder currentFolder)
    {
        // One name or fewer means currentFolder is already the target, so the recursion ends here.
        if (folderPath == null || folderPath.Count <= 1) return currentFolder;
        var folderName = folderPath[1];
        var folders = APSTools.GetAPSFolders(currentFolder.HubId, currentFolder.ProjectId, currentFolder.Id);
        foreach (var folder in folders)
        {
            if (folder.Name == folderName)
            {
                return GetStartingFolder(folderPath.Skip(1).ToList(), folder);
            }
        }
        return null;
    }

    public void SendMessageToUser(string messageType, string message, ProgressBarDialog pg)
    {
        // Closing the progress dialog first means no dialog is left open behind the message when
        // the caller returns early.
        pg.Close();
        TaskDialog.Show(messageType, message);
    }

    /// <summary>
    /// Both ref values are only read. The result is the percentage rounded up, and 0 when total is
    /// zero or negative. Example: 1 of 3 gives 33.33, which rounds up to 34.
    /// </summary>
    public int GetIncrement(ref int total, ref int done)
    {
        if (total <= 0)
            return 0;
        return (int)Math.Ceiling(((double)done / total) * 100);
    }

    /// <summary>
    /// IExternalEventHandler requires GetName, and this one returns null.
    /// </summary>
    public string GetName()
    {
        return null;
    }

    /// <summary>
    /// Recursively searches for folders in ACC associated with the hub and project ids and copies the folder structure 
    /// and all files to the new folder in Desktop Connector. It also calls the upgrade command on each Revit model
    /// located in the directory.
    /// </summary>
    private void CopyACCFolder(string hubId, string projectId, string sourceFolderId, string destFolderId,
                                    string destLocalStore, string localStore, bool isBim360, ProgressBarDialog pg)
    {
        Logger.LogDebug($"{nameof(UpgradeProjectHandler)}.{nameof(CopyACCFolder)}");
        List<APSItem> files = APSTools.GetAPSItems(projectId, sourceFolderId);

        var subdirectories = APSTools.GetAPSFolders(hubId, projectId, sourceFolderId);

        // The progress total grows as each folder is listed, so the percentages shown are relative
        // to the items found so far.
        FileTools.total += files.Count();

        if (subdirectories != null)
        {
            // Removing the newly created version folder keeps the walk from descending into its
            // own output when it is created inside the folder being copied.
            subdirectories.RemoveAll(f => f.Id == FileTools.initialFolderId);
        }

        if (string.IsNullOrEmpty(hubId) || string.IsNullOrEmpty(projectId) || string.IsNullOrEmpty(sourceFolderId) || string.IsNullOrEmpty(sourceFolderId))
        {
            throw new ArgumentException("Hub ID, Project ID, source directory, and destination directory cannot be null or empty.");
        }

        if (files != null)
        {
            foreach (var file in files)
            {
                try
                {
                    // Every item is downloaded into destLocalStore. localStore carries the
                    // matching Desktop Connector path, so both trees stay in step during
                    // recursion.
                    bool result = APSTools.DownloadItem(projectId, file.FolderId, $@"{localStore}\{file.Name}", "", destLocalStore);
                    // Cloud models (type containing C4RModel) are downloaded but not opened,
                    // uploaded or logged. Only local-format .rvt files are upgraded.
                    var cloudModel = file.Type.Contains("C4RModel");
                    if (file.Name.ToLower().EndsWith(".rvt"))
                    {
                        if (!cloudModel)
                        {
                            var localFile = new FileInfo($@"{destLocalStore}\{file.Name}");
                            var newSolveLog = GetNewSolveLogForUpgrade();
                            newSolveLog.SolvedFilePath = localFile.FullName;
                            try
                            {
                                var path = ModelPathUtils.ConvertUserVisiblePathToModelPath(localFile.FullName);
                                var openOptions = new OpenOptions();
                                openOptions.DetachFromCentralOption = DetachFromCentralOption.DetachAndPreserveWorksets;
                                var opts = new SaveOptions();

                                var activeDoc = FileTools.app.Application.OpenDocumentFile(path, openOptions);
                                // Progress uses the shared FileTools counters. With done at 2 and
                                // total at 8, this shows 25.
                                pg.Update((int)Math.Ceiling(((double)FileTools.done / FileTools.total) * 100), $"Upgrading {file.Name}");
                                try
                                {
                                    // The upload runs only after a successful save and close, so a
                                    // model that fails to save is logged and never uploaded.
                                    activeDoc.Save(opts);
                                    activeDoc.Close(false);
                                    GC.Collect();
                                    GC.WaitForPendingFinalizers();
                                    pg.Update((int)Math.Ceiling(((double)FileTools.done / FileTools.total) * 100), $"Uploading {file.Name}");
                                    APSTools.UploadItem(projectId, destFolderId, $@"{destLocalStore}\{file.Name}", isBim360);
                                }
                                catch (Exception exs)
                                {
                                    newSolveLog.Failed = true;
                                    var failureMessage = new FailureMessage(exs.Message, $"Failed to save file: {localFile.FullName}");
                                    newSolveLog.GarbeRenFailureMessages.Add(failureMessage);
                                    Logger.LogDebug($"Failed to save {localFile.FullName}: {exs.Message}");
                                    Logger.LogWarning(exs);
                                    activeDoc.Close(false);
                                    GC.Collect();
                                    GC.WaitForPendingFinalizers();
                                }
                            }
                            catch (Autodesk.Revit.Exceptions.OperationCanceledException oce)
                            {
                                Logger.LogDebug($"User cancelled opening file: {localFile.FullName}");
                                pg.Update((int)Math.Ceiling(((double)FileTools.done / FileTools.total) * 100), $"Cancelled: {file.Name}");
                            }
                            catch (Exception ex)
                            {
                                newSolveLog.Failed = true;
                                var isMemoryError = ex.Message is not null && ex.Message.Contains("enough memory");
                                var errorLabel = isMemoryError ? "Memory error opening" : "Failed to open";
                                var failureMessage = new FailureMessage(ex.Message, $"{errorLabel} file: {localFile.FullName}");
                                newSolveLog.GarbeRenFailureMessages.Add(failureMessage);
                                Logger.LogDebug($"{errorLabel} {localFile.FullName}: {ex.Message}");
                                Logger.LogWarning(ex);
                                if (isMemoryError)
                                {
                                    GC.Collect();
                                    GC.WaitForPendingFinalizers();
                                }
                            }
                            finally
                            {
                                solveLogs.Add(newSolveLog);
                            }
                        }

                    }
                    else
                    {
                        // Non-model files are uploaded unchanged into the mirrored cloud folder.
                        APSTools.UploadItem(projectId, destFolderId, $@"{destLocalStore}\{file.Name}", isBim360);
                        pg.Update((int)Math.Ceiling(((double)FileTools.done / FileTools.total) * 100), $"Uploading {file.Name}");
                    }
                    // The shared counter only advances when an item finishes without throwing out
                    // of this try block.
                    FileTools.done++;
                }
                catch (System.Exception x)
                {
                    Logger.LogWarning(x);
                    var failedLog = GetNewSolveLogForUpgrade();
                    failedLog.SolvedFilePath = $@"{destLocalStore}\{file.Name}";
                    failedLog.Failed = true;
                    failedLog.GarbeRenFailureMessages.Add(new FailureMessage(x.Message, $"Failed to copy item: {file.Name}"));
                    solveLogs.Add(failedLog);
                }
            }
        }

        if (subdirectories != null)
        {
            foreach (var subdirectory in subdirectories)
            {
                try
                {
                    // A listing that includes the source folder itself is skipped so the recursion
                    // cannot revisit it.
                    if (subdirectory.Id == sourceFolderId)
                    {
                        continue;
                    }
                    // The cloud subfolder is created under the destination first because its Id is
                    // the upload target in the recursive call. A null result throws at
                    // newFolder.Id, and the catch below logs the folder as failed.
                    var newFolder = APSTools.CreateAPSFolder(hubId, projectId, destFolderId, subdirectory.Name);
                    var accPath = $@"{localStore}\{subdirectory.Name}";
                    var localPath = $@"{destLocalStore}\{subdirectory.Name}";
                    Directory.CreateDirectory(localPath); // Ensure the directory exists
                    CopyACCFolder(hubId, projectId, subdirectory.Id, newFolder.Id, localPath, accPath, isBim360, pg);
                }
                catch (System.Exception x)
                {
                    Logger.LogWarning(x);
                    var failedLog = GetNewSolveLogForUpgrade();
                    failedLog.SolvedFilePath = $@"{destLocalStore}\{subdirectory.Name}";
                    failedLog.Failed = true;
                    failedLog.GarbeRenFailureMessages.Add(new FailureMessage(x.Message, $"Failed to copy folder: {subdirectory.Name}"));
                    solveLogs.Add(failedLog);
                }

            }
        }
    }

}
