/*
 * Runs one dispatched option-set solve job inside Revit. Execute reads the export and cloud flags
 * from the dispatch note and builds a SolveContext. The context holds the option set, the selected
 * project files, the export views and the option selections. Execute then prepares the output
 * folders and passes each selected project file, in list order, to HandleRevitProjectFile. That
 * method copies the source file to a temporary file, opens and solves it, exports, saves, copies
 * the result into place and deletes the temporaries. State shared through fields such as
 * lspecfile, mirror and saveAsCloudModel means InitializeSolveContext must run before the folder,
 * cloud and per-file steps. Any exception fails the whole job; otherwise the job is completed,
 * after a cloud export and upload when cloud saving is on.
 */
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;
using GarbeRen.Common;
using GarbeRen.Common.Models;
using GarbeRen.DataIsolation;
using GarbeRen.DataIsolation.DAOs;
using GarbeRen.DataIsolation.DTOs;
using GarbeRen.DataIsolation.Interfaces;
using GarbeRen.Revit.AutoDesk_Platform_Services;
using GarbeRen.Revit.Models;
using Microsoft.VisualBasic.CompilerServices;
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Threading.Tasks;
using static GarbeRen.Common.GarbeRenXml;
using static GarbeRen.Common.DispatchTools;

namespace GarbeRen.Revit
{
    /// <summary>
    /// Strategy for a master option-set solve started from idling. A single instance carries
    /// per-job state in its fields between Execute and the helpers it calls.
    /// </summary>
    public class IdlingMasterSetSolveJobStrategy : IIdlingSolveJobStrategy
    {
        /// <summary>
        /// Host UI application and document supplied at construction. The document is used for the
        /// cloud-model checks and when closing each solved document, and is never the one being
        /// solved.
        /// </summary>
        private readonly UIApplication uiapp;
        private readonly Document doc;
        /// <summary>
        /// Full path of the GarbeRen file taken from the dispatch note. It is set first in
        /// InitializeSolveContext, and nearly every later step reads it.
        /// </summary>
        private string lspecfile;
        /// <summary>
        /// Project settings loaded in InitializeSolveContext and later passed to the Xray
        /// collection.
        /// </summary>
        private ProjectSettings ps;
        /// <summary>
        /// Cloud folder ids gathered for version-limit cleanup, kept without duplicates. The list
        /// stays null unless InitializeCloudModelSettings runs with cloud saving on.
        /// </summary>
        private List<string> cleanUpFolderIds;
        /// <summary>
        /// True only when a current token exists and the dispatch note asks for a cloud model. It
        /// is set at the start of Execute.
        /// </summary>
        private bool saveAsCloudModel;
        /// <summary>
        /// Read only when cloud saving is on. When true, each uploaded file's cleanup folder id is
        /// recorded.
        /// </summary>
        private bool isVersionLimit;
        private bool exportXray;
        private bool exportIfc;
        private bool exportFbx;
        /// <summary>
        /// Mirror flag from the dispatch note. It drives GetMirrorSuffix, so it must be set before
        /// any folder or file name is built.
        /// </summary>
        private bool mirror;
        private bool execRoutines;

        /// <summary>
        /// Convert the dispatch note's DTOs into domain objects. Both mappers are created in the
        /// constructor.
        /// </summary>
        private readonly IMapper<RevitProjectFile, RevitProjectFileDto> revitProjectFileMapper;
        private readonly IMapper<ViewModel, ViewModelDto> viewModelMapper;

        /// <summary>
        /// Runs the whole job and ends it with either CompleteJob or FailJob. Failures inside a
        /// single file's save or export are written to that file's solve log and do not fail the
        /// job. Exceptions that escape the loop stop the remaining files and skip the cloud steps.
        /// </summary>
        public async Task Execute(UIApplication app, DispatchNote dn, DirectoryInfo diDispatch)
        {
            Logger.LogDebug($"{nameof(IdlingMasterSetSolveJobStrategy)}.{nameof(Execute)}");
            try
            {
                // Both conditions are needed. Without a token the job saves locally even if the
                // note asks for a cloud model.
                saveAsCloudModel = TokenHandler.CurrentToken != null && dn.CloudModel;
                exportXray = dn.ExportXray;
                exportIfc = dn.ExportIFC;
                exportFbx = dn.ExportFBX;

                // Must come first. It sets lspecfile, mirror and execRoutines, which the cloud
                // settings, folder names and per-file handling all read.
                var context = InitializeSolveContext(dn);

                // Reads the version-limit setting from lspecfile, so it has to follow
                // InitializeSolveContext.
                InitializeCloudModelSettings();

                var diSolvedSets = new DirectoryInfo($"{context.DiProj.FullName}\\{GarbeRenDefaults.OptionSetsCategory}");
                // Revit output goes into the same folder as the other exports unless the next step
                // moves it to a temporary folder for cloud processing.
                var diRevitSolvedSets = diSolvedSets;

                // True if at least one selected file is a cloud model that will actually be
                // solved. A file is solved when it has no rule or its rule holds for the current
                // option selections, which is the same test HandleRevitProjectFile applies.
                var hasCloudRPF = context.SelProjectFiles.Where(rpf => rpf.IsCloudModel && (string.IsNullOrEmpty(rpf.Rule) || OptionRule.SolveRule(context.OptSels, rpf.Rule))).Select(rpf => rpf).Any();
                SetCloudProcessingDirectoryIfNeeded(hasCloudRPF, ref diRevitSolvedSets);

                var diSolvedSetsXray = new DirectoryInfo($"{context.DiProj.FullName}\\{GarbeRenDefaults.OptionSetsXrayCategory}");
                DirectoryInfo? slvDir = null;
                DirectoryInfo? slvRevitDir = null;

                // Builds the per-option-set subfolders and returns them through the ref
                // parameters. For example, with mirror on and code "A1" each folder ends in
                // "\M-A1"; with mirror off it ends in "\A1".
                EnsureSolvedDirectoriesExist(diSolvedSets, diRevitSolvedSets, context.Ost.Code, ref slvDir, ref slvRevitDir);

                var selProjectFiles = context.SelProjectFiles;
                int lastIndex = selProjectFiles.Count - 1;
                int index = 0;
                // Files are handled one after another and each call is awaited. A file solved
                // earlier in the list is therefore already in slvDir when a later file's links are
                // repointed there.
                while (index <= lastIndex)
                {
                    var rpf = selProjectFiles[index];
                    // exportPdf is passed as false here, so the QC PDF step is skipped for
                    // master-set jobs.
                    await HandleRevitProjectFile(rpf, context.Ost, context.AllProjectFiles, context.ExportViews, context.DiProj,
                        slvDir, slvRevitDir, context.SolveItemsList, context.Handler, context.OptSels, context.Sao, diSolvedSetsXray, false, exportFbx, exportIfc);
                    checked { index++; }
                }

                // Runs after every file has been handled, so the upload queue and cleanUpFolderIds
                // are complete by this point.
                if (saveAsCloudModel)
                {
                    SolveTools.ExportSolvedCloudModel(lspecfile, app, doc);
                    // Uses the same condition as ExportXrayDataIfNeeded, so the upload expects
                    // Xray output only when it was actually written.
                    var xRayExported = exportXray && SettingTools.IsXrayInstalled();
                    SolveTools.UploadNonRevitFiles(app, lspecfile, context.DiProj, false, new List<OptSet> { context.Ost }, xRayExported);
                    SolveTools.PerformVersionLimitCleanup(lspecfile, cleanUpFolderIds);
                }

                CompleteJob(dn, diDispatch);
            }
            catch (Exception e)
            {
                // The VB runtime error state is recorded and then cleared around the failure
                // report, and the exception is not rethrown. Execute therefore always finishes
                // normally after calling FailJob.
                ProjectData.SetProjectError(e);
                Exception exp = e;
                FailJob(dn, diDispatch, exp.Message);
                Logger.LogWarning(exp);
                ProjectData.ClearProjectError();
            }
        }

