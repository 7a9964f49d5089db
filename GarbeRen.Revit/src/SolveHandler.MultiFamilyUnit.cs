/*
 * Solves one multi-family unit as a copy of its project file. The unit's settings are applied and
 * the project file is copied to the unit's output folder, then the copy is opened, prepared and
 * solved, optionally mirrored and post-processed, and finally saved, published and optionally
 * queued for cloud upload. The shared solve log and the warning flags on ExtApp.thisApp are reset
 * for a preparation phase and again for the solve phase. A failure to open or prepare the copy
 * writes the log and returns a skipped result, while a missing document solve item returns an
 * abort result. On success the unit's name, path and width are appended to the caller's list.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Threading.Tasks;
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;
using GarbeRen.Common.Models;
using GarbeRen.Common.ViewModels;
using GarbeRen.Common;
using GarbeRen.DataIsolation;
using GarbeRen.DataIsolation.Interfaces;
using GarbeRen.Revit.AutoDesk_Platform_Services;
using GarbeRen.Revit.Models;
using GarbeRen.Revit.ViewModels;
using FailureMessage = GarbeRen.Common.Models.FailureMessage;

namespace GarbeRen.Revit
{
    /// <summary>
    /// Defines the SolveHandler Execute method.
    /// </summary>
    public partial class SolveHandler : IExternalEventHandler
    {
        /// <summary>
        /// The result tells the caller whether this unit was skipped, whether the whole solve
        /// should abort, and whether the cloud path was taken. namesOfNotUsedBackupFolders may gain
        /// an entry, and listOfMfu gains exactly one entry only on the success path.
        /// </summary>
        private async Task<MultiFamilyUnitSolveResult> SolveMultiFamilyUnit(UnitTabViewModel unit, MultiFamilySolveContext context, List<string> namesOfNotUsedBackupFolders, List<MultiFamilyUnit> listOfMfu)
        {
            var app = context.App;
            var uiApp = context.UiApp;
            var revitDoc = context.Doc;
            var projectDir = context.ProjectDir;
            var settings = context.Settings;

            List<string> cloudUploadFileNames = null;
            // String.Replace swaps every occurrence of the suffix, so a title "A" +
            // UnitSettingsSuffix becomes "A" + SolvedExtension + ".rvt".
            string copyTitle = unit.UnitTitle.Replace(UnitSettingsSuffix, GarbeRenDefaults.SolvedExtension) + ".rvt";
            Mirror = unit.IsMirrorProject;
            ExecRoutines = unit.IsSolveRoutines;

            ApplyGeneralSettingsToUnit(unit);
            string unitOutputDir = ResolveUnitOutputFolder(unit);
            // The path is fixed before the copy is made and before the copy is opened, so both
            // steps act on the same file.
            SolveFilePath = Path.Combine(unitOutputDir, copyTitle);
            CopyUnitProjectFile(unit, SolveFilePath);
            lspecFile = unit.SourceFile;

            // Cloud saving needs both a current token and the unit's upload flag; without a token
            // the unit is saved locally even if it asks for upload.
            bool saveAsCloudModel = TokenHandler.CurrentToken != null && unit.IsUploadToCloud;
            bool autodeskVersionLimitEnabled = false;
            if (saveAsCloudModel)
            {
                autodeskVersionLimitEnabled = GarbeRenXml.GetAutodeskDocsEnableVersionLimitSettings(lspecFile);
                // The list is created only for cloud runs; otherwise it is still null when handed
                // to EnqueueCloudUpload.
                cloudUploadFileNames = [];
            }
            OptSels = CollectUnitOptionSelections(unit);
            var solveDir = new DirectoryInfo(unitOutputDir);
            List<RevitProjectFile> rfs = GarbeRenXml.GetRevitProjectFiles(lspecFile);
            PrepareProjectFileSolvePaths(rfs, solveDir);
            // These links are reloaded into the solved copy before solving and reloaded in the
            // host after saving.
            UnloadSolveTargetLinks(app, rfs);

            // Prepare solve log
            ExtApp.thisApp.RollBackFailures = false;
            // During preparation every warning is ignored; both flags are set back to false before
            // the solve.
            ExtApp.thisApp.IgnoreWarningsWithoutResolutions = true;
            ExtApp.thisApp.IgnoreWarnings = true;
            // Start a new log
            ExtApp.thisApp.sl = new SolveLog(request);
            // A null document writes the log against the host file name and the expected copy
            // path, clears the log and skips only this unit.
            Document doc = OpenSolvedUnitDocument(app, revitDoc);
            if (doc is null)
            {
                ExtApp.thisApp.sl.GarbeRenFailureMessages.Add(new FailureMessage("", "Failed to open the solved model: " + SolveFilePath));
                Logger.LogWarning($"Failed to open solved model '{SolveFilePath}'. Skipping unit.");
                // show the Solve complete dialog
                SolveTools.WriteSolveLog(projectDir, null, new RevitProjectFile { FileName = Path.GetFileNameWithoutExtension(revitDoc.PathName) }, new FileInfo(SolveFilePath), OptSels, ExportFBX, ExportIFC, ExportXray, Mirror, ExecRoutines);
                ExtApp.thisApp.sl = null;
                return new MultiFamilyUnitSolveResult { SaveAsCloudModel = saveAsCloudModel, Skipped = true };
            }

            SetSolvedUnitProjectInformation(doc, unit);
            List<SolveItems> processSolveItems = [];
            SolveItems docSolveItem = null;

            // Prepare data for solve
            try
            {
                // processSolveItems is filled through the ref parameter, but only the SolveItem of
                // the result is kept for solving.
                docSolveItem = ProcessProjectFile(null, doc, app, ref processSolveItems).SolveItem;
            }
            catch (Exception ex)
            {
                ExtApp.thisApp.sl.Failed = true;
                ExtApp.thisApp.sl.GarbeRenFailureMessages.Add(new FailureMessage(ex.StackTrace, "An error occurred while preparing the model"));
                Logger.LogDebug("Failed to prepare model. Exception: " + ex.Message);
                Logger.LogWarning(ex);
                // show the Solve complete dialog
                SolveTools.WriteSolveLog(projectDir, null, new RevitProjectFile { FileName = Path.GetFileNameWithoutExtension(revitDoc.PathName) }, new FileInfo(SolveFilePath), OptSels, ExportFBX, ExportIFC, ExportXray, Mirror, ExecRoutines);
                ExtApp.thisApp.sl = null;
                return new MultiFamilyUnitSolveResult { SaveAsCloudModel = saveAsCloudModel, Skipped = true };
            }

            // Document file information is not available.
            if (docSolveItem is null)
            {
                // Unlike the other failure paths, this one neither writes nor clears the log, and
                // it asks the caller to stop the whole solve instead of skipping.
                ExtApp.thisApp.sl.Failed = true;
                ExtApp.thisApp.sl.GarbeRenFailureMessages.Add(new FailureMessage("", "No document information available"));
                // Abort the solve
                return new MultiFamilyUnitSolveResult { SaveAsCloudModel = saveAsCloudModel, AbortSolve = true };
            }

            // Solve the model
            // Reset back for Solving, It was set to true when we want to let all warnings flow through.
            ExtApp.thisApp.IgnoreWarningsWithoutResolutions = false;
            ExtApp.thisApp.IgnoreWarnings = false;
            // AutoDesk C09 - One of the files we open is not workshared (Normal)
            if (!doc.IsWorkshared)
                // ... so we have add AutoDesk C09 backup too
                namesOfNotUsedBackupFolders.Add(doc.Title + "_backup");

            // New solve log for actual solve
            ExtApp.thisApp.sl = new SolveLog(request);

            ReloadSolvedUnitLinks(doc, rfs, solveDir);
            ActivateSolveViews(doc, uiApp);

            // Mark project as subProject's should NOT roll back warnings as this will cause Revit to crash.
            ExtApp.thisApp.RollBackFailures = false;

            // Set IgnoreWarningsWithoutResolutions to NOT ignore on reload since Solve will handle this on it's own
            ExtApp.thisApp.IgnoreWarningsWithoutResolutions = settings.IgnoreWarningsWithoutResolutions;

            // Mirroring runs only after the main solve, and the post-solve routines run last so
            // they see the mirrored model.
            SolveTools.SolveProject(doc, lspecFile, OptSels, Mirror, ExecRoutines, null, null, null, false, false, null, app, docSolveItem);
            if (Mirror)
                await SolveTools.Exec_MirrorProcess(doc, uiApp, lspecFile);

            if (ExecRoutines)
                SolveTools.Exec_SolveRoutinePhase_PostSolve_PostMirror(lspecFile, doc, OptSels);

            // Resetting here keeps the per-settings value from applying to the save and publish
            // steps below.
            ExtApp.thisApp.IgnoreWarningsWithoutResolutions = false;

            FileInfo solvedRevitFile = new(SolveFilePath);
            FileInfo unitFile = solvedRevitFile;
            if (revitDoc.IsModelInCloud && saveAsCloudModel)
                solvedRevitFile = new FileInfo(solveDir.FullName + @"\" + doc.Title + ".rvt");

            PublishUnitOutputs(unit, revitDoc, doc, solveDir, settings, saveAsCloudModel);

            // Save and close the Union Doc
            doc = SaveSolvedUnit(app, revitDoc, doc, saveAsCloudModel);

            // Reload again so shared project files show correctly in everything that is tabbed in.
            ReloadUnloadedHostLinks(app, rfs);

            EnqueueCloudUpload(revitDoc, solvedRevitFile, unitFile, saveAsCloudModel, autodeskVersionLimitEnabled, cloudUploadFileNames);

            // remove backup files
            DirectoryInfo[] updatedSolveDirs = unitFile.Directory.GetDirectories();
            // Backup folders are looked up beside the unit file and matched against the collected
            // names, including any added for a non-workshared copy.
            SolveTools.DeleteUnusedBackupFolders(namesOfNotUsedBackupFolders, updatedSolveDirs, ExtApp.thisApp.sl);

            // show the Solve complete dialog
            SolveTools.WriteSolveLog(projectDir, null, new RevitProjectFile { FileName = Path.GetFileNameWithoutExtension(revitDoc.PathName) }, unitFile, OptSels, ExportFBX, ExportIFC, ExportXray, Mirror, ExecRoutines);
            DeleteSolveBackupFiles(unitFile);
            if (saveAsCloudModel)
            {
                SolveTools.ExportSolvedCloudModel(lspecFile, app, revitDoc);
                // The Xray connector is used only when Xray export is requested and the connector
                // is installed.
                bool xrayRevitConnectorInstalled = ExportXray && SettingTools.IsXrayInstalled();
                SolveTools.UploadNonRevitFiles(app, lspecFile, projectDir, true, null, xrayRevitConnectorInstalled);
                SolveTools.PerformVersionLimitCleanup(lspecFile, cloudUploadFileNames);
            }

            MultiFamilyUnit mfu = new MultiFamilyUnit();
            // The unit name drops the settings suffix without adding the solved extension, so "A"
            // + UnitSettingsSuffix becomes "A".
            mfu.UnitName = unit.UnitTitle.Replace(UnitSettingsSuffix, "");
            mfu.UnitPath = doc.PathName;

            MultiFamilyTools.FindWidth(doc, mfu);

            //Add each project model to a list
            listOfMfu.Add(mfu);
            // The dialog is refreshed while the solved document is still open, and closing follows
            // as the last step.
            RefreshSolveDialog(app, revitDoc, doc);
            CloseSolvedUnit(app, revitDoc, doc);
            return new MultiFamilyUnitSolveResult { SaveAsCloudModel = saveAsCloudModel };
        }
    }
}
