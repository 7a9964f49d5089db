/*
 * Runs one dispatched master-set solve job inside Revit. Execute reads job flags from the
 * DispatchNote, builds a SolveContext from the GarbeRen XML and the dispatch note store, prepares
 * the output directories, then handles each selected project file in turn. For each file,
 * HandleRevitProjectFile copies the source model to a temporary .rvt, opens it, repoints relative
 * links to solved files, and calls PerformSolveAndExportOperations, which solves, mirrors,
 * exports, purges and saves in a fixed order. Job-wide flags live in fields: Execute sets the
 * export and cloud flags and InitializeSolveContext sets mirror and execRoutines, so both must run
 * before any per-file work reads them. An exception that reaches Execute fails the job, while most
 * per-step errors are caught and logged so the later steps still run.
 */
using System;
using System.Collections.Generic;
using Autodesk.Revit.UI;
using Autodesk.Revit.DB;
using System.Linq;
using GarbeRen.Common;
using System.Threading.Tasks;
using System.IO;
using GarbeRen.Common.Models;
using GarbeRen.Revit.Models;
using GarbeRen.Revit.AutoDesk_Platform_Services;
using GarbeRen.DataIsolation.Interfaces;
using GarbeRen.DataIsolation.DTOs;
using GarbeRen.DataIsolation.DAOs;
using FailureMessage = GarbeRen.Common.Models.FailureMessage;

namespace GarbeRen.Revit
{
    // IdlingMasterSetSolveJobStrategy.cs

    public class IdlingMasterSetSolveJobStrategy : IIdlingSolveJobStrategy
    {
        /// <summary>
        /// Revit application handle used to open, activate and close the solved documents.
        /// </summary>
        private readonly UIApplication uiapp;
        /// <summary>
        /// Host document that stays open; its IsModelInCloud flag decides how solve copies are
        /// opened, and it is passed along when a solved document is closed.
        /// </summary>
        private readonly Document doc;
        /// <summary>
        /// Project settings loaded in InitializeSolveContext; only the X-Ray collection reads them.
        /// </summary>
        private ProjectSettings ps;
        /// <summary>
        /// Full path of the GarbeRen spec file named in the dispatch note, set at the start of
        /// InitializeSolveContext and passed to nearly every XML and solve helper afterwards.
        /// </summary>
        private string? lspecfile;
        /// <summary>
        /// Autodesk Docs folder IDs to clean up after upload; created only by
        /// InitializeCloudModelSettings when saving to the cloud, and otherwise left null.
        /// </summary>
        private List<string>? cleanUpFolderIds;
        /// <summary>
        /// True only when a token is present and the dispatch note asks for cloud models; it
        /// decides temporary output folders, the cloud save branch and the upload queueing.
        /// </summary>
        private bool saveAsCloudModel;
        private bool isVersionLimit;
        private bool exportXray;
        private bool exportIfc;
        private bool exportFbx;
        /// <summary>
        /// Job-wide mirror switch from the dispatch note; each project file can still turn it off
        /// through DontMirror.
        /// </summary>
        private bool mirror;
        private bool execRoutines;
        /// <summary>
        /// Mappers that turn DTOs read from the dispatch note store into the domain models used by
        /// the solve.
        /// </summary>
        private readonly IMapper<RevitProjectFile, RevitProjectFileDto> revitProjectFileMapper;
        private readonly IMapper<GarbeRen.Revit.Models.ViewModel, ViewModelDto> viewModelMapper;

        /// <summary>
        /// Loads everything the job needs and returns it as one SolveContext. It also sets
        /// lspecfile, ps, mirror and execRoutines as side effects, so it must run before any
        /// per-file method. A missing spec file or option set throws, and Execute turns that into a
        /// failed job.
        /// </summary>
        public SolveContext InitializeSolveContext(DispatchNote dn)
        {
            Logger.LogDebug($"{nameof(IdlingMasterSetSolveJobStrategy)}.{nameof(InitializeSolveContext)}");
            lspecfile = dn.GarbeRenFile!.FullName;
            // The XML data access is initialized with the path before the existence check below,
            // so that check reports a missing file as a FileNotFoundException carrying the path.
            GarbeRenXml.garbeRenXmlStateService.InitializeGarbeRenXmlDataAccess(lspecfile!);

            // 1. Ensure GarbeRen file exists
            EnsureGarbeRenFileExists();

            // 2. Configure project settings
            ps = GarbeRenXml.GetProjectSettings(lspecfile);
            mirror = dn.MirrorPlan;
            execRoutines = dn.ExecuteRoutines;

            // 3. Locate the optset
            OptSet? ost;
            // QC master-set jobs look up the option set in the QC store and all other jobs in the
            // regular store; both searches key on the job name with an empty second value.
            if (dn.JobType == JobType.QcMasterSet)
                ost = GarbeRenXml.GetQcOptionSetItem(lspecfile!, new QcOptionSetItem(dn.JobName!, ""));
            else
                ost = GarbeRenXml.GetOptSet(lspecfile!, new OptSet(dn.JobName!, ""));
            if (ost is null)
                throw new InvalidOperationException(
                    $"Option set '{dn.JobName}' not found in the {(dn.JobType == JobType.QcMasterSet ? "<QcOptSets>" : "<OptSets>")} store.");
            // Marks the chosen option set as selected on the object that goes into the context.
            ost.IsSelected = true;

            // 4. Gather projects & view models
            var pfs = GarbeRenXml.GetRevitProjectFiles(lspecfile!);
            var selProjectFiles = new List<RevitProjectFile>();
            var exportViews = new List<GarbeRen.Revit.Models.ViewModel>();

            // The selected project files and export views come from the dispatch note file itself,
            // not from the spec file; only AllProjectFiles (pfs) is read from the spec.
            var dao = DispatchNoteDaoFactory.Create(dn.DispatchNoteFile!.FullName);
            var selProjectFilesDto = dao.GetSelProjectFiles();
            selProjectFilesDto.ForEach(dto =>
            {
                RevitProjectFile rpf = revitProjectFileMapper.MapToDomain(dto);
                selProjectFiles.Add(rpf);
            });

            // Export views are built for the chosen option set's code.
            var exportViewsDto = dao.BuildExportViews(ost.Code);
            exportViewsDto.ForEach(dto =>
            {
                GarbeRen.Revit.Models.ViewModel vwModel = viewModelMapper.MapToDomain(dto);
                exportViews.Add(vwModel);
            });

            var diProj = GarbeRenDefaults.GetProjectDir(lspecfile);
            // Refreshes each selected file's status against the project directory and makes sure
            // SolvedFileName is filled, since it is used both for output file names and for
            // matching links later.
            UpdateSolvedFileNames(selProjectFiles, diProj!);

            // A single solve-item list and handler are shared by every project file in the job;
            // the handler fills the list by reference as each document is processed.
            var solveItemsList = new List<SolveItems>();
            var handler = new SolveHandler();
            // Shared save options: existing solved files are overwritten, and workshared models
            // are saved as central models.
            var sao = new SaveAsOptions { OverwriteExistingFile = true };
            var xxx = new WorksharingSaveAsOptions { SaveAsCentral = true };
            sao.SetWorksharingOptions(xxx);

            // 5. Set the OptSel list
            List<OptSel> optSels = GarbeRenXml.GetDefaultOptSetOptSels(lspecfile!);
            AddOptSelsWithGroups(ost.OptSels.ToList(), optSels);
            // ALWAYS is added unconditionally and MIRROR only for mirrored jobs, so rules can test
            // those codes like any other selection.
            optSels.Add(new OptSel("ALWAYS", "", false));
            if (mirror)
                optSels.Add(new OptSel("MIRROR", "", false));

            return new SolveContext
            {
                Ost = ost,
                AllProjectFiles = pfs,
                SelProjectFiles = selProjectFiles,
                ExportViews = exportViews,
                DiProj = diProj!,
                SolveItemsList = solveItemsList,
                Handler = handler,
                Sao = sao,
                OptSels = optSels
            };
        }