        /// <summary>
        /// Loads everything the solve needs from the GarbeRen file and the dispatch note. Missing
        /// input ends in an exception that Execute turns into a failed job. This happens when the
        /// GarbeRen file is absent or no option set matches the job name.
        /// </summary>
        public SolveContext InitializeSolveContext(DispatchNote dn)
        {
            Logger.LogDebug($"{nameof(IdlingMasterSetSolveJobStrategy)}.{nameof(InitializeSolveContext)}");
            lspecfile = dn.GarbeRenFile.FullName;
            garbeRenXmlStateService.InitializeGarbeRenXmlDataAccess(lspecfile);
            EnsureGarbeRenFileExists();

            // Kept in a field for the Xray export, which runs much later for each file.
            ps = GetProjectSettings(lspecfile);

            mirror = dn.MirrorPlan;
            execRoutines = dn.ExecuteRoutines;

            OptSet optionSet;
            // QC jobs look the option set up in the QC store and all other job types in the
            // regular store. In both cases the lookup is by the job name from the note.
            if (dn.JobType == JobType.QcOptionSets)
                optionSet = GetQcOptionSetItem(lspecfile, new QcOptionSetItem(dn.JobName, ""), true);
            else
                optionSet = GetOptSet(lspecfile, new OptSet(dn.JobName, ""), true);

            if (optionSet == null)
                throw new InvalidOperationException(
                    $"Option set '{dn.JobName}' not found in the {(dn.JobType == JobType.QcOptionSets ? "<QcOptSets>" : "<OptSets>")} store.");
            optionSet.IsSelected = true;

            // Every project file in the GarbeRen file, used only to recognise which Revit links
            // refer to project files.
            var allProjectFiles = GetRevitProjectFiles(lspecfile);
            var selProjectFiles = new List<RevitProjectFile>();
            var exportViews = new List<ViewModel>();

            // The files to solve come from the dispatch note itself, not from the GarbeRen file's
            // full list.
            var dao = DispatchNoteDaoFactory.Create(dn.DispatchNoteFile.FullName);

            var selProjectFilesDto = dao.GetSelProjectFiles();
            selProjectFilesDto.ForEach(dto =>
            {
                var selProjFile = revitProjectFileMapper.MapToDomain(dto);
                selProjectFiles.Add(selProjFile);
            });
                
            // Export views are built only for the chosen option set's code.
            var exportViewsDto = dao.BuildExportViews(optionSet.Code);
            exportViewsDto.ForEach(dto =>
            {
                var exportView = viewModelMapper.MapToDomain(dto);
                exportViews.Add(exportView);
            });

            var diProj = GarbeRenDefaults.GetProjectDir(lspecfile);
            // Each file ends up with a SolvedFileName, falling back to its FileName, because every
            // output name is built from it.
            UpdateSolvedFileNames(selProjectFiles, diProj);

            var solveItemsList = new List<SolveItems>();
            var handler = new SolveHandler();
            var sao = new SaveAsOptions();
            // Overwriting lets a rerun replace earlier results. SaveAsCentral is needed when a
            // workshared document is saved to a new path, and both save helpers pass these options
            // for workshared documents.
            sao.OverwriteExistingFile = true;

            var wsOptions = new WorksharingSaveAsOptions();
            wsOptions.SaveAsCentral = true;
            sao.SetWorksharingOptions(wsOptions);

            var allowGroupSelection = true;
            // Starts from the default selections, then adds the option set's own selections plus
            // one entry for each group they belong to.
            var optSetOptSels = GetDefaultOptSetOptSels(lspecfile, allowGroupSelection);
            AddOptSelsWithGroups(optionSet.OptSels.ToList(), optSetOptSels);

            // ALWAYS is always added, and MIRROR is added only when mirroring. Rules on project
            // files are evaluated against this list, so both entries can be tested by a rule.
            optSetOptSels.Add(new OptSel("ALWAYS", "", false));
            if (mirror)
                optSetOptSels.Add(new OptSel("MIRROR", "", false));

            return new SolveContext
            {
                Ost = optionSet,
                AllProjectFiles = allProjectFiles,
                SelProjectFiles = selProjectFiles,
                ExportViews = exportViews,
                DiProj = diProj,
                SolveItemsList = solveItemsList,
                Handler = handler,
                Sao = sao,
                OptSels = optSetOptSels
            };
        }

