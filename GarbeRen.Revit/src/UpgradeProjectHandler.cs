/*
 * Upgrades a folder of Revit models to the running Revit version, either as a local copy or as a
 * copy inside an Autodesk Construction Cloud project reached through its Desktop Connector path.
 * Execute asks the user which mode to use and which folder to start from. In local mode it copies
 * the tree to a sibling folder, then opens, saves and closes each file there. In cloud mode it
 * resolves hub, project and folder through APSTools, creates a version-named ACC folder and lets
 * CopyACCFolder download, upgrade and re-upload recursively. Each outcome becomes a SolveLog in
 * solveLogs, which ExportReport writes as text reports once the run ends.
 */
using GarbeRen.Revit.AutoDesk_Platform_Services.Models;
using GarbeRen.Common;
using Autodesk.Revit.UI;
using GarbeRen.Logging;
using GarbeRen.Common.Models;
using GarbeRen.Revit.Helpers;
using GarbeRen.Revit.Models;
using Microsoft.VisualBasic;
using QlmLicenseLib;
using System.Diagnostics;
using System.IO;
using System.Web;
using System.Windows;
using WpfAnimatedGif;
using Debug = System.Diagnostics.Debug;
using Path = System.IO.Path;
using TaskDialog = Autodesk.Revit.UI.TaskDialog;
using ThreadState = System.Threading.ThreadState;
using OperationCanceledException = Autodesk.Revit.Exceptions.OperationCanceledException;
using Autodesk.Revit.DB;
using System.Runtime.InteropServices;
using Thread = System.Threading.Thread;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows.Forms;
using FailureMessage = GarbeRen.Common.Models.FailureMessage;

namespace GarbeRen.Revit
{
    /// <summary>
    /// Revit calls Execute on its API thread when the ExternalEvent created for this handler is
    /// raised, so the document calls below run in a valid API context.
    /// </summary>
    public class UpgradeProjectHandler : IExternalEventHandler
    {
        /// <summary>
        /// Shared progress window; Execute, CopyACCFolder and SendMessageToUser all update or close
        /// this same instance.
        /// </summary>
        public ProgressBarDialog pg;

        public ExternalEvent exEvent;
        /// <summary>
        /// Collects one entry per processed model and per failed copy, item or folder, and
        /// ExportReport turns each entry into its own report file.
        /// </summary>
        private List<SolveLog> solveLogs;
        public UpgradeProjectHandler(ProgressBarDialog _pg)
        {
            solveLogs = new List<SolveLog>();
            pg = _pg;
        }