        /// <summary>
        /// Builds the output folders as "&lt;base&gt;\&lt;mirror prefix&gt;&lt;option set
        /// code&gt;", for example "...\M-A1" for a mirrored set A1 or "...\A1" otherwise, and
        /// creates any that are missing. Both folders come back through ref parameters; when no
        /// cloud temporary path replaces the Revit base directory, the two point to the same
        /// folder.
        /// </summary>
        public void EnsureSolvedDirectoriesExist(DirectoryInfo diSolvedSets,
                                                 DirectoryInfo diRevitSolvedSets,
                                                 string ostCode,
                                                 ref DirectoryInfo? slvDir,
                                                 ref DirectoryInfo? slvRevitDir)
        {
            Logger.LogDebug($"{nameof(IdlingMasterSetSolveJobStrategy)}.{nameof(EnsureSolvedDirectoriesExist)}");
            string mirrorSuffix = @"\" + GetMirrorSuffix();
            slvDir       = new DirectoryInfo(diSolvedSets.FullName + mirrorSuffix + ostCode);
            slvRevitDir  = new DirectoryInfo(diRevitSolvedSets.FullName + mirrorSuffix + ostCode);

            if (!slvDir.Exists)
                slvDir.Create();
            if (!slvRevitDir.Exists)
                slvRevitDir.Create();
        }

        /// <summary>
        /// The prefix is "M-" for mirrored jobs and empty otherwise. Folder names, solved file
        /// names and link paths all use it, so a solved link only resolves when all three agree.
        /// </summary>
        private string GetMirrorSuffix()
        {
            Logger.LogDebug($"{nameof(IdlingMasterSetSolveJobStrategy)}.{nameof(GetMirrorSuffix)}");
            if (mirror)
                return "M-";

            return "";
        }

        /// <summary>
        /// Final save for workshared or cloud output to slvRevitFile. Workshared documents are
        /// saved through a model path with the shared options, which save them as central.
        /// Non-workshared cloud documents get a plain local SaveAs. Any other document is left as
        /// it is here and is copied into place after closing.
        /// </summary>
        private void SaveSolvedFileForWorksharedOrCloud(
            Document docSolve,
            FileInfo slvRevitFile,
            SaveAsOptions sao)
        {
            Logger.LogDebug($"{nameof(IdlingMasterSetSolveJobStrategy)}.{nameof(SaveSolvedFileForWorksharedOrCloud)}");
            // Only handle the “docSolve.IsWorkshared || saveAsCloudModel” branch here.
            if (docSolve.IsWorkshared || saveAsCloudModel)
            {
                try
                {
                    if (docSolve.IsWorkshared)
                        docSolve.SaveAs(ModelPathUtils.ConvertUserVisiblePathToModelPath(slvRevitFile.FullName), sao);
                    else
                    {
                        // if saveAsCloudModel, we need to write out a *local* copy 
                        docSolve.SaveAs(slvRevitFile.FullName);
                    }
                }
                catch (Exception ex)
                {
                    ExtApp.thisApp.sl!.GarbeRenFailureMessages.Add(new FailureMessage(ex.StackTrace!, "An error occurred while saving the solved model"));
                    Logger.LogDebug($"Failed to save document. Exception: {ex.Message}");
                    Logger.LogWarning(ex);
                }
            }
        }

        /// <summary>
        /// Writes the solved project's settings XML next to the solved file; a failure is only
        /// logged and does not reach the solve log.
        /// </summary>
        private void SaveSolvedProjectXml(FileInfo slvFile, RevitProjectFile rpf)
        {
            Logger.LogDebug($"{nameof(IdlingMasterSetSolveJobStrategy)}.{nameof(SaveSolvedProjectXml)}");
            try
            {
                SolveOptionSetsService.SaveSolvedProjectXml(slvFile, rpf);
            }
            catch (Exception ex)
            {
                Logger.LogWarning(ex);
            }
        }