        /// <summary>
        /// The two folders are the same unless the Revit output was moved to a temporary cloud
        /// folder. Both are created if missing, and the ref parameters hand the built paths back to
        /// Execute.
        /// </summary>
        public void EnsureSolvedDirectoriesExist(DirectoryInfo diSolvedSets, DirectoryInfo diRevitSolvedSets, string ostCode,
            ref DirectoryInfo? slvDir, ref DirectoryInfo? slvRevitDir)
        {
            // ref return values are used to return the solved directories for use later
            Logger.LogDebug($"{nameof(IdlingMasterSetSolveJobStrategy)}.{nameof(EnsureSolvedDirectoriesExist)}");
            // GetMirrorSuffix has no separator of its own, so the backslash is added here to start
            // a new path segment.
            var mirrorDir = "\\" + GetMirrorSuffix();
            slvDir = new DirectoryInfo(diSolvedSets.FullName + mirrorDir + ostCode);
            slvRevitDir = new DirectoryInfo(diRevitSolvedSets.FullName + mirrorDir + ostCode);
            // ref return values are used to return the solved directories for use later

            if (!slvDir.Exists)
                slvDir.Create();

            if (!slvRevitDir.Exists)
                slvRevitDir.Create();
        }

        /// <summary>
        /// Solves one project file and cleans up after it. The source is copied to "(Tmp)" and that
        /// copy is opened and solved. The result is saved, copied to the final name and the
        /// temporaries are deleted. It returns early without a solve log when the file's rule fails
        /// or its source file is missing. It writes a log and returns early when the document
        /// cannot be processed. In every other case it writes the solve log at the end.
        /// </summary>
        public async Task HandleRevitProjectFile(RevitProjectFile rpf, OptSet ost, IEnumerable<RevitProjectFile> AllProjectFiles,
        List<ViewModel> ExportViews, DirectoryInfo diProj, DirectoryInfo slvDir, DirectoryInfo slvRevitDir,
        List<SolveItems> _SolveItems, SolveHandler mHandler, List<OptSel> optSels, SaveAsOptions sao,
        DirectoryInfo? diSolvedSetsXray = null, bool exportPdf = false, bool exportFbx = false, bool exportIfc = false)
        {
            Logger.LogDebug($"{nameof(IdlingMasterSetSolveJobStrategy)}.{nameof(HandleRevitProjectFile)}");
            // A cloud model being saved back to the cloud gets no DWG or QC PDF export.
            bool skipExportFile = rpf.IsCloudModel && saveAsCloudModel;

            if (!string.IsNullOrEmpty(rpf.Rule))
            {
                if (!OptionRule.SolveRule(optSels, rpf.Rule))
                {
                    // fail silently since the user may not have any rule option sets
                    return;
                }
            }

            // Runs before the existence check below, which tests rpf.SourceFilePath.
            if (rpf.IsCloudModel)
                ProjectTools.SetCloudModelLocalCacheFilepath(uiapp, rpf, doc);

            if (!File.Exists(rpf.SourceFilePath))
                return;

            // Starts a fresh solve log for this file in the shared application object. The helpers
            // below add their failure messages to it.
            ExtApp.thisApp.sl = new SolveLog(SolveRequest.SolveOptionSets);

            // For example, with SolvedFileName "Plan", mirror on and code "A1", the names are
            // "Plan-M-A1.rvt", "Plan-M-A1(Tmp).rvt" and "Plan-M-A1(Tmp-Purged).rvt".
            string mirrorSuffix = $"-{GetMirrorSuffix()}";
            var slvFile = new FileInfo($"{slvDir.FullName}\\{rpf.SolvedFileName}{mirrorSuffix}{ost.Code}.rvt");

            var slvRevitFile = new FileInfo($"{slvRevitDir.FullName}\\{rpf.SolvedFileName}{mirrorSuffix}{ost.Code}.rvt");
            var slvFileTmp = new FileInfo(slvRevitFile.FullName.Replace(".rvt", "(Tmp).rvt"));
            var slvFileTmpPurged = new FileInfo(slvRevitFile.FullName.Replace(".rvt", "(Tmp-Purged).rvt"));

            if (string.IsNullOrEmpty(rpf.SourceFilePath))
            {
                ExtApp.thisApp.sl.Failed = true;
                ExtApp.thisApp.sl.GarbeRenFailureMessages.Add(new FailureMessage("Unable to locate local Revit project file. Please try saving the project manually before solving. If this doesn't work, try re-adding it as a Project File.", "Local Revit project file not found."));
                SolveTools.WriteSolveLog(diProj, ost, rpf, slvRevitFile, optSels, exportFbx, exportIfc, exportXray, mirror, execRoutines, false, false, exportPdf);
                return;
            }

            var pfToSolve = new FileInfo(rpf.SourceFilePath);
            // The source is never opened directly. The job works on an overwritten temporary copy
            // with its read-only flag cleared, so it can be saved.
            pfToSolve.CopyTo(slvFileTmp.FullName, true);
            FileTools.ClearReadOnlyAttribute(slvFileTmp.FullName);

            Document? docSolve = null;
            docSolve = SolveTools.OpenAndDetachIfWorkshared(uiapp, slvFileTmp.FullName, doc.IsModelInCloud);
            // A null result means the solve handler could not process the document. The log is
            // written and the shared log is cleared without solving.
            var docPF = mHandler.TryProcessProjectFile(null!, docSolve, uiapp, ref _SolveItems);

            if (docPF == null)
            {
                SolveTools.WriteSolveLog(diProj, ost, rpf, slvRevitFile, optSels, exportFbx, exportIfc, exportXray, mirror, execRoutines, false, false, exportPdf);
                ExtApp.thisApp.sl = null;
                return;
            }

            SolveItems? docInformation = null;
            // Matches by exact, case-sensitive title. The result can be null and is passed on as
            // is.
            docInformation = _SolveItems.Where(x => string.Compare(x.DocumentName, docSolve!.Title, false) == 0).FirstOrDefault();

            // Links are repointed to solved copies before solving, so the solve runs against the
            // solved versions of linked project files.
            List<Element> cRevitLinks = new FilteredElementCollector(docSolve!).OfClass(typeof(RevitLinkType)).ToList();
            UpdateRelativeRevitLinkPaths(cRevitLinks, AllProjectFiles, ost.Code, slvDir);

            // Both settings are read from the copied document's own project settings, not from the
            // GarbeRen file.
            bool PurgeAfterSolve = SettingTools.GetBoolProjectSetting(docSolve!, SchemaProvider.PurgeAfterSolveSchema());
            var psvId = SettingTools.GetElemIdProjectSetting(docSolve!, SchemaProvider.PrimarySolveViewSchema());

            // Without a primary solve view nothing is solved or exported. The failure is recorded,
            // and the cleanup and log steps below still run.
            if (psvId == null || psvId == ElementId.InvalidElementId)
            {
                ExtApp.thisApp.sl.Failed = true;
                ExtApp.thisApp.sl.GarbeRenFailureMessages.Add(new FailureMessage("", "Primary Solve View not found."));
            }
            else
            {
                var pfMirror = mirror;
                // A file marked DontMirror is never mirrored, even in a mirrored job. Its output
                // names still carry the job's mirror suffix.
                if (rpf.DontMirror) pfMirror = false;

                // Perform the actual Revit solve
                await PerformSolveAndExportOperations(docSolve, psvId, rpf, ost, optSels, ExportViews, pfMirror, skipExportFile,
                    slvFile, diSolvedSetsXray, sao, PurgeAfterSolve, slvFileTmpPurged, slvRevitFile, docInformation, exportPdf, exportFbx, exportIfc);
            }

            // Cleanup operations
            var isWorkshared = docSolve.IsWorkshared;
            // The workshared flag is read just above because the document is closed here. The file
            // copies and deletions that follow need the file closed.
            SolveTools.CloseCurrentDocument(uiapp, doc, docSolve);
            CopySolvedFileForNonWorkshared(isWorkshared, PurgeAfterSolve, slvFileTmpPurged, slvFileTmp, slvRevitFile);
            DeleteTemporarySolvedFiles(PurgeAfterSolve, slvFileTmpPurged, slvFileTmp);
            // Removes Revit backup copies such as "Plan-M-A1(Tmp).0001.rvt" by turning the name
            // into a wildcard pattern. The search covers slvDir only.
            DeleteRevitProjectBackupFiles(slvDir, slvFileTmp.Name.Replace(ost.Code + "(Tmp).rvt", ost.Code + "(Tmp).*.rvt"));
            DeleteRevitProjectBackupFiles(slvDir, slvFile.Name.Replace(ost.Code + ".rvt", ost.Code + ".*.rvt"));

            // Runs after the copy step, so the file queued for upload is already in place.
            HandleCloudModelUpload(rpf, slvRevitFile, slvFile, ExportViews, ost);
            SolveTools.WriteSolveLog(diProj, ost, rpf, slvRevitFile, optSels, exportFbx, exportIfc, exportXray, mirror, execRoutines, false, false, exportPdf);
        }