        /// <summary>
        /// Branches on the cloud answer and the picked folder, runs one of the two upgrade paths,
        /// then exports reports and closes the progress window; any exception ends up in the outer
        /// catch, and the finally resets the shared application flags on every exit, early returns
        /// included.
        /// </summary>
        public void Execute(UIApplication app)
        {
            Logger.LogInfo($"{nameof(UpgradeProjectHandler)}");
            try
            {
                // Stays true for the whole run and is reset in the finally below.
                ExtApp.thisApp.IgnoreWarnings = true;
                TaskDialog facilitySelectorTD = new TaskDialog("Upgrade Projects");
                facilitySelectorTD.MainInstruction = "Upgrade Projects";
                facilitySelectorTD.MainContent = "Would you like to run the upgrade on models in the cloud? Cloud models will need to be handled using the upgrade tool in ACC";
                facilitySelectorTD.CommonButtons = TaskDialogCommonButtons.Yes | TaskDialogCommonButtons.No;
                facilitySelectorTD.DefaultButton = TaskDialogResult.Yes;
                var useCloud = facilitySelectorTD.Show();
                List<APSHub> apsHubs = null;
                // Hubs are fetched only for the cloud path; apsHubs stays null otherwise, and only
                // the cloud branch reads it.
                if (useCloud == TaskDialogResult.Yes)
                {
                    apsHubs = APSTools.GetAPSHubs();
                    if (apsHubs == null || apsHubs.Count == 0)
                    {
                        // Returning here still runs the finally, so IgnoreWarnings is reset.
                        SendMessageToUser("Error", "No APS Hubs found. Please ensure you are logged in to Autodesk Construction Cloud through GarbeRen", pg);
                        return;
                    }
                }


                FolderBrowserDialog folderBrowserDialog1 = new FolderBrowserDialog();
                bool cancelled = false;
                string copyFolderPath = "";
                // On Cancel nothing is processed; SelectedPath is then empty, which later marks
                // the run as cancelled.
                if (folderBrowserDialog1.ShowDialog() == DialogResult.OK)
                {
                    pg.Show();
                    // The copy goes next to the selected folder, not inside it; picking
                    // C:\Jobs\Proj under version 2024 gives C:\Jobs\<product> 2024.
                    string copyDir = Path.GetDirectoryName(folderBrowserDialog1.SelectedPath) + "\\" + app.Application.Product.ToString() + " " + app.Application.VersionNumber.ToString();
                    copyFolderPath = copyDir;
                    if (useCloud == TaskDialogResult.No)
                    {
                        // A Desktop Connector folder is recognised only by the substring
                        // DC\ACCDocs in the picked path, here and in the cloud branch.
                        if (folderBrowserDialog1.SelectedPath.Contains("DC\\ACCDocs"))
                        {
                            SendMessageToUser("Warning", "Projects within the Desktop Connector need to follow the models in cloud process. Please run the command again and select \"Yes\" if upgrading models in the cloud.", pg);
                            return;
                        }
                        Logger.LogDebug($"Running upgrade in Revit {app.Application.VersionNumber}", null);
                        pg.Update(0, "Begin Upgrade - Copying Files");
                        // Files are copied first so that the open and save below act on the copies
                        // and leave the picked folder unchanged.
                        List<FileCopyResult> copyResults = FileTools.CopyAllWithErrorHandling(folderBrowserDialog1.SelectedPath, copyDir);
                        int successCount = copyResults.Where(r => r.Success).Count();
                        int failCount = copyResults.Where(r => !r.Success).Count();
                        // Each failed copy gets its own failed log keyed by the source path, since
                        // no copied file exists to open.
                        foreach (var result in copyResults.Where(r => !r.Success))
                        {
                            var skippedFileLog = GetNewSolveLogForUpgrade();
                            skippedFileLog.SolvedFilePath = result.SourcePath;
                            skippedFileLog.ProjectFileName = Path.GetFileNameWithoutExtension(result.SourcePath);
                            skippedFileLog.Failed = true;
                            var skippedFileFailureMessage = new FailureMessage(result.ErrorMessage, $"Failed to copy file to: {result.DestinationPath}");
                            skippedFileLog.GarbeRenFailureMessages.Add(skippedFileFailureMessage);
                            solveLogs.Add(skippedFileLog);
                        }

                        pg.Update(10, $"File Copy Complete - Success: {successCount}, Failed: {failCount}");
                        List<string> allFiles = FileTools.SearchFiles(copyDir);
                        // Every file found in the copy folder gets one log, added after the try
                        // whatever the outcome.
                        foreach (string file in allFiles)
                        {
                            SolveLog log = GetNewSolveLogForUpgrade();
                            log.SolvedFilePath = file;

                            try
                            {
                                ModelPath userFilePath =
                                    ModelPathUtils.ConvertUserVisiblePathToModelPath(file);
                                // Detaching with worksets preserved lets workshared models open
                                // and save as standalone copies instead of syncing with their
                                // central model.
                                OpenOptions openOptions = new OpenOptions
                                {
                                    DetachFromCentralOption = DetachFromCentralOption.DetachAndPreserveWorksets
                                };

                                SaveOptions options = new SaveOptions();
                                // Opening an older-version model in this Revit upgrades it in
                                // memory; saving with default options then writes it back over the
                                // copied file.
                                var doc = app.Application.OpenDocumentFile(userFilePath, openOptions);

                                try
                                {
                                    doc.Save(options);
                                }
                                catch (Exception e)
                                {
                                    log.Failed = true;
                                    var failureMessage = new FailureMessage(e.Message, $"Failed to save file: {file}");
                                    log.GarbeRenFailureMessages.Add(failureMessage);
                                    Logger.LogDebug($"Failed to save {file}: {e.Message}", null);
                                    Logger.LogWarning(e);
                                }
                                finally
                                {
                                    // Closing in the finally releases the document even when
                                    // saving failed, and the forced collection frees memory before
                                    // the next model opens.
                                    doc.Close(false);
                                    GC.Collect();
                                    GC.WaitForPendingFinalizers();
                                }
                                int total = allFiles.Count;
                                // Progress is the file's one-based position; the third of eight
                                // files gives ceil(3 / 8 * 100) = 38 percent.
                                int done = allFiles.IndexOf(file) + 1;
                                pg.Update(GetIncrement(ref total, ref done), $"Upgrading {file}");
                            }
                            catch (OperationCanceledException ex)
                            {
                                Logger.LogDebug($"User cancelled opening file: {file}", null);
                                int total = allFiles.Count;
                                int done = allFiles.IndexOf(file) + 1;
                                pg.Update(GetIncrement(ref total, ref done), $"Cancelled: {file}");
                            }
                            catch (Exception e)
                            {
                                log.Failed = true;
                                // Memory errors are recognised only by the text "enough memory" in
                                // the message; they get their own label and a forced collection
                                // before the next file.
                                var isMemoryError = e.Message != null && e.Message.Contains("enough memory");
                                var failureLabel = isMemoryError ? "Memory error opening" : "Failed to open";
                                var failureMessage = new FailureMessage(e.Message, $"{failureLabel} file: {file}");
                                log.GarbeRenFailureMessages.Add(failureMessage);
                                Logger.LogDebug($"{failureLabel} {file}: {e.Message}", null);
                                Logger.LogWarning(e);
                                int total = allFiles.Count;
                                int done = allFiles.IndexOf(file) + 1;
                                pg.Update(GetIncrement(ref total, ref done), $"Failed: {file}");
                                if (isMemoryError)
                                {
                                    GC.Collect();
                                    GC.WaitForPendingFinalizers();
                                }
                            }
                            solveLogs.Add(log);
                        }
                    }
                    else
                    {
                        // The cloud path accepts only Desktop Connector folders, the reverse of
                        // the check in the local branch.
                        if (!folderBrowserDialog1.SelectedPath.Contains("DC\\ACCDocs"))
                        {
                            SendMessageToUser("Warning", "Local projects need to follow the local model process. Please run the command again and select \"No\" if upgrading local models.", pg);
                            return;
                        }
                        Logger.LogDebug($"Running upgrade in Revit {app.Application.VersionNumber}", null);
                        pg.Update(0, "Begin Upgrade");
                        // Tokens after ACCDocs are hub, project and subfolders:
                        // ...\DC\ACCDocs\HubA\ProjB\Project Files\Arch gives hub HubA, project
                        // ProjB and [Project Files, Arch].
                        var folderPathTokens = folderBrowserDialog1.SelectedPath.Split('\\');
                        List<string> folderPathList = new List<string>();
                        var accDocIndex = Array.IndexOf(folderPathTokens, "ACCDocs");

                        string accHubName = "";
                        string accProjectName = "";
                        // With fewer than two tokens after ACCDocs, hub and project names stay
                        // empty and the name lookups below match nothing.
                        if (accDocIndex >= 0 && folderPathTokens.Length > accDocIndex + 2)
                        {
                            accHubName = folderPathTokens[accDocIndex + 1];
                            accProjectName = folderPathTokens[accDocIndex + 2];
                            for (int i = accDocIndex + 3; i <= folderPathTokens.Length - 1; i++)
                                folderPathList.Add(folderPathTokens[i]);
                        }

                        // Hub and project are matched by exact, case-sensitive name, and the first
                        // match wins.
                        var apsHub = apsHubs.Where(x => x.Name == accHubName).FirstOrDefault();
                        var apsProjects = APSTools.GetAPSProjects(apsHub.Id);
                        var apsProject = apsProjects.Where(x => x.Name == accProjectName).FirstOrDefault();

                        var projectTopLevelFolders = APSTools.GetProjectTopAPSFolders(apsHub.Id, apsProject.Id);
                        // With no path below the project, the first top-level folder is used as the
                        // root. Otherwise the root is the top-level folder named folderPathList[0].
                        var currentFolder = projectTopLevelFolders.FirstOrDefault();
                        if (folderPathList.Count > 0)
                        {
                            // Walks down from that root by name. [Project Files, Arch] ends at the
                            // "Arch" folder below the "Project Files" top-level folder.
                            var rootFolder = projectTopLevelFolders.FirstOrDefault(f => f.Name == folderPathList[0]);
                            currentFolder = rootFolder == null ? null : GetStartingFolder(folderPathList, rootFolder);
                            if (currentFolder == null)
                            {
                                SendMessageToUser("Error", "The selected folder path does not match any folders in the Autodesk Construction Cloud project.", pg);
                                return;
                            }    
                        }

                        // The new folder is named after the running version, for example Revit
                        // 2024, and is created inside the resolved start folder.
                        string revitUpgradeFolderName = $"Revit {app.Application.VersionNumber}";
                        var destFolder = APSTools.CreateAPSFolder(apsHub.Id, apsProject.Id, currentFolder.Id, revitUpgradeFolderName);
                        // A null result from CreateAPSFolder is reported to the user as the folder
                        // already existing, and the run stops.
                        if (destFolder == null)
                        {
                            SendMessageToUser("Error", $"An error occurred when creating the \"{revitUpgradeFolderName}\" folder in ACC because it already exists.", pg);
                            return;
                        }

                        // Local staging area for downloads; CreateDirectory also creates missing
                        // parents and succeeds when the folder already exists.
                        var destLocalDir = Directory.CreateDirectory("C:\\Temp\\GarbeRen\\" + apsProject.Name + "-" + app.Application.Product.ToString() + " " + app.Application.VersionNumber.ToString());
                        copyFolderPath = destLocalDir.FullName;

                        // CopyACCFolder reads these static values: initialFolderId keeps the new
                        // version folder, which sits inside the source tree, out of the copy, and
                        // app is used to open documents.
                        FileTools.initialFolderId = destFolder.Id;
                        FileTools.app = app;
                        // Any project whose type contains bim360, in any case, is flagged; the
                        // flag is passed unchanged to every UploadItem call.
                        var isBim360 = apsProject.Type.ToLower().Contains("bim360");
                        // The picked Desktop Connector path goes in as the source-side path for
                        // each download, while destLocalDir receives the files.
                        CopyACCFolder(apsHub.Id, apsProject.Id, currentFolder.Id, destFolder.Id, destLocalDir.FullName, folderBrowserDialog1.SelectedPath, isBim360, pg);
                    }
                }
                // The run counts as cancelled only when the folder dialog left the path empty.
                if (folderBrowserDialog1.SelectedPath == "")
                    cancelled = true;
                        
                if(!cancelled)
                    Thread.Sleep(2000);
                // Reports go to the local copy folder or the staging folder; on cancel they fall
                // back to the empty selected path, which ExportReport then skips.
                copyFolderPath = String.IsNullOrEmpty(copyFolderPath) ? folderBrowserDialog1.SelectedPath : copyFolderPath;
                ExportReport(copyFolderPath);
                pg.Close();

                if (!cancelled)
                    Autodesk.Revit.UI.TaskDialog.Show("Upgrade Complete", $"All projects have been upgraded successfully.");
            }
            catch (Exception e)
            {
                Logger.LogCritical($"Error in {nameof(UpgradeProjectHandler)}.Execute", e);
                SendMessageToUser("Error", "An error occurred while upgrading projects. Please check the logs for more details.", pg);
            }
            finally
            {
                // Clears the flag and the current log held on the shared application object.
                ExtApp.thisApp.IgnoreWarnings = false;
                ExtApp.thisApp.sl = null;
            }
        }