        /// <summary>
        /// Deletes whatever PurgeTools reports as purgeable, only when the project's
        /// purge-after-solve setting is on and at least one element was found.
        /// </summary>
        private void PurgeUnusedElementsIfNeeded(
            Document docSolve,
            bool PurgeAfterSolve)
        {
            try
            {
                if (PurgeAfterSolve)
                {
                    ICollection<ElementId>? toBeRemovedIds = null;
                    // GetPurgeableElements fills the collection through the ref argument; its bool
                    // result and a non-empty collection are both needed before anything is
                    // deleted.
                    if (PurgeTools.GetPurgeableElements(docSolve, ref toBeRemovedIds) &&
                        toBeRemovedIds.Count > 0)
                    {
                        // Revit only allows deletions inside an open transaction; if Delete
                        // throws, disposing the started transaction without Commit rolls it back,
                        // and the exception is logged below.
                        using (Transaction t = new Transaction(docSolve, "Purge Unused"))
                        {
                            t.Start();
                            docSolve.Delete(toBeRemovedIds);
                            t.Commit();
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                Logger.LogWarning(ex);
            }
        }

        /// <summary>
        /// X-Ray data is collected only when the job asked for it and X-Ray is installed, and only
        /// for option sets flagged ForMaterials. The output folder is created on demand even when
        /// no file is written to it.
        /// </summary>
        private void ExportXrayDataIfNeeded(
            Document docSolve,
            FileInfo slvFile,
            DirectoryInfo diSolvedSetsXray,
            OptSet? ost,
            RevitProjectFile rpf)
        {
            Logger.LogDebug($"{nameof(IdlingMasterSetSolveJobStrategy)}.{nameof(ExportXrayDataIfNeeded)}");
            try
            {
                if (exportXray &&
                    SettingTools.IsXrayInstalled())
                {
                    if (!diSolvedSetsXray.Exists)
                        diSolvedSetsXray.Create();

                    if (ost != null && ost.ForMaterials)
                    {
                        // The file name depends on the folder, option set, project file, solved
                        // document and the job-wide mirror flag.
                        string xrayFile = SolveHandler.GenerateXrayExportFileName(
                            diSolvedSetsXray, ost, rpf, docSolve, mirror
                        );
                        SolveTools.XrayCollect(docSolve, xrayFile, ost, ps);
                    }
                }
            }
            catch (Exception ex)
            {
                ExtApp.thisApp.sl!.GarbeRenFailureMessages.Add(new FailureMessage(ex.StackTrace!, "Error exporting Pipeline Connect : " + ex.Message));
                Logger.LogWarning(ex);
            }
        }

        /// <summary>
        /// Publishes a QC PDF using the sheet set and PDF settings stored in the solved document.
        /// It returns at once when exports are skipped (cloud files) or PDF export is off; Execute
        /// passes exportPdf as false, so on that path nothing is published.
        /// </summary>
        private void ExportQcPdfIfNeeded(
            Document docSolve,
            OptSet ost,
            List<OptSel> optSels,
            RevitProjectFile rpf,
            FileInfo slvFile,
            bool skipExportFile,
            bool exportPdf)
        {
            Logger.LogDebug($"{nameof(IdlingMasterSetSolveJobStrategy)}.{nameof(ExportQcPdfIfNeeded)}");
            if (skipExportFile || !exportPdf)
                return;

            try
            {
                var pdfSetting = SettingTools.GetQcPdfExportSetting(docSolve);
                // With no configured setting the export is skipped with a warning; the solve-log
                // message is added only when a solve log currently exists.
                if (pdfSetting is null)
                {
                    string message = "QC PDF export requested but no QC PDF export setting is configured (Settings > QC Option Sets). Skipping PDF export.";
                    Logger.LogWarning(message);

                    if (ExtApp.thisApp.sl != null)
                        ExtApp.thisApp.sl.GarbeRenFailureMessages.Add(new FailureMessage("", message));

                    return;
                }

                // Item1 of the setting is the view sheet set and Item2 the PDF export settings
                // element; both are handed over as an override for the publish call.
                var pdfOverride = new QcPdfExportOverride
                {
                    ViewSheetSetId = pdfSetting.Item1,
                    ExportPDFSettingsId = pdfSetting.Item2
                };

                // Output goes into the solved file's directory; the boolean and null arguments are
                // passed positionally and keep the publish call limited to the override-driven
                // PDF.
                SolveTools.PublishFormat_DWF_DWFx_PDF(
                    slvFile.DirectoryName, ost.Code, optSels, docSolve, docSolve, rpf,
                    false, false, true, false, null, false, null, pdfOverride);
            }
            catch (Exception ex)
            {
                Logger.LogWarning(ex);
            }
        }

        /// <summary>
        /// Saves the solved document before the final save. With purge on, a workshared model is
        /// saved through a model path with the shared options and any other model is saved to the
        /// "(Tmp-Purged)" file. With purge off, Save writes the document back to the file it was
        /// opened from. The nested ifs pair as: purge then workshared or not, otherwise Save.
        /// </summary>
        private void SaveSolvedDocumentWithPurgeHandling(
            Document docSolve,
            FileInfo slvFileTmpPurged,
            SaveAsOptions sao,
            bool PurgeAfterSolve)
        {
            Logger.LogDebug($"{nameof(IdlingMasterSetSolveJobStrategy)}.{nameof(SaveSolvedDocumentWithPurgeHandling)}");
            try
            {
                if (PurgeAfterSolve)
                    if (docSolve.IsWorkshared)
                        docSolve.SaveAs(ModelPathUtils.ConvertUserVisiblePathToModelPath(slvFileTmpPurged.FullName), sao);
                    else
                        // if saveAsCloudModel, we need to write out a *local* copy 
                        docSolve.SaveAs(slvFileTmpPurged.FullName);
                else
                    docSolve.Save();
                        
            }
            catch (Exception ex)
            {
                ExtApp.thisApp.sl!.GarbeRenFailureMessages.Add(new FailureMessage(ex.StackTrace!, "An error occurred while saving the solved model"));
                Logger.LogDebug($"Failed to save document. Exception: {ex.Message}");
                Logger.LogWarning(ex);
            }
        }

        /// <summary>
        /// Writes FBX and IFC views based on the solved file path, each only when its flag is set.
        /// Nothing is caught here, so an export error propagates up to Execute and fails the whole
        /// job.
        /// </summary>
        private void ExportIfcAndFbxFiles(
            Document docSolve,
            FileInfo slvFile,
            bool exportFbx,
            bool exportIfc)
        {
            Logger.LogDebug($"{nameof(IdlingMasterSetSolveJobStrategy)}.{nameof(ExportIfcAndFbxFiles)}");
            if (exportFbx)
                SolveTools.ExportFBXViews(docSolve, new FileInfo(slvFile.FullName));
            if (exportIfc)
                SolveTools.ExportIFCViews(docSolve, new FileInfo(slvFile.FullName));
        }

        /// <summary>
        /// Removes the "(Tmp)" copy and, when purging, the "(Tmp-Purged)" copy after the final file
        /// has been copied into place.
        /// </summary>
        private void DeleteTemporarySolvedFiles(
            bool purgeAfterSolve,
            FileInfo slvFileTmpPurged,
            FileInfo slvFileTmp)
        {
            Logger.LogDebug($"{nameof(IdlingMasterSetSolveJobStrategy)}.{nameof(DeleteTemporarySolvedFiles)}");
            if (purgeAfterSolve && slvFileTmpPurged.Exists)
                File.Delete(slvFileTmpPurged.FullName);

            if (slvFileTmp.Exists)
                File.Delete(slvFileTmp.FullName);
        }

        /// <summary>
        /// Queues a SolveRevitItem for upload instead of uploading it here; this runs for every
        /// solved file while saveAsCloudModel is on, not only for files marked IsCloudModel.
        /// </summary>
        private void HandleCloudModelUpload(
            RevitProjectFile rpf,
            FileInfo slvRevitFile,
            FileInfo slvFile,
            List<GarbeRen.Revit.Models.ViewModel> ExportViews,
            OptSet? ost)
        {
            Logger.LogDebug($"{nameof(IdlingMasterSetSolveJobStrategy)}.{nameof(HandleCloudModelUpload)}");
            if (saveAsCloudModel)
            {
                // The queued item carries the same per-file mirror decision as the solve: a
                // project file with DontMirror is never marked mirrored, even in a mirrored job.
                bool pfmirror = mirror;
                if (rpf.DontMirror)
                    pfmirror = false;

                var fi = new FileInfo(slvRevitFile.FullName);
                var srm = new SolveRevitItem(
                    SolveRequest.SolveOptionSets,
                    lspecfile!,
                    new FileInfo(slvFile.FullName),
                    fi,
                    pfmirror,
                    exportFbx,
                    exportIfc
                );
                srm.ExportViews = ExportViews;
                srm.OptSet = ost;
                srm.ProjectFile = rpf;
                APSTools.CloudModelUploadList.Enqueue(srm);

                // With a version limit enabled, the file's cleanup folder is collected once;
                // Execute later passes the collected list to PerformVersionLimitCleanup.
                if (isVersionLimit)
                {
                    string folderId = SolveTools.GetCleanupFolderId(lspecfile!, fi);
                    AddIfUnique(cleanUpFolderIds!, folderId);
                }
            }
        }

        /// <summary>
        /// Points relative links in the solved document at their solved counterparts in slvDir.
        /// Only top-level links to external files with relative paths are touched, and only when
        /// the link's base name matches some project file's FileName or SolvedFileName, compared in
        /// lower case. Absolute-path and nested links keep their targets.
        /// </summary>
        private void UpdateRelativeRevitLinkPaths(
            IEnumerable<Element> cRevitLinks,
            IEnumerable<RevitProjectFile> allProjectFiles,
            string ostCode,
            DirectoryInfo slvDir
        )
        {
            Logger.LogDebug($"{nameof(IdlingMasterSetSolveJobStrategy)}.{nameof(UpdateRelativeRevitLinkPaths)}");
            foreach (Element element in cRevitLinks)
            {
                RevitLinkType rlt = (RevitLinkType)element;
                if (!rlt.IsExternalFileReference() || rlt.IsNestedLink)
                    continue;

                ExternalFileReference externalFileReference = rlt.GetExternalFileReference();
                if (externalFileReference.PathType != PathType.Relative)
                    continue;

                string pathAbsolute = ModelPathUtils.ConvertModelPathToUserVisiblePath(externalFileReference.GetAbsolutePath());
                // Strips the solved extension so a link to an earlier solved output still matches
                // its project file; for example, were SolvedExtension "_S", a link to
                // "House_S.rvt" compares as "House".
                string baseFileName = GetBaseFileNameWithoutSolvedExtension(pathAbsolute, GarbeRenDefaults.SolvedExtension!);

                var matchingRvt = allProjectFiles
                    .Where(rpfTmp =>
                        string.Compare(rpfTmp.FileName.ToLower(), baseFileName.ToLower()) == 0
                        || string.Compare(rpfTmp.SolvedFileName!.ToLower(), baseFileName.ToLower()) == 0
                    );

                if (!matchingRvt.Any())
                    continue;

                // The new path is built from the link type's own name, not from the matched
                // project file's names.
                string pathNew = GetSolvedLinkFilePath(slvDir.FullName, rlt.Name, ostCode);
                TryLoadRevitLink(rlt, pathNew);
            }
        }

        /// <summary>
        /// Reloads the link from the new path; a failed load (for example when that solved file
        /// does not exist yet) is logged and the link keeps its previous target.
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
                Logger.LogWarning(ex);
            }
        }

        /// <summary>
        /// Removes the text from the last occurrence of solvedExtension onward, and only when the
        /// name ends with it; otherwise the name is returned without its file extension only.
        /// </summary>
        private string GetBaseFileNameWithoutSolvedExtension(string pathAbsolute, string solvedExtension)
        {
            Logger.LogDebug($"{nameof(IdlingMasterSetSolveJobStrategy)}.{nameof(GetBaseFileNameWithoutSolvedExtension)}");
            string baseFileName = Path.GetFileNameWithoutExtension(pathAbsolute);
            if (baseFileName.EndsWith(solvedExtension))
                baseFileName = baseFileName.Substring(0, baseFileName.LastIndexOf(solvedExtension));

            return baseFileName;
        }

        /// <summary>
        /// Builds the link's solved file name in baseDir by inserting "-&lt;mirror
        /// prefix&gt;&lt;code&gt;" before ".rvt". For example, with code A1 in a mirrored job,
        /// "Site.rvt" becomes "Site-M-A1.rvt". A name already ending in the solved extension has
        /// that extension replaced, so it does not stay in the result.
        /// </summary>
        private string GetSolvedLinkFilePath(string baseDir, string linkName, string ostCode)
        {
            Logger.LogDebug($"{nameof(IdlingMasterSetSolveJobStrategy)}.{nameof(GetSolvedLinkFilePath)}");
            string ending = @"-" + GetMirrorSuffix() + ostCode;
            if (linkName.Contains(GarbeRenDefaults.SolvedExtension + ".rvt"))
                return Path.Combine(baseDir, linkName.Replace(GarbeRenDefaults.SolvedExtension! + ".rvt", ending + ".rvt"));
            else
                return Path.Combine(baseDir, linkName.Replace(".rvt", ending + ".rvt"));
        }

        /// <summary>
        /// Puts the saved copy of a non-workshared model at the final path: the purged temporary
        /// copy when purging produced it, otherwise the plain temporary copy. Workshared models
        /// were already saved to the final path by SaveAs, so nothing is copied for them. The
        /// read-only attribute is cleared so later runs can overwrite the file.
        /// </summary>
        private void CopySolvedFileForNonWorkshared(
            bool isWorkshared,
            bool purgeAfterSolve,
            FileInfo slvFileTmpPurged,
            FileInfo slvFileTmp,
            FileInfo slvRevitFile)
        {
            Logger.LogDebug($"{nameof(IdlingMasterSetSolveJobStrategy)}.{nameof(CopySolvedFileForNonWorkshared)}");
            if (!isWorkshared)
                if (purgeAfterSolve && File.Exists((slvFileTmpPurged.FullName)))
                {
                    var slvFileTmpPurgedTmp = new FileInfo(slvFileTmpPurged.FullName);
                    if (slvFileTmpPurgedTmp.Exists)
                    {
                        slvFileTmpPurgedTmp.CopyTo(slvRevitFile.FullName, overwrite: true);
                        FileTools.ClearReadOnlyAttribute(slvRevitFile.FullName);
                    }
                }
                else
                {
                    var fi = new FileInfo(slvFileTmp.FullName);
                    fi.CopyTo(slvRevitFile.FullName, overwrite: true);
                    FileTools.ClearReadOnlyAttribute(slvRevitFile.FullName);
                }
        }

        /// <summary>
        /// Deletes every file in the directory that matches the wildcard pattern; each deletion has
        /// its own try/catch, so one locked file does not keep the others from being removed.
        /// </summary>
        private void DeleteRevitProjectBackupFiles(DirectoryInfo directory, string filePattern)
        {
            Logger.LogDebug($"{nameof(IdlingMasterSetSolveJobStrategy)}.{nameof(DeleteRevitProjectBackupFiles)}");
            FileInfo[] backupFiles = directory.GetFiles(filePattern);
            for (int i = 0; i <= backupFiles.Length - 1; i++)
            {
                FileInfo fi = backupFiles[i];
                try
                {
                    if (fi.Exists)
                        fi.Delete();
                }
                catch (Exception ex)
                {
                    Logger.LogWarning(ex);
                }
            }
        }

        /// <summary>
        /// Linear Contains check keeps each folder ID in the list once, so cleanup runs once per
        /// folder.
        /// </summary>
        private void AddIfUnique(List<string> list, string value)
        {
            Logger.LogDebug($"{nameof(IdlingMasterSetSolveJobStrategy)}.{nameof(AddIfUnique)}");
            if (!list.Contains(value))
                list.Add(value);
        }

        /// <summary>
        /// Throws with the spec path when the file named in the dispatch note is not on disk;
        /// Execute reports the message when it fails the job.
        /// </summary>
        private void EnsureGarbeRenFileExists()
        {
            Logger.LogDebug($"{nameof(IdlingMasterSetSolveJobStrategy)}.{nameof(EnsureGarbeRenFileExists)}");
            if (!File.Exists(lspecfile))
                throw new FileNotFoundException(
                    "The lostpec.xml file included in the dispatch note was not found on the server. Please try again.",
                    lspecfile
                );
        }

        /// <summary>
        /// Reads the version-limit setting and creates the cleanup list only for cloud jobs; it
        /// relies on saveAsCloudModel and lspecfile being set first.
        /// </summary>
        private void InitializeCloudModelSettings()
        {
            Logger.LogDebug($"{nameof(IdlingMasterSetSolveJobStrategy)}.{nameof(InitializeCloudModelSettings)}");
            if (!saveAsCloudModel)
                return;

            isVersionLimit = GarbeRenXml.GetAutodeskDocsEnableVersionLimitSettings(lspecfile!);
            cleanUpFolderIds = new List<string>();
        }

        /// <summary>
        /// After the status update, an empty SolvedFileName falls back to FileName, so output names
        /// and link matching always have a base name to work with.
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
        /// Appends each selection and, right after it, its option group as an extra entry when the
        /// group has a code not yet present anywhere in the target list. For example, selections X1
        /// and X2 in group G give X1, G, X2, with G added only once.
        /// </summary>
        private void AddOptSelsWithGroups(
            IEnumerable<OptSel> sourceOptSels,
            List<OptSel> targetOptSels)
        {
            Logger.LogDebug($"{nameof(IdlingMasterSetSolveJobStrategy)}.{nameof(AddOptSelsWithGroups)}");
            foreach (var os in sourceOptSels)
            {
                targetOptSels.Add(os);
                // Add the option group if it is not already present
                if (!string.IsNullOrEmpty(os.OptGroup.Code) &&
                    !targetOptSels.Any(osTmp => osTmp.Code == os.OptGroup.Code))
                {
                    targetOptSels.Add(new OptSel(os.OptGroup.Code, os.OptGroup.Name, false));
                }
            }
        }

        /// <summary>
        /// When at least one selected cloud project file takes part and cloud saving is on, Revit
        /// outputs are redirected to a temporary processing folder; an empty or null path keeps the
        /// original folder.
        /// </summary>
        private void SetCloudProcessingDirectoryIfNeeded(bool hasCloudRPF, ref DirectoryInfo diRevitSolvedSets)
        {
            Logger.LogDebug($"{nameof(IdlingMasterSetSolveJobStrategy)}.{nameof(SetCloudProcessingDirectoryIfNeeded)}");
            if (hasCloudRPF && saveAsCloudModel)
            {
                string? temporaryPath = SolveTools.GetSolvedPathInTemporaryFolderForCloudProcessing(
                    saveAsCloudModel,
                    GarbeRenDefaults.OptionSetsCategory!);

                if (!string.IsNullOrEmpty(temporaryPath))
                    diRevitSolvedSets = new DirectoryInfo(temporaryPath);
            }
        }

        /// <summary>
        /// Builds the DTO mappers and stores the Revit handles; job flags stay unset until Execute
        /// runs.
        /// </summary>
        public IdlingMasterSetSolveJobStrategy(UIApplication uiapp, Document doc) 
        {
            cleanUpFolderIds = null;

            revitProjectFileMapper = new RevitProjectFileMapper();
            viewModelMapper = new ViewModelMapper();

            this.uiapp = uiapp;
            this.doc = doc;
        }

        /// <summary>
        /// Runs the whole job and reports its outcome through DispatchTools. CompleteJob is reached
        /// only when nothing throws; any exception marks the job failed with its message. Errors
        /// caught inside the per-file helpers leave the job completed, with the problems recorded
        /// in the solve logs.
        /// </summary>
        public async Task Execute(UIApplication app,
                                  DispatchNote dn,
                                  DirectoryInfo diDispatch)
        {
            Logger.LogDebug($"{nameof(IdlingMasterSetSolveJobStrategy)}.{nameof(Execute)}");
            try
            {
                // 1) Basic setup
                saveAsCloudModel = (TokenHandler.CurrentToken != null) && dn.CloudModel;
                exportXray       = dn.ExportXray;
                exportIfc        = dn.ExportIFC;
                exportFbx        = dn.ExportFBX;

                // 2) Initialize the “solve context” (loads GarbeRen XML, OptSet, ProjectFiles, etc.)
                SolveContext solveContext = InitializeSolveContext(dn);

                // 3) Initialize cloud model settings
                InitializeCloudModelSettings();
                // Solved DWG and related outputs go under the project directory's option-set
                // category folder; Revit files use the same folder unless the cloud step below
                // replaces it.
                var diSolvedSets = new DirectoryInfo(solveContext.DiProj.FullName + @"\" + GarbeRenDefaults.OptionSetsCategory);
                DirectoryInfo diRevitSolvedSets = diSolvedSets;
                // Uses the same rule test as HandleRevitProjectFile, so the temporary cloud folder
                // is chosen only if a cloud file will actually be solved.
                IEnumerable<RevitProjectFile> cloudProjFiles =
                    solveContext.SelProjectFiles
                                .Where(rpf => rpf.IsCloudModel && (string.IsNullOrEmpty(rpf.Rule) || OptionRule.SolveRule(solveContext.OptSels, rpf.Rule)))
                                .Select(rpf => rpf);

                SetCloudProcessingDirectoryIfNeeded(cloudProjFiles.Any(), ref diRevitSolvedSets);

                // 4) Prepare the X‐Ray folder and the solved directories
                var diSolvedSetsXray = new DirectoryInfo(solveContext.DiProj.FullName + @"\" + GarbeRenDefaults.OptionSetsXrayCategory);
                DirectoryInfo? slvDir = null;
                DirectoryInfo? slvRevitDir = null;
                EnsureSolvedDirectoriesExist(diSolvedSets, diRevitSolvedSets, solveContext.Ost.Code, ref slvDir, ref slvRevitDir);

                // 5) Loop through each selected project file
                foreach (var rpf in solveContext.SelProjectFiles)
                {
                    // Files are handled one after another, each awaited, because they share the
                    // handler, the solve-item list and the single active Revit UI.
                    await HandleRevitProjectFile(
                        rpf,
                        solveContext.Ost,
                        solveContext.AllProjectFiles,
                        solveContext.ExportViews,
                        solveContext.DiProj,
                        slvDir, slvRevitDir,
                        solveContext.SolveItemsList,
                        solveContext.Handler,
                        solveContext.OptSels,
                        solveContext.Sao,
                        diSolvedSetsXray,
                        false,
                        exportFbx,
                        exportIfc
                    );
                }

                if (saveAsCloudModel)
                {
                    // 6) Export any supplemental/solved CloudModel data
                    SolveTools.ExportSolvedCloudModel(lspecfile!, app, doc!, null, true);

                    // Non-Revit files are uploaded for this single option set, including X-Ray
                    // output only when it was both requested and possible.
                    bool exportPDFXray = exportXray && SettingTools.IsXrayInstalled();
                    SolveTools.UploadNonRevitFiles(app, lspecfile!, solveContext.DiProj, false, new List<OptSet> { solveContext.Ost }, exportPDFXray);

                    // 7) Version‐limit cleanup, if needed
                    SolveTools.PerformVersionLimitCleanup(lspecfile!, cleanUpFolderIds!);
                }

                // 8) Mark job complete
                DispatchTools.CompleteJob(dn, diDispatch);
            }
            catch (Exception ex)
            {
                // The job is failed with the top-level message only; the full exception goes to
                // the log.
                Exception lxex = ex;
                DispatchTools.FailJob(dn, diDispatch, lxex.Message);
                Logger.LogWarning(lxex);
            }
        }

        /// <summary>
        /// Solves and saves one project file. Files whose rule fails against optSels, or whose
        /// source file is missing, are skipped without a solve log. Otherwise a new solve log is
        /// created, the source is copied to a "(Tmp)" file next to the final Revit output, and that
        /// copy is opened, solved, closed, copied into place and cleaned up. A solve log is written
        /// on every path that created one.
        /// </summary>
        public async Task HandleRevitProjectFile(
           RevitProjectFile rpf,
           OptSet ost,
           IEnumerable<RevitProjectFile> AllProjectFiles,
           List<GarbeRen.Revit.Models.ViewModel> ExportViews,
           DirectoryInfo diProj,
           DirectoryInfo? slvDir,
           DirectoryInfo? slvRevitDir,
           List<SolveItems> _SolveItems,
           SolveHandler mHandler,
           List<OptSel> optSels,
           SaveAsOptions sao,
           DirectoryInfo? diSolvedSetsXray = null,
           bool exportPdf = false,
           bool exportFbx = false,
           bool exportIfc = false)
        {
            Logger.LogDebug($"{nameof(IdlingMasterSetSolveJobStrategy)}.{nameof(HandleRevitProjectFile)}");

            // check if an RPF is a cloud file
            bool isCloud = rpf.IsCloudModel && saveAsCloudModel;

            if (!string.IsNullOrEmpty(rpf.Rule) &&
                !OptionRule.SolveRule(optSels, rpf.Rule))
            {
                // skip if rule fails
            }
            else
            {
                // Cloud project files get their local cache path set before the source-path check
                // below.
                if (rpf.IsCloudModel)
                    ProjectTools.SetCloudModelLocalCacheFilepath(uiapp!, rpf, doc!);

                if (string.IsNullOrEmpty(rpf.SourceFilePath) || !File.Exists(rpf.SourceFilePath))
                {
                    // skip if not found
                }
                else
                {
                    // Create solve log
                    ExtApp.thisApp.sl = new SolveLog(SolveRequest.SolveOptionSets);

                    // Compute final .rvt name
                    var strMirror = $"-{GetMirrorSuffix()}";
                    // Final names follow "<SolvedFileName>-<mirror prefix><code>.rvt", for example
                    // "House-M-A1.rvt" mirrored or "House-A1.rvt" otherwise; slvFile lives in
                    // slvDir and slvRevitFile in slvRevitDir.
                    var slvFile = new FileInfo(
                        $@"{slvDir!.FullName}\{rpf.SolvedFileName}{strMirror}{ost.Code}.rvt");
                    var slvRevitFile = new FileInfo(
                        $@"{slvRevitDir!.FullName}\{rpf.SolvedFileName}{strMirror}{ost.Code}.rvt");

                    // temporary files
                    var slvFileTmp = new FileInfo(slvRevitFile.FullName.Replace(".rvt", "(Tmp).rvt"));
                    var slvFileTmpPurged = new FileInfo(slvRevitFile.FullName.Replace(".rvt", "(Tmp-Purged).rvt"));

                    if (string.IsNullOrEmpty(rpf.SourceFilePath))
                    {
                        ExtApp.thisApp.sl!.Failed = true;
                        ExtApp.thisApp.sl!.GarbeRenFailureMessages.Add(new FailureMessage(
                            "Unable to locate local Revit project file. Please try saving the project manually before solving. If this doesn't work, try re-adding it as a Project File.",
                            "Local Revit project file not found."));
                        SolveTools.WriteSolveLog(diProj, ost, rpf, slvRevitFile, optSels,
                            exportFbx, exportIfc, exportXray, mirror, execRoutines,
                            false, false, exportPdf);
                    }
                    else
                    {
                        // Copy file locally if needed
                        var docInformation = new FileInfo(rpf.SourceFilePath);

                        // Working on a copy leaves the source model untouched; overwriting
                        // replaces any leftover temporary copy from an earlier run.
                        docInformation.CopyTo(slvFileTmp.FullName, true);
                        FileTools.ClearReadOnlyAttribute(slvFileTmp.FullName);

                        // Open doc, detach if workshared
                        var docSolve = SolveTools.OpenAndDetachIfWorkshared(
                            uiapp!,
                            slvFileTmp.FullName,
                            doc!.IsModelInCloud
                        );

                        // skip if file is already done from earlier
                        if (mHandler.TryProcessProjectFile(null, docSolve, uiapp!, ref _SolveItems) is null)
                        {
                            SolveTools.WriteSolveLog(diProj, ost, rpf, slvRevitFile, optSels,
                                exportFbx, exportIfc, exportXray, mirror, execRoutines,
                                false, false, exportPdf);

                            ExtApp.thisApp.sl = null;
                            return;
                        }

                        // The entry for this document is found by an exact title match;
                        // FirstOrDefault yields null when there is none.
                        var docInfo = _SolveItems
                            .Where(x => string.Compare(x.DocumentName, docSolve.Title) == 0)
                            .FirstOrDefault();

                        var revitLinks = new FilteredElementCollector(docSolve)
                            .OfClass(typeof(RevitLinkType))
                            .ToList();
                        UpdateRelativeRevitLinkPaths(
                            revitLinks,
                            AllProjectFiles,
                            ost.Code,
                            slvDir
                        );

                        // Purge and the primary solve view are read from settings stored in the
                        // solved document itself. A missing view marks the log failed and skips
                        // the solve, but the document is still closed, copied into place and
                        // logged.
                        bool purgeAfterSolve = SettingTools.GetBoolProjectSetting(docSolve, SchemaProvider.PurgeAfterSolveSchema());
                        ElementId psvId = SettingTools.GetElemIdProjectSetting(docSolve, SchemaProvider.PrimarySolveViewSchema());
                        if (psvId == null || psvId == ElementId.InvalidElementId)
                        {
                            ExtApp.thisApp.sl!.Failed = true;
                            ExtApp.thisApp.sl!.GarbeRenFailureMessages.Add(new FailureMessage("", "Primary Solve View not found."));
                        }
                        else
                        {
                            // determine if we mirror
                            bool pfMirror = mirror;
                            if (rpf.DontMirror)
                                pfMirror = false;

                            // == SOLVE + EXPORT in one step ==
                            await PerformSolveAndExportOperations(
                                docSolve, psvId, rpf, ost, optSels, ExportViews,
                                pfMirror, isCloud, slvFile, diSolvedSetsXray!, sao,
                                purgeAfterSolve, slvFileTmpPurged, slvRevitFile,
                                docInfo!,
                                exportPdf,
                                exportFbx,
                                exportIfc
                            ); 
                        }

                        // check if the solved document is workshared before closing it
                        bool isWorkshared = docSolve.IsWorkshared;

                        // close
                        SolveTools.CloseCurrentDocument(uiapp!, doc!, docSolve, false);

                        // copy back local copies
                        CopySolvedFileForNonWorkshared(
                            isWorkshared, purgeAfterSolve, slvFileTmpPurged, slvFileTmp, slvRevitFile);
                        DeleteTemporarySolvedFiles(purgeAfterSolve, slvFileTmpPurged, slvFileTmp);

                        // Clean up RVT backups
                        DeleteRevitProjectBackupFiles(slvDir, slvFileTmp.Name.Replace(ost.Code + "(Tmp).rvt", ost.Code + "(Tmp).*.rvt"));
                        DeleteRevitProjectBackupFiles(slvDir, slvFile.Name.Replace(ost.Code + ".rvt", ost.Code + ".*.rvt"));

                        // Upload to cloud if needed
                        HandleCloudModelUpload(rpf, slvRevitFile, slvFile, ExportViews, ost);
                        SolveTools.WriteSolveLog(diProj, ost, rpf, slvRevitFile, optSels,
                            exportFbx, exportIfc, exportXray, mirror, execRoutines,
                            false, false, exportPdf);
                    }
                }
            }
        }

        /// <summary>
        /// Solves and exports one opened document in a fixed order: activate view, solve, mirror,
        /// post routines, DWG, QC PDF, purge, settings XML, X-Ray, IFC/FBX, then both saves.
        /// Purging comes after the DWG and PDF exports but before the X-Ray, IFC/FBX exports and
        /// the saves, so only those later steps see the purged model.
        /// </summary>
        private async Task PerformSolveAndExportOperations(
            Document docSolve,                 // target model to solve
            ElementId psvId,                   // primary solve view
            RevitProjectFile rpf,              // project file object
            OptSet ost,                        // chosen option set
            List<OptSel> OptSels,              // list of options
            List<GarbeRen.Revit.Models.ViewModel> ExportViews, // export views
            bool pfMirror,                     // pf-specific mirror flag
            bool skipExportFile,               // whether to skip the export file
            FileInfo slvFile,                  // path to the solved .rvt
            DirectoryInfo diSolvedSetsXray,    // x-ray folder
            SaveAsOptions sao,                 // Save‐as options
            bool PurgeAfterSolve,              // purge after solve?
            FileInfo slvFileTmpPurged,         // temporary file for the purged model
            FileInfo slvRevitFile,             // final .rvt
            SolveItems docInformation,         // doc info
            bool exportPdf,
            bool exportFbx,
            bool exportIfc)
        {
            Logger.LogDebug($"{nameof(IdlingMasterSetSolveJobStrategy)}.{nameof(PerformSolveAndExportOperations)}");
            // The primary solve view must be a View; making it active gives the solve and exports
            // their working view.
            uiapp!.ActiveUIDocument.ActiveView = (View)docSolve.GetElement(psvId);

            // Set global flags for solve runs
            ExtApp.thisApp.RollBackFailures = false;
            ExtApp.thisApp.IgnoreWarnings = true;
            SolveTools.SolveProject(docSolve, lspecfile!, OptSels, pfMirror, execRoutines, ost, rpf, ExportViews, false, false, null, FileTools.app, docInformation);

            // Mirroring runs only after the solve and before the post-solve routines, which
            // therefore act on the mirrored model.
            if (pfMirror)
                await SolveTools.Exec_MirrorProcess(docSolve, uiapp!, lspecfile!);

            // Run post-solve routines if requested
            if (execRoutines)
                SolveTools.Exec_SolveRoutinePhase_PostSolve_PostMirror(lspecfile!, docSolve, OptSels);

            // Cloud files skip the DWG export here, as passed in through skipExportFile.
            if (!skipExportFile)
                SolveTools.ExportDWG(lspecfile!, docSolve, pfMirror, ost, ExportViews, rpf, slvFile);

            ExtApp.thisApp.IgnoreWarnings = false;

            // Export Qc PDF if requested
            ExportQcPdfIfNeeded(docSolve, ost, OptSels, rpf, slvFile, skipExportFile, exportPdf);

            // Purge unused if needed
            PurgeUnusedElementsIfNeeded(docSolve, PurgeAfterSolve);

            // Save solved project settings to xml
            SaveSolvedProjectXml(slvFile, rpf);

            // X-Ray export
            ExportXrayDataIfNeeded(docSolve, slvFile, diSolvedSetsXray, ost, rpf);

            // Export IFC or FBX if needed
            ExportIfcAndFbxFiles(docSolve, slvFile, exportFbx, exportIfc);

            // Save the final .rvt
            SaveSolvedDocumentWithPurgeHandling(docSolve, slvFileTmpPurged, sao, PurgeAfterSolve);

            // Workshared or cloud specific final save
            SaveSolvedFileForWorksharedOrCloud(docSolve, slvRevitFile, sao);
        }
    }
}
