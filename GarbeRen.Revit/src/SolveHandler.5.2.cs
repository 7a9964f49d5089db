/*
 * Solves one multi-family unit. It copies the unit's project file into its output folder, opens
 * the copy as the solved document, prepares it through ProcessProjectFile, then runs the project
 * solve, the optional mirror and the post-solve routines. After that it publishes outputs, saves,
 * queues a cloud upload, cleans up backups and writes the solve log; for cloud models it also
 * exports, uploads other files and trims versions. State passes through handler fields (Mirror,
 * ExecRoutines, SolveFilePath, lspecFile, OptSels) and through ExtApp.thisApp flags and its solve
 * log, which later calls read.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Threading.Tasks;
using Autodesk.Revit.Attributes;
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;
using GarbeRen.Common;
using GarbeRen.Common.Models;
using GarbeRen.Common.ViewModels;
using GarbeRen.DataIsolation.Interfaces;
using GarbeRen.Export;
using GarbeRen.Revit.AutoDesk_Platform_Services;
using GarbeRen.Revit.Models;
using GarbeRen.Revit.Reporting;
using Microsoft.VisualBasic;
using Operators = Microsoft.VisualBasic.CompilerServices.Operators;
using ProjectData = Microsoft.VisualBasic.CompilerServices.ProjectData;

namespace GarbeRen.Revit
{
    public partial class SolveHandler : IExternalEventHandler
    {
        // ── Async Multi-Family Loop ──────────────────────────────

        public async Task<MultiFamilyUnitSolveResult> SolveInitialMultiFamilyUnitLoopAsync(UnitTabViewModel unitTabVM, MultiFamilySolveContext ctx, List<string> backupFolderNames, List<MultiFamilyUnit> outUnitList)
        {
            UIApplication App = ctx.App;
            UIApplication UiApp = ctx.UiApp;
            Document Doc = ctx.Doc;
            DirectoryInfo SelectedDir = ctx.ProjectDir;
            ProjectSettings projectSettings = ctx.Settings;
            List<string> backupFilePaths = null;
            // The settings suffix in the unit title is replaced by the solved extension and ".rvt"
            // is appended, so the solved file name follows the unit title.
            string SolveFileName = unitTabVM.UnitTitle.Replace(UnitSettingsSuffix, GarbeRen.Common.GarbeRenDefaults.SolvedExtension) + ".rvt";
            Mirror = unitTabVM.IsMirrorProject;
            ExecRoutines = unitTabVM.IsSolveRoutines;

            // Apply unit-level general settings to solve options
            ApplyGeneralSettingsToUnit(unitTabVM);

            string UnitSolvedPath = ResolveUnitOutputFolder(unitTabVM);
            // SolveFilePath is a field, and the failure paths and the FileInfo built after the
            // solve read it again.
            SolveFilePath = Path.Combine(UnitSolvedPath, SolveFileName);
            CopyUnitProjectFile(unitTabVM, SolveFilePath);
            lspecFile = unitTabVM.SourceFile;
            // Cloud mode needs both a current token and the unit's upload flag; otherwise
            // backupFilePaths stays null when it reaches the upload and cleanup calls.
            bool asCloudModel = TokenHandler.CurrentToken is not null &&
                                unitTabVM.IsUploadToCloud;
            bool autodeskDocsVersionLimit = false;

            if (asCloudModel)
            {
                // The version-limit setting is read from the spec file only in cloud mode, and it
                // is false otherwise.
                autodeskDocsVersionLimit = GarbeRenXml.GetAutodeskDocsEnableVersionLimitSettings(lspecFile);
                backupFilePaths = new List<string>();
            }

            // Collect option selections from the unit tab VM
            OptSels = CollectUnitOptionSelections(unitTabVM);

            var SolvedUnitDir = new DirectoryInfo(UnitSolvedPath);
            var rpfList = GarbeRenXml.GetRevitProjectFiles(lspecFile);
            PrepareProjectFileSolvePaths(rpfList, SolvedUnitDir);
            // Links targeted by the solve are unloaded before the copy is opened; they are
            // reloaded into the solved unit later, and the host's links are reloaded after saving.
            UnloadSolveTargetLinks(App, rpfList);

            // Warnings are suppressed while the document is opened and prepared, and a fresh log
            // collects failures from this stage.
            ExtApp.thisApp.RollBackFailures = false;
            ExtApp.thisApp.IgnoreWarningsWithoutResolutions = true;
            ExtApp.thisApp.IgnoreWarnings = true;
            ExtApp.thisApp.sl = new SolveLog(request);

            // 4. Open SolvedUnit
            Document SolvedUnit = OpenSolvedUnitDocument(App, Doc);
            // If opening fails, the log is written with a project file that carries only the host
            // document's name, the log is cleared and the unit is reported as skipped.
            if (SolvedUnit is null)
            {
                ExtApp.thisApp.sl.GarbeRenFailureMessages.Add(new FailureMessage("", "Failed to open the solved model: " + SolveFilePath));
                Logger.LogWarning($"Failed to open solved model '{SolveFilePath}'. Skipping unit.");
                var dirInfo = SelectedDir;
                var _tempNullRpf = new RevitProjectFile();
                _tempNullRpf.FileName = Path.GetFileNameWithoutExtension(Doc.PathName);
                SolveTools.WriteSolveLog(dirInfo, null, _tempNullRpf, new FileInfo(SolveFilePath), OptSels, ExportFBX, ExportIFC, ExportXray, Mirror, ExecRoutines, false, false, false);
                ExtApp.thisApp.sl = null;
                return new MultiFamilyUnitSolveResult { SaveAsCloudModel = asCloudModel, Skipped = true };
            }

            SetSolvedUnitProjectInformation(SolvedUnit, unitTabVM);

            // 5. Process project file
            List<SolveItems> solveItems = new List<SolveItems>();
            SolveItems solveItem = null;
            try
            {
                // The first argument is null, and solveItems is filled by reference; only the
                // returned SolveItem drives the later solve.
                var Result = ProcessProjectFile(null, SolvedUnit, App, ref solveItems);
                solveItem = Result.SolveItem;
            }
            catch (Exception ex)
            {
                // The Visual Basic project error state is set here and cleared before returning.
                // The failure is recorded, the log is written and cleared, and the unit is
                // skipped.
                ProjectData.SetProjectError(ex);
                Exception e = ex;
                ExtApp.thisApp.sl.Failed = true;
                ExtApp.thisApp.sl.GarbeRenFailureMessages.Add(new FailureMessage(e.StackTrace, "An error occurred while preparing the model"));
                Logger.LogDebug("Failed to prepare model. Exception: " + e.Message);
                Logger.LogWarning(e);
                var t = SelectedDir;
                var _tempExRpf = new RevitProjectFile();
                _tempExRpf.FileName = Path.GetFileNameWithoutExtension(Doc.PathName);
                SolveTools.WriteSolveLog(t, null, _tempExRpf, new FileInfo(SolveFilePath), OptSels, ExportFBX, ExportIFC, ExportXray, Mirror, ExecRoutines, false, false, false);
                ExtApp.thisApp.sl = null;
                var _tempExCatchResult = new MultiFamilyUnitSolveResult();
                _tempExCatchResult.SaveAsCloudModel = asCloudModel;
                _tempExCatchResult.Skipped = true;
                ProjectData.ClearProjectError();
                return _tempExCatchResult;
            }

            // Without a solve item the result is AbortSolve instead of Skipped, and here the log
            // is neither written nor cleared.
            if (solveItem is null)
            {
                ExtApp.thisApp.sl.Failed = true;
                ExtApp.thisApp.sl.GarbeRenFailureMessages.Add(new FailureMessage("", "No document information available"));
                return new MultiFamilyUnitSolveResult { SaveAsCloudModel = asCloudModel, AbortSolve = true };
            }

            ExtApp.thisApp.IgnoreWarningsWithoutResolutions = false;
            ExtApp.thisApp.IgnoreWarnings = false;
            // Only non-workshared documents add a backup folder name to the caller's list, which
            // collects names across units and is later passed to DeleteUnusedBackupFolders.
            if (!SolvedUnit.IsWorkshared)
                backupFolderNames.Add(SolvedUnit.Title + "_backup");

            // Reset solve log for the main solve
            ExtApp.thisApp.sl = new SolveLog(request);

            // Reload links before solve
            ReloadSolvedUnitLinks(SolvedUnit, rpfList, SolvedUnitDir);
            ActivateSolveViews(SolvedUnit, UiApp);

            ExtApp.thisApp.RollBackFailures = false;
            // The project setting for warnings without resolutions applies only through the solve,
            // the mirror and the routines; it is reset to false afterwards.
            ExtApp.thisApp.IgnoreWarningsWithoutResolutions = projectSettings.IgnoreWarningsWithoutResolutions;
            SolveTools.SolveProject(SolvedUnit, lspecFile, OptSels, Mirror, ExecRoutines, null, null, null, false, false, null, App, solveItem);
            // The mirror is awaited before the post-solve, post-mirror routines run on the same
            // document.
            if (Mirror)
                await SolveTools.Exec_MirrorProcess(SolvedUnit, UiApp, lspecFile);
            if (ExecRoutines) SolveTools.Exec_SolveRoutinePhase_PostSolve_PostMirror(lspecFile, SolvedUnit, OptSels);
            ExtApp.thisApp.IgnoreWarningsWithoutResolutions = false;

            var solveFile = new FileInfo(SolveFilePath);
            // fileInfo keeps the local solve path for cleanup and the log, while solveFile may be
            // redirected for upload.
            var fileInfo = solveFile;

            // For a cloud host in cloud mode, the upload source is the solved folder plus the
            // solved document's title with ".rvt".
            if (Doc.IsModelInCloud && asCloudModel)
                solveFile = new FileInfo(SolvedUnitDir.FullName + "\\" + SolvedUnit.Title + ".rvt");

            // 7. Output to local folder
            PublishUnitOutputs(unitTabVM, Doc, SolvedUnit, SolvedUnitDir, projectSettings, asCloudModel);
            // The document returned by SaveSolvedUnit replaces SolvedUnit, so later steps such as
            // reading PathName use the saved document.
            SolvedUnit = SaveSolvedUnit(App, Doc, SolvedUnit, asCloudModel);
            ReloadUnloadedHostLinks(App, rpfList);

            // 7.5. Add to upload queue (only when asCloudModel=true)
            EnqueueCloudUpload(Doc, solveFile, fileInfo, asCloudModel, autodeskDocsVersionLimit, backupFilePaths);

            // Solve process is done. Cleaning
            // Delete backup folders
            var folders = fileInfo.Directory.GetDirectories();
            // Backup folders are looked for beside the local solve file.
            SolveTools.DeleteUnusedBackupFolders(backupFolderNames, folders, ExtApp.thisApp.sl);

            // Write solve log
            SolveTools.WriteSolveLog(SelectedDir, null, new RevitProjectFile() { FileName = Path.GetFileNameWithoutExtension(Doc.PathName) }, fileInfo, OptSels, ExportFBX, ExportIFC, ExportXray, Mirror, ExecRoutines, false, false, false);

            // Backup files are deleted only after the log is written.
            DeleteSolveBackupFiles(fileInfo);

            // If asCloudModel, perform cloud export, upload, and version limit cleanup
            if (asCloudModel)
            {
                SolveTools.ExportSolvedCloudModel(lspecFile, App, Doc,
                    customOutputName: null, openAfterExport: false, logLine: null);

                // Xray output is sent immediately only when it was exported and Xray is installed.
                bool sendXrayImmediately = ExportXray && SettingTools.IsXrayInstalled();
                SolveTools.UploadNonRevitFiles(App, lspecFile, SelectedDir, true,
                    xrayOptSels: null, sendXrayImmediately);
                // Version cleanup receives backupFilePaths, the list created at the start of cloud
                // mode.
                SolveTools.PerformVersionLimitCleanup(lspecFile, backupFilePaths);
            }

            // 8. Bookkeeping
            var unit = new MultiFamilyUnit();
            // The unit name is the title with the settings suffix removed, and the width is filled
            // by FindWidth before the unit is added to the caller's list.
            unit.UnitName = unitTabVM.UnitTitle.Replace(UnitSettingsSuffix, "");
            unit.UnitPath = SolvedUnit.PathName;
            MultiFamilyTools.FindWidth(SolvedUnit, unit);
            outUnitList.Add(unit);

            // 9. Refresh progress dialog thumbnail and close document
            RefreshSolveDialog(App, Doc, SolvedUnit);
            // The dialog thumbnail is refreshed before closing, while the solved document is still
            // open.
            CloseSolvedUnit(App, Doc, SolvedUnit);

            return new MultiFamilyUnitSolveResult { SaveAsCloudModel = asCloudModel };
        }
    }
}