        /// <summary>
        /// Writes one file per log named No&lt;n&gt;_&lt;model name&gt;_UpgradeReport.txt in the
        /// given folder, and does nothing when the folder is missing or no logs exist.
        /// </summary>
        private void ExportReport(string selectedPath)
        {
            Logger.LogDebug($"{nameof(UpgradeProjectHandler)}.{nameof(ExportReport)}", null);
            if (!(File.Exists(selectedPath) || Directory.Exists(selectedPath)) || solveLogs.Count == 0)
                return;
            var fileNumber = 1;
            foreach (var solveLog in solveLogs)
            {
                // The report name always comes from SolvedFilePath, replacing any name set
                // earlier.
                solveLog.ProjectFileName = System.IO.Path.GetFileNameWithoutExtension(solveLog.SolvedFilePath);
                var fileName = $"No{fileNumber}_{solveLog.ProjectFileName}";
                var exportFilePath = System.IO.Path.Combine(selectedPath, $"{fileName}_UpgradeReport.txt");
                try
                {
                    UpgradeReportExporter.ToFile(solveLog, exportFilePath);
                    // The counter advances only after a successful write, so after a failed write
                    // the next report reuses that number; for example, a failure at No2 leaves the
                    // next file as No2.
                    fileNumber++;
                }
                catch (Exception ex)
                {
                    Logger.LogWarning(ex);
                }
            }
        }