        /// <summary>
        /// The per-document pipeline, in this order: set the primary view, solve, mirror, run
        /// post-solve routines, export DWG and QC PDF, purge, write the solved-project XML, export
        /// Xray, IFC and FBX, then save. The purge comes before the saves so the saved model is the
        /// purged one.
        /// </summary>
        private async Task PerformSolveAndExportOperations(Document docSolve, ElementId psvId, RevitProjectFile rpf, OptSet ost,
            List<OptSel> OptSels, List<ViewModel> ExportViews, bool pfMirror, bool skipExportFile, FileInfo slvFile,
            DirectoryInfo? diSolvedSetsXray, SaveAsOptions sao, bool PurgeAfterSolve, FileInfo slvFileTmpPurged, FileInfo slvRevitFile,
            SolveItems docInformation, bool exportPdf, bool exportFbx, bool exportIfc)
        {
            Logger.LogDebug($"{nameof(IdlingMasterSetSolveJobStrategy)}.{nameof(PerformSolveAndExportOperations)}");
            // The primary solve view is made active before solving, and the solve runs with that
            // view active.
            uiapp.ActiveUIDocument.ActiveView = (View)docSolve!.GetElement(psvId);
            ExtApp.thisApp.RollBackFailures = false;
            // Warnings are ignored only from the solve through the DWG export, and the flag is
            // reset below before the later steps.
            ExtApp.thisApp.IgnoreWarnings = true;

            SolveTools.SolveProject(docSolve, lspecfile, OptSels, pfMirror, execRoutines, ost, rpf, ExportViews, false, false, null, FileTools.app, docInformation);

            if (pfMirror)
                await SolveTools.Exec_MirrorProcess(docSolve, uiapp, lspecfile);

            // Post-solve routines are run against docSolve, not the host document.
            if (execRoutines)
                SolveTools.Exec_SolveRoutinePhase_PostSolve_PostMirror(lspecfile, docSolve, OptSels);

            // DWG files are written next to slvFile, which can be in a different folder from the
            // Revit output in slvRevitFile.
            if (!skipExportFile)
            {
                SolveTools.ExportDWG(lspecfile, docSolve, pfMirror, ost, ExportViews, rpf, slvFile);
            }

            ExtApp.thisApp.IgnoreWarnings = false;

            ExportQcPdfIfNeeded(docSolve, ost, OptSels, rpf, slvFile, skipExportFile, exportPdf);

            PurgeUnusedElementsIfNeeded(docSolve, PurgeAfterSolve);

            var viewCollector = new FilteredElementCollector(docSolve);
            var filters = new List<ElementFilter>();
            filters.Add(new ElementClassFilter(typeof(ViewPlan)));
            viewCollector.WherePasses(new LogicalOrFilter(filters));
            var validViews = viewCollector.Select(v => (View)v).Where(v => !v.IsTemplate).ToList();

            // The XML, Xray, IFC and FBX outputs are all named from slvFile. Each helper catches
            // its own errors, except the IFC/FBX helper, so one failed export does not stop the
            // others.
            SaveSolvedProjectXml(slvFile, rpf);
            ExportXrayDataIfNeeded(docSolve, slvFile, diSolvedSetsXray, ost, rpf);
            ExportIfcAndFbxFiles(docSolve, slvFile, exportFbx, exportIfc);
            // Saves to the purged temporary file or in place, and then, for workshared documents
            // or cloud saving, also writes slvRevitFile directly.
            SaveSolvedDocumentWithPurgeHandling(docSolve, slvFileTmpPurged, sao, PurgeAfterSolve);
            SaveSolvedFileForWorksharedOrCloud(docSolve, slvRevitFile, sao);
        }

        /// <summary>
        /// Returns "M-" when mirroring and "" otherwise. Callers add "\" or "-" in front of it.
        /// </summary>
        private string GetMirrorSuffix()
        {
            Logger.LogDebug($"{nameof(IdlingMasterSetSolveJobStrategy)}.{nameof(GetMirrorSuffix)}");
            if (mirror)
                return "M-";
            else
                return "";
        }

        /// <summary>
        /// A workshared document is written straight to the final Revit path, because the copy step
        /// after closing only handles non-workshared files. Cloud saving also writes it here.
        /// </summary>
        private void SaveSolvedFileForWorksharedOrCloud(Document docSolve, FileInfo slvRevitFile, SaveAsOptions sao)
        {
            Logger.LogDebug($"{nameof(IdlingMasterSetSolveJobStrategy)}.{nameof(SaveSolvedFileForWorksharedOrCloud)}");
            if (docSolve.IsWorkshared || saveAsCloudModel)
            {
                try
                {
                    if (docSolve.IsWorkshared)
                    {
                        // Workshared documents need a ModelPath together with the SaveAsOptions
                        // that set SaveAsCentral.
                        docSolve.SaveAs(ModelPathUtils.ConvertUserVisiblePathToModelPath(slvRevitFile.FullName), sao);
                    }
                    else
                    {
                        docSolve.SaveAs(slvRevitFile.FullName);
                    }
                }
                catch (Exception e)
                {
                    ProjectData.SetProjectError(e);
                    Exception exp = e;
                    // The error goes into the solve log and is not rethrown, so the cleanup and
                    // upload steps still run.
                    ExtApp.thisApp.sl.GarbeRenFailureMessages.Add(new FailureMessage(exp.StackTrace, "An error occurred while saving the solved model"));
                    Logger.LogDebug("Failed to save document. Exception: " + exp.Message);
                    Logger.LogWarning(exp);
                    ProjectData.ClearProjectError();
                }
            }
        }

        private void SaveSolvedProjectXml(FileInfo slvFile, RevitProjectFile rpf)
        {
            Logger.LogDebug($"{nameof(IdlingMasterSetSolveJobStrategy)}.{nameof(SaveSolvedProjectXml)}");
            try
            {
                SolveOptionSetsService.SaveSolvedProjectXml(slvFile, rpf);
            }
            catch (Exception e)
            {
                ProjectData.SetProjectError(e);
                Exception exp = e;
                Logger.LogWarning(exp);
                ProjectData.ClearProjectError();
            }
        }