        /// <summary>
        /// Besides creating the log, stores it in ExtApp.thisApp.sl, so that field holds the most
        /// recently created log until Execute clears it.
        /// </summary>
        private SolveLog GetNewSolveLogForUpgrade()
        {
            var log = new SolveLog(SolveRequest.None);
            ExtApp.thisApp.sl = log;
            return log;
        }
        /// <summary>
        /// Expects folderPath[0] to be currentFolder's own name; each call looks for folderPath[1]
        /// among the children and recurses with the list shortened by one. For [Project Files,
        /// Arch, Models] it finds Arch, then Models, and returns Models once one name is left. It
        /// returns null as soon as a level has no child with the wanted name, and the first child
        /// with that name wins.
        /// </summary>
        public APSFolder GetStartingFolder(List<string> folderPath, APSFolder currentFolder)
        {
            if (folderPath == null || folderPath.Count <= 1)
                return currentFolder;

            var nextFolderName = folderPath[1];
            var apsFolders = APSTools.GetAPSFolders(currentFolder.HubId, currentFolder.ProjectId, currentFolder.Id);
            foreach (var folder in apsFolders)
            {
                if (folder.Name == nextFolderName)
                {
                    return GetStartingFolder(folderPath.Skip(1).ToList(), folder);
                }
            }
            return null;
        }