        /// <summary>
        /// Deletes every element PurgeTools reports as purgeable, in a single transaction, because
        /// Revit allows model changes only inside one. Nothing happens when purge is off, the
        /// lookup returns false or it finds no elements. Exceptions are logged and swallowed.
        /// </summary>
        private void PurgeUnusedElementsIfNeeded(Document docSolve, bool PurgeAfterSolve)
        {
            try
            {
                if (PurgeAfterSolve)
                {
                    ICollection<ElementId> idsToPurge = null;
                    if (PurgeTools.GetPurgeableElements(docSolve, ref idsToPurge))
                    {
                        if (idsToPurge!.Count > 0)
                        {
                            using (var t = new Autodesk.Revit.DB.Transaction(docSolve, "Purge Unused"))
                            {
                                t.Start();
                                docSolve.Delete(idsToPurge);
                                t.Commit();
                            }
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                ProjectData.SetProjectError(ex);
                Exception exp = ex;
                Logger.LogWarning(exp);
                ProjectData.ClearProjectError();
            }
        }

        /// <summary>
        /// Runs only when Xray export is requested and installed. The output folder is created on
        /// first use, and data is collected only for option sets marked ForMaterials.
        /// </summary>
        private void ExportXrayDataIfNeeded(Document docSolve, FileInfo slvFile, DirectoryInfo? diSolvedSetsXray, OptSet ost, RevitProjectFile rpf)
        {
            Logger.LogDebug($"{nameof(IdlingMasterSetSolveJobStrategy)}.{nameof(ExportXrayDataIfNeeded)}");
            try
            {
                if (exportXray && SettingTools.IsXrayInstalled())
                {
                    if (!diSolvedSetsXray!.Exists)
                    {
                        diSolvedSetsXray.Create();
                    }

                    if (ost != null && ost.ForMaterials)
                    {
                        string xrayExportFileName = SolveHandler.GenerateXrayExportFileName(diSolvedSetsXray, ost, rpf, docSolve, mirror);
                        SolveTools.XrayCollect(docSolve, xrayExportFileName, ost, ps);
                    }
                }
            }
            catch (Exception e)
            {
                ProjectData.SetProjectError(e);
                Exception exp = e;
                ExtApp.thisApp.sl.GarbeRenFailureMessages.Add(new FailureMessage(exp.StackTrace, "Error exporting Pipeline Connect : " + exp.Message));
                Logger.LogWarning(exp);
                ProjectData.ClearProjectError();
            }
        }

        /// <summary>
        /// Exits at once for cloud-saved cloud models or when no PDF is requested, which is always
        /// the case when called through Execute.
        /// </summary>
        private void ExportQcPdfIfNeeded(Document docSolve, OptSet ost, List<OptSel> optSels, RevitProjectFile rpf, FileInfo slvFile, bool skipExportFile, bool exportPdf)
        {
            Logger.LogDebug($"{nameof(IdlingMasterSetSolveJobStrategy)}.{nameof(ExportQcPdfIfNeeded)}");
            if (skipExportFile || !exportPdf)
                return;

            try
            {
                var setting = SettingTools.GetQcPdfExportSetting(docSolve);
                QcPdfExportOverride? ov;
                // A missing QC PDF setting is a warning rather than an error. The message also
                // goes into the solve log when one is active.
                if (setting == null)
                {
                    var msg = "QC PDF export requested but no QC PDF export setting is configured (Settings > QC Option Sets). Skipping PDF export.";
                    Logger.LogWarning(msg);
                    if (ExtApp.thisApp.sl != null)
                        ExtApp.thisApp.sl.GarbeRenFailureMessages.Add(new FailureMessage("", msg));
                    return;
                }
                // The setting is a pair: the first item is the view/sheet set id and the second is
                // the PDF export settings id.
                ov = new QcPdfExportOverride { ViewSheetSetId = setting.Item1, ExportPDFSettingsId = setting.Item2 };

                SolveTools.PublishFormat_DWF_DWFx_PDF(slvFile.DirectoryName, ost.Code, optSels, docSolve, docSolve, rpf,
                    false, false, true, false, null, false, null, ov);
            }
            catch (Exception e)
            {
                ProjectData.SetProjectError(e);
                Exception exp = e;
                Logger.LogWarning(exp);
                ProjectData.ClearProjectError();
            }
        }

        /// <summary>
        /// With purge on, the document is saved to the "(Tmp-Purged)" file. Otherwise it is saved
        /// in place. CopySolvedFileForNonWorkshared later picks whichever of the two exists.
        /// </summary>
        private void SaveSolvedDocumentWithPurgeHandling(Document docSolve, FileInfo slvFileTmpPurged, SaveAsOptions sao, bool PurgeAfterSolve)
        {
            Logger.LogDebug($"{nameof(IdlingMasterSetSolveJobStrategy)}.{nameof(SaveSolvedDocumentWithPurgeHandling)}");
            try
            {
                if (PurgeAfterSolve)
                {
                    if (docSolve.IsWorkshared)
                    {
                        docSolve.SaveAs(ModelPathUtils.ConvertUserVisiblePathToModelPath(slvFileTmpPurged.FullName), sao);
                    }
                    else
                    {
                        docSolve.SaveAs(slvFileTmpPurged.FullName);
                    }
                }
                else
                {
                    docSolve.Save();
                }
            }
            catch (Exception exp)
            {
                ProjectData.SetProjectError(exp);
                Exception e = exp;
                ExtApp.thisApp.sl.GarbeRenFailureMessages.Add(new FailureMessage(e.StackTrace, "An error occurred while saving the solved model"));
                Logger.LogDebug("Failed to save document. Exception: " + e.Message);
                Logger.LogWarning(e);
                ProjectData.ClearProjectError();
            }
        }

        /// <summary>
        /// This helper catches nothing, so an IFC or FBX export failure escapes to Execute and
        /// fails the job.
        /// </summary>
        private void ExportIfcAndFbxFiles(Document docSolve, FileInfo slvFile, bool exportFbx, bool exportIfc)
        {
            Logger.LogDebug($"{nameof(IdlingMasterSetSolveJobStrategy)}.{nameof(ExportIfcAndFbxFiles)}");
            if (exportFbx)
                SolveTools.ExportFBXViews(docSolve, new FileInfo(slvFile.FullName));
            if (exportIfc)
                SolveTools.ExportIFCViews(docSolve, new FileInfo(slvFile.FullName));
        }

        /// <summary>
        /// Runs after the copy step has used these files. The purged file is removed only when
        /// purge was on.
        /// </summary>
        private void DeleteTemporarySolvedFiles(bool purgeAfterSolve, FileInfo slvFileTmpPurged, FileInfo slvFileTmp)
        {
            Logger.LogDebug($"{nameof(IdlingMasterSetSolveJobStrategy)}.{nameof(DeleteTemporarySolvedFiles)}");
            if (purgeAfterSolve && slvFileTmpPurged.Exists)
                File.Delete(slvFileTmpPurged.FullName);
            if (slvFileTmp.Exists)
                File.Delete(slvFileTmp.FullName);
        }

        /// <summary>
        /// Queues the solved file for upload only when cloud saving is on. The mirror flag honours
        /// DontMirror, as the solve does. With a version limit, the file's cleanup folder id is
        /// recorded once. The list is non-null here because InitializeCloudModelSettings creates it
        /// whenever cloud saving is on.
        /// </summary>
        private void HandleCloudModelUpload(RevitProjectFile rpf, FileInfo slvRevitFile, FileInfo slvFile, List<ViewModel> ExportViews, OptSet ost)
        {
            Logger.LogDebug($"{nameof(IdlingMasterSetSolveJobStrategy)}.{nameof(HandleCloudModelUpload)}");
            if (saveAsCloudModel)
            {
                var cloudMirror = mirror;
                if (rpf.DontMirror) cloudMirror = false;

                var solvedFileInfo = new FileInfo(slvRevitFile.FullName);
                var sri = new SolveRevitItem(SolveRequest.SolveOptionSets, lspecfile, new FileInfo(slvFile.FullName), solvedFileInfo, cloudMirror, exportFbx, exportIfc);

                sri.ExportViews = ExportViews;
                sri.OptSet = ost;
                sri.ProjectFile = rpf;

                APSTools.CloudModelUploadList.Enqueue(sri);

                if (isVersionLimit)
                {
                    var id = SolveTools.GetCleanupFolderId(lspecfile, solvedFileInfo);
                    AddIfUnique(cleanUpFolderIds!, id);
                }
            }
        }

        /// <summary>
        /// Repoints top-level links that use relative paths to the solved copy in slvDir, but only
        /// when the link's file name matches a project file's name or solved name. The match
        /// ignores case by lowercasing both sides and also ignores any solved extension. Links that
        /// are nested, absolute or unmatched are left alone.
        /// </summary>
        private void UpdateRelativeRevitLinkPaths(IEnumerable<Element> cRevitLinks, IEnumerable<RevitProjectFile> allProjectFiles, string ostCode, DirectoryInfo slvDir)
        {
            Logger.LogDebug($"{nameof(IdlingMasterSetSolveJobStrategy)}.{nameof(UpdateRelativeRevitLinkPaths)}");
            foreach (RevitLinkType rlt in cRevitLinks)
            {
                if (!rlt.IsExternalFileReference() || rlt.IsNestedLink)
                    continue;

                var extFile = ((Element)rlt).GetExternalFileReference();
                if (extFile.PathType != PathType.Relative)
                    continue;

                var pathAbsolute = ModelPathUtils.ConvertModelPathToUserVisiblePath(extFile.GetAbsolutePath());
                var baseFileName = GetBaseFileNameWithoutSolvedExtension(pathAbsolute, GarbeRenDefaults.SolvedExtension);

                var matchingProjectFiles = allProjectFiles.Where(rpfTmp =>
                    string.Compare(rpfTmp.FileName.ToLower(), baseFileName.ToLower(), false) == 0 ||
                    string.Compare(rpfTmp.SolvedFileName.ToLower(), baseFileName.ToLower(), false) == 0);

                if (!matchingProjectFiles.Any())
                    continue;

                var pathNew = GetSolvedLinkFilePath(slvDir.FullName, ((Element)rlt).Name, ostCode);
                TryLoadRevitLink(rlt, pathNew);
            }
        }

        /// <summary>
        /// A failed reload, for example when the solved link file does not exist yet, is logged and
        /// the link is left as it was.
        /// </summary>
        private void TryLoadRevitLink(RevitLinkType rlt, string pathNew)
        {
            Logger.LogDebug($"{nameof(IdlingMasterSetSolveJobStrategy)}.{nameof(TryLoadRevitLink)}");
            Logger.LogTrace($"User visible path: {pathNew}");
            try
            {
                rlt.LoadFrom(ModelPathUtils.ConvertUserVisiblePathToModelPath(pathNew), null);
            }
            catch (Exception ex)
            {
                ProjectData.SetProjectError(ex);
                Exception exp = ex;
                Logger.LogWarning(exp);
                ProjectData.ClearProjectError();
            }
        }

        /// <summary>
        /// Drops the folder and extension, then cuts everything from the last occurrence of the
        /// solved extension. A name that does not end with that extension is returned unchanged.
        /// </summary>
        private string GetBaseFileNameWithoutSolvedExtension(string pathAbsolute, string solvedExtension)
        {
            Logger.LogDebug($"{nameof(IdlingMasterSetSolveJobStrategy)}.{nameof(GetBaseFileNameWithoutSolvedExtension)}");
            var baseFileName = Path.GetFileNameWithoutExtension(pathAbsolute);
            if (baseFileName.EndsWith(solvedExtension))
                baseFileName = baseFileName.Substring(0, baseFileName.LastIndexOf(solvedExtension));
            return baseFileName;
        }

        /// <summary>
        /// For example, link "Site.rvt" with mirror off and code "A1" becomes "Site-A1.rvt" in
        /// baseDir. If the name carries the solved extension before ".rvt", that extension is
        /// replaced by the suffix instead.
        /// </summary>
        private string GetSolvedLinkFilePath(string baseDir, string linkName, string ostCode)
        {
            Logger.LogDebug($"{nameof(IdlingMasterSetSolveJobStrategy)}.{nameof(GetSolvedLinkFilePath)}");
            var fileSuffix = "-" + GetMirrorSuffix() + ostCode;

            if (linkName.Contains(GarbeRenDefaults.SolvedExtension + ".rvt"))
            {
                return Path.Combine(baseDir, linkName.Replace(GarbeRenDefaults.SolvedExtension + ".rvt", fileSuffix + ".rvt"));
            }
            else
            {
                return Path.Combine(baseDir, linkName.Replace(".rvt", fileSuffix + ".rvt"));
            }
        }

        /// <summary>
        /// Non-workshared documents were saved to a temporary file, so after closing, that file is
        /// copied over the final name. The purged copy is used when purge was on and it exists;
        /// otherwise the plain temporary copy is used. Workshared documents were already saved to
        /// the final path.
        /// </summary>
        private void CopySolvedFileForNonWorkshared(bool isWorkshared, bool purgeAfterSolve, FileInfo slvFileTmpPurged, FileInfo slvFileTmp, FileInfo slvRevitFile)
        {
            Logger.LogDebug($"{nameof(IdlingMasterSetSolveJobStrategy)}.{nameof(CopySolvedFileForNonWorkshared)}");
            if (!isWorkshared)
            {
                if (purgeAfterSolve && File.Exists(slvFileTmpPurged.FullName))
                {
                    var fi = new FileInfo(slvFileTmpPurged.FullName);
                    if (fi.Exists)
                    {
                        fi.CopyTo(slvRevitFile.FullName, true);
                        FileTools.ClearReadOnlyAttribute(slvRevitFile.FullName);
                    }
                }
                else
                {
                    var fitmp = new FileInfo(slvFileTmp.FullName);
                    fitmp.CopyTo(slvRevitFile.FullName, true);
                    FileTools.ClearReadOnlyAttribute(slvRevitFile.FullName);
                }
            }
        }

        /// <summary>
        /// Each file is deleted inside its own try, so one locked file does not stop the rest from
        /// being removed.
        /// </summary>
        private void DeleteRevitProjectBackupFiles(DirectoryInfo directory, string filePattern)
        {
            Logger.LogDebug($"{nameof(IdlingMasterSetSolveJobStrategy)}.{nameof(DeleteRevitProjectBackupFiles)}");
            FileInfo[] fileArray = directory.GetFiles(filePattern);
            int lastIndex = (int)fileArray.Length - 1;
            for (int index = 0; index <= lastIndex; index = checked(index + 1))
            {
                FileInfo fileInfo = fileArray[index];
                try
                {
                    if (fileInfo.Exists)
                        fileInfo.Delete();
                }
                catch (Exception e)
                {
                    ProjectData.SetProjectError(e);
                    var exp = e;
                    Logger.LogWarning(exp);
                    ProjectData.ClearProjectError();
                }
            }
        }

        /// <summary>
        /// Linear, case-sensitive check. It keeps cleanUpFolderIds free of duplicates when several
        /// files share a folder.
        /// </summary>
        private void AddIfUnique(List<string> list, string value)
        {
            Logger.LogDebug($"{nameof(IdlingMasterSetSolveJobStrategy)}.{nameof(AddIfUnique)}");
            if (!list.Contains(value))
                list.Add(value);
        }

        private void EnsureGarbeRenFileExists()
        {
            Logger.LogDebug($"{nameof(IdlingMasterSetSolveJobStrategy)}.{nameof(EnsureGarbeRenFileExists)}");
            // Called right after lspecfile is set. The exception's message reaches FailJob through
            // Execute.
            if (!File.Exists(lspecfile))
                throw new FileNotFoundException("The lostpec.xml file included in the dispatch note was not found on the server. Please try again.", lspecfile);
        }

        private void InitializeCloudModelSettings()
        {
            Logger.LogDebug($"{nameof(IdlingMasterSetSolveJobStrategy)}.{nameof(InitializeCloudModelSettings)}");
            // When cloud saving is off, isVersionLimit is not read from the file and
            // cleanUpFolderIds is left as it was.
            if (!saveAsCloudModel)
                return;

            isVersionLimit = GetAutodeskDocsEnableVersionLimitSettings(lspecfile);
            cleanUpFolderIds = new List<string>();
        }

        /// <summary>
        /// Refreshes each file's status and defaults an empty SolvedFileName to FileName. Every
        /// output name depends on SolvedFileName.
        /// </summary>
        private void UpdateSolvedFileNames(List<RevitProjectFile> selProjectFiles, DirectoryInfo diProj)
        {
            Logger.LogDebug($"{nameof(IdlingMasterSetSolveJobStrategy)}.{nameof(UpdateSolvedFileNames)}");
            foreach (var rpf in selProjectFiles)
            {
                ProjectTools.UpdateRevitProjectFileStatus(rpf, diProj);
                if (string.IsNullOrEmpty(rpf.SolvedFileName))
                    rpf.SolvedFileName = rpf.FileName;
            }
        }

        /// <summary>
        /// Each source selection is appended as is. Its group code is added as a new selection only
        /// if no entry with that exact code is already present, so a group shared by several
        /// selections appears once.
        /// </summary>
        private void AddOptSelsWithGroups(IEnumerable<OptSel> sourceOptSels, List<OptSel> targetOptSels)
        {
            Logger.LogDebug($"{nameof(IdlingMasterSetSolveJobStrategy)}.{nameof(AddOptSelsWithGroups)}");
            foreach (var optionSelection in sourceOptSels)
            {
                targetOptSels.Add(optionSelection);

                if (!string.IsNullOrEmpty(optionSelection.OptGroup.Code))
                {
                    if (!targetOptSels.Any(osTmp => string.Compare(osTmp.Code, optionSelection.OptGroup.Code, false) == 0))
                    {
                        targetOptSels.Add(new OptSel(optionSelection.OptGroup.Code, optionSelection.OptGroup.Name, false));
                    }
                }
            }
        }

        /// <summary>
        /// The Revit output moves to a temporary folder only when cloud saving is on, a cloud file
        /// will be solved and a non-empty path comes back. Otherwise the caller's folder is kept.
        /// </summary>
        private void SetCloudProcessingDirectoryIfNeeded(bool hasCloudRPF, ref DirectoryInfo diRevitSolvedSets)
        {
            Logger.LogDebug($"{nameof(IdlingMasterSetSolveJobStrategy)}.{nameof(SetCloudProcessingDirectoryIfNeeded)}");
            if (hasCloudRPF && saveAsCloudModel)
            {
                var tempPath = SolveTools.GetSolvedPathInTemporaryFolderForCloudProcessing(saveAsCloudModel, GarbeRenDefaults.OptionSetsCategory);
                if (!string.IsNullOrEmpty(tempPath))
                    diRevitSolvedSets = new DirectoryInfo(tempPath);
            }
        }

        /// <summary>
        /// Only the host references and mappers are set here. All per-job state is filled in by
        /// Execute and InitializeSolveContext.
        /// </summary>
        public IdlingMasterSetSolveJobStrategy(UIApplication uiapp, Document doc)
        {
            cleanUpFolderIds = null;
            revitProjectFileMapper = new RevitProjectFileMapper();
            viewModelMapper = new ViewModelMapper();
            this.uiapp = uiapp;
            this.doc = doc;
        }
    }
}