        /// <summary>
        /// Closes the progress window before the modal message, so the message is not shown while
        /// that window is open.
        /// </summary>
        public void SendMessageToUser(string messageType, string message, ProgressBarDialog pg)
        {
            pg.Close();
            TaskDialog.Show(messageType, message);
        }

        /// <summary>
        /// Percent complete, rounded up: done 1 of total 3 gives 34. A total of zero or less gives
        /// 0 instead of dividing by zero, and neither ref argument is changed.
        /// </summary>
        public int GetIncrement(ref int total, ref int done)
        {
            if (total <= 0) return 0;
            return (int)Math.Ceiling((double)done / total * 100);
        }

        /// <summary>
        /// Required by IExternalEventHandler; this handler returns null as its name.
        /// </summary>
        public string GetName()
        {
            return null;
        }

        /// <summary>
        /// Recursively copy an ACC folder into a destination ACC folder before opening, upgrading and saving
        /// </summary>
        private void CopyACCFolder(string hubId, string projectId, string sourceFolderId, string destFolderId, string destLocalStore, string localStore, bool isBim360, ProgressBarDialog pg)
        {
            // Progress uses the static FileTools.done and FileTools.total counters shared across
            // all recursion levels; total grows as each folder's items are listed, so the shown
            // percentage can fall when a subfolder adds items.
            Logger.LogDebug($"{nameof(UpgradeProjectHandler)}.{nameof(CopyACCFolder)}", null);
            // Get the items
            var items = APSTools.GetAPSItems(projectId, sourceFolderId);
            // Get the folders
            var folders = APSTools.GetAPSFolders(hubId, projectId, sourceFolderId);

            // Adds this folder's item count to the running total before any of its items are
            // processed.
            FileTools.total += items.Count;
            // The version folder created in Execute sits inside the top-level source folder, and
            // dropping it here keeps the copy from descending into its own output.
            folders?.RemoveAll(f => f.Id == FileTools.initialFolderId);

            // Check parameters
            if (string.IsNullOrEmpty(hubId) || string.IsNullOrEmpty(projectId) || string.IsNullOrEmpty(sourceFolderId) || string.IsNullOrEmpty(sourceFolderId))
            {
                throw new ArgumentException("Hub ID, Project ID, source directory, and destination directory cannot be null or empty.");
            }

            // Process files
            if (items != null)
            {
                foreach (var item in items)
                {
                    try
                    {
                        // Download the file
                        bool downloaded = APSTools.DownloadItem(projectId, item.FolderId, localStore + "\\" + item.Name, "", destLocalStore);

                        // Cloud-workshared .rvt items are downloaded but neither opened nor
                        // uploaded and get no log; other non-.rvt items are uploaded unchanged.
                        bool isC4rModel = item.Type.Contains("C4RModel");

                        if (item.Name.ToLower().EndsWith(".rvt"))
                        {
                            if (!isC4rModel)
                            {
                                // Save as a new version of the file in the project being copied to
                                FileInfo finfo = new FileInfo(destLocalStore + "\\" + item.Name);
                                var log = GetNewSolveLogForUpgrade();
                                log.SolvedFilePath = finfo.FullName;

                                try
                                {
                                    ModelPath userFilePath =
                                        ModelPathUtils.ConvertUserVisiblePathToModelPath(finfo.FullName);
                                    OpenOptions openOptions = new OpenOptions
                                    {
                                        DetachFromCentralOption = DetachFromCentralOption.DetachAndPreserveWorksets
                                    };
                                    SaveOptions options = new SaveOptions();
                                    Document doc = FileTools.app.Application.OpenDocumentFile(userFilePath, openOptions);
                                    // The progress bar shows the count of finished items, since
                                    // done is increased only after this item ends.
                                    pg.Update((int)Math.Ceiling((double)FileTools.done / FileTools.total * 100), $"Upgrading {item.Name}");
                                    try
                                    {
                                        doc.Save(options);
                                        // The document is closed after a successful save and
                                        // before the upload reads the saved file from disk.
                                        doc.Close(false);
                                        GC.Collect();
                                        GC.WaitForPendingFinalizers();
                                        pg.Update((int)Math.Ceiling((double)FileTools.done / FileTools.total * 100), $"Uploading {item.Name}");

                                        APSTools.UploadItem(projectId, destFolderId, destLocalStore + "\\" + item.Name, isBim360);
                                    }
                                    catch (Exception e)
                                    {
                                        log.Failed = true;
                                        var failureMessage = new FailureMessage(e.Message, $"Failed to save file: {finfo.FullName}");
                                        log.GarbeRenFailureMessages.Add(failureMessage);
                                        Logger.LogDebug($"Failed to save {finfo.FullName}: {e.Message}", null);
                                        Logger.LogWarning(e);
                                        // No finally exists here, so the catch closes the document
                                        // itself and frees memory as the success path does.
                                        doc.Close(false);
                                        GC.Collect();
                                        GC.WaitForPendingFinalizers();
                                    }
                                }
                                catch (OperationCanceledException ex)
                                {
                                    Logger.LogDebug($"User cancelled opening file: {finfo.FullName}", null);
                                    pg.Update((int)Math.Ceiling((double)FileTools.done / FileTools.total * 100), $"Cancelled: {item.Name}");
                                }
                                catch (Exception e)
                                {
                                    log.Failed = true;
                                    var isMemoryError = e.Message != null && e.Message.Contains("enough memory");
                                    var failureLabel = isMemoryError ? "Memory error opening" : "Failed to open";
                                    var failureMessage = new FailureMessage(e.Message, $"{failureLabel} file: {finfo.FullName}");
                                    log.GarbeRenFailureMessages.Add(failureMessage);
                                    Logger.LogDebug($"{failureLabel} {finfo.FullName}: {e.Message}", null);
                                    Logger.LogWarning(e);
                                    if (isMemoryError)
                                    {
                                        GC.Collect();
                                        GC.WaitForPendingFinalizers();
                                    }
                                }
                                // Every non-cloud .rvt item adds exactly one log, whether it
                                // succeeded, failed or was cancelled.
                                solveLogs.Add(log);
                            }
                        }
                        else
                        {
                            // Copy to ACC
                            APSTools.UploadItem(projectId, destFolderId, destLocalStore + "\\" + item.Name, isBim360);
                            pg.Update((int)Math.Ceiling((double)FileTools.done / FileTools.total * 100), $"Uploading {item.Name}");
                        }
                        // Reached only when the item's steps did not throw out to the catch below,
                        // so done then matches completed items.
                        FileTools.done += 1;
                    }
                    catch (Exception ex)
                    {
                        // A download or upload error records a failed log under the local path and
                        // continues with the next item.
                        Logger.LogWarning(ex);
                        var itemLog = GetNewSolveLogForUpgrade();
                        itemLog.SolvedFilePath = destLocalStore + "\\" + item.Name;
                        itemLog.Failed = true;
                        itemLog.GarbeRenFailureMessages.Add(new FailureMessage(ex.Message, $"Failed to copy item: {item.Name}"));
                        solveLogs.Add(itemLog);
                    }
                }
            }

            // Recursively process subfolders
            if (folders != null)
            {
                foreach (var folder in folders)
                {
                    try
                    {
                        // Skip the source folder itself
                        if (folder.Id == sourceFolderId)
                        {
                            continue;
                        }

                        // Create the subfolder in the destination project
                        var apsSubFolder = APSTools.CreateAPSFolder(hubId, projectId, destFolderId, folder.Name);
                        // Source and staging paths both go one level deeper, and the staging
                        // directory is created so the subfolder's downloads have a target.
                        var nextSource = localStore + "\\" + folder.Name;
                        var nextDestLocal = destLocalStore + "\\" + folder.Name;
                        Directory.CreateDirectory(nextDestLocal);

                        // Recursively copy the subfolder
                        CopyACCFolder(hubId, projectId, folder.Id, apsSubFolder.Id, nextDestLocal, nextSource, isBim360, pg);
                    }
                    catch (Exception ex)
                    {
                        Logger.LogWarning(ex);
                        var folderLog = GetNewSolveLogForUpgrade();
                        folderLog.SolvedFilePath = destLocalStore + "\\" + folder.Name;
                        folderLog.Failed = true;
                        folderLog.GarbeRenFailureMessages.Add(new FailureMessage(ex.Message, $"Failed to copy folder: {folder.Name}"));
                        solveLogs.Add(folderLog);
                    }
                   
                }
            }
        }
    }
}
