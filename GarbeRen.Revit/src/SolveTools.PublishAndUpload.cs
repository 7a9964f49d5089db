/*
 * Publishes solved Revit sheet sets to DWF, DWFx and PDF, writes solve history entries, and
 * uploads job folders to Autodesk Platform Services cloud folders and trims old items there.
 * PublishFormat_DWF_DWFx_PDF either hands the work to PublishQcPdf or loops over the lot job sheet
 * sets. Both paths report their PDF results through AddOutputFiles, which zips the PDFs when they
 * are not combined. The upload path starts at UploadItemInRootJobFolder_LotJobSolve and recurses
 * through UploadAllItems_LotJobSolve into UploadItemsInFolder, copying the local folder tree into
 * the cloud. Success and failure both run through the shared ExtApp.thisApp.sl SolveLog. On
 * failure, the upload and cleanup methods replace that log with a new failed entry and write it to
 * SolveHistory.xml beside the lspec file.
 */
using System;
using Autodesk.Revit.Attributes;
using Autodesk.Revit.UI;
using System.Collections.Generic;
using System.Linq;
using LSWinForms = System.Windows.Forms;
using Autodesk.Revit.DB;
using GarbeRen.Common.Models;
using System.IO;
using System.Diagnostics;
using Autodesk.Revit.DB.ExtensibleStorage;
using System.Security.Cryptography;
using System.CodeDom;
using GarbeRen.Revit.Models;
using Autodesk.Revit.Exceptions;
using GarbeRen.Common;
using System.Collections.ObjectModel;
using GarbeRen.Revit.AutoDesk_Platform_Services.Models;
using GarbeRen.Revit.AutoDesk_Platform_Services;
using Microsoft.VisualBasic.CompilerServices;
using System.IO.Compression;
using Duende.IdentityModel.Client;
using FailureMessage = GarbeRen.Common.Models.FailureMessage;

namespace GarbeRen.Revit
{
    public sealed partial class SolveTools
    {
        /// <summary>
        /// doc supplies the project setting that names the global PDF Export Setup, while docSolve
        /// is the document that is exported and in which that element id is looked up. outputFiles
        /// and emailAttachments are optional collectors that are only appended to when they are
        /// non-null.
        /// </summary>
        public static void PublishFormat_DWF_DWFx_PDF(string OutputLocation, string OutputName, List<OptSel> OptSels, Document doc, Document docSolve, RevitProjectFile rpf, bool PublishDWF, bool PublishDWFx, bool PublishPDF, bool isServer = false, List<string> emailAttachments = null, bool isSolveMultiFamily = false, List<string> outputFiles = null, GarbeRen.Revit.Models.QcPdfExportOverride qcExport = null)
        {
            Logger.LogDebug($"{nameof(SolveTools)}.{nameof(PublishFormat_DWF_DWFx_PDF)}");
            // QC export: publish the configured Views/Sheet Set with its PDF Export Setup,
            // independent of the DWF/DWFx/PDF format flags.
            if (qcExport is not null)
            {
                // The QC path ignores the format flags and the lot job sheet sets, and returns at
                // once so none of the regular exports run.
                PublishQcPdf(OutputLocation, OutputName, docSolve, rpf, qcExport, outputFiles);
                return;
            }
            ExportPDFSettings globalExportPDFSettings = null;
            ElementId epdfId = SettingTools.GetElemIdProjectSetting(doc, SchemaProvider.LotJobSheetSetSchema());
            Logger.LogTrace("Checking export PDF setting", new Dictionary<string, string> { { "epdfId is nothing", ((object)epdfId == null).ToString() }, { "epdfId Id", epdfId == null ? "Invalid Element Id" : epdfId.Value.ToString() } });
            if (epdfId != null && epdfId != ElementId.InvalidElementId)
            {
                // The id is resolved in docSolve with a direct cast, so a null element gives null
                // settings and the PDF step below falls back to the defaults.
                globalExportPDFSettings = (ExportPDFSettings)docSolve.GetElement(epdfId);
                Logger.LogTrace("Checking global Export PDF Settings", new Dictionary<string, string> { { "globalExportPDFSettings is nothing", ((object)globalExportPDFSettings == null).ToString() } });

            }
            string folder = string.Empty;
            // Multi-family solves leave folder empty, so files land straight in OutputLocation
            // (the path gets a trailing backslash). Other solves write into the SolvedCategory
            // subfolder.
            if (isSolveMultiFamily == false)
                folder = GarbeRen.Common.GarbeRenDefaults.SolvedCategory;

            // Each sheet set is exported on its own with its own file name, and sets with no views
            // are skipped.
            foreach (LotJobSheetSet ljss in SettingTools.GetLotJobSheetSets(docSolve))
            {
                Logger.LogTrace("Checking ViewSheetSet.Views", new Dictionary<string, string> { { "ljss.ViewSheetSet.Views.IsEmpty", ljss.ViewSheetSet.Views.IsEmpty.ToString() } });
                if (!ljss.ViewSheetSet.Views.IsEmpty)
                {
                    // An empty rule means the set is always exported. Otherwise the rule is
                    // checked against the selected options and the set is skipped when it fails;
                    // the rule is solved a second time only for the log line.
                    if (!string.IsNullOrEmpty(ljss.Rule))
                        if (!OptionRule.SolveRule(OptSels, ljss.Rule))
                        {
                            Logger.LogTrace("Checking Rule", new Dictionary<string, string> { { "ljss.Rule", ljss.Rule }, { "ljss.Rule is true", OptionRule.SolveRule(OptSels, ljss.Rule).ToString() } });
                            continue;
                        }
                    // For example, OutputName "Lot12", SolvedFileName "Plan A" and set name
                    // "Sheets" give "Lot12(Plan A - Sheets)". Every format uses this as its base
                    // name.
                    string ExportName = OutputName + @"(" + rpf.SolvedFileName + " - " + ljss.ViewSheetSet.Name + ")";
                    Logger.LogTrace("Checking ExportName", new Dictionary<string, string> { { "ExportName", ExportName } });
                    // All three format exports for this set run inside one transaction on
                    // docSolve.
                    using (Transaction trans_dwf = new Transaction(docSolve, "Export Lot Job Sheet Sets"))
                    {
                        trans_dwf.Start();
                        if (PublishDWF == true)
                        {
                            var dwfOptions = new DWFExportOptions();
                            // MergedViews puts every view of the set into a single DWF file
                            // instead of one file per view.
                            dwfOptions.MergedViews = true;
                            Logger.LogTrace("Publishing DWF", new Dictionary<string, string> { { "folder", OutputLocation + @"\" + folder }, { "name", ExportName + ".dwf" }, { "Views is not nothing", ((object)ljss.ViewSheetSet.Views != null).ToString() } });
                            FileTools.EnsureFolderExists(OutputLocation + @"\" + folder);
                            docSolve.Export(OutputLocation + @"\" + folder, ExportName + ".dwf", ljss.ViewSheetSet.Views, dwfOptions);
                            // outputFiles gets the Path.Combine form of the path and
                            // emailAttachments the concatenated form; both name the same file.
                            outputFiles?.Add(Path.Combine(OutputLocation + @"\" + folder, ExportName + ".dwf"));

                            // Attachments are only collected in server mode and only when a list
                            // was passed in.
                            if (isServer == true)
                                if (emailAttachments is not null)
                                {
                                    emailAttachments.Add(OutputLocation + @"\" + folder + @"\" + ExportName + ".dwf");
                                    Logger.LogTrace("Sending Email after publishing DWF", new Dictionary<string, string> { { "attachment", OutputLocation + @"\" + folder + @"\" + ExportName + ".dwf" } });
                                }

                        }
                        if (PublishDWFx == true)
                        {
                            var dwfxOptions = new DWFXExportOptions();
                            dwfxOptions.MergedViews = true;
                            Logger.LogTrace("Publishing DWFx", new Dictionary<string, string> { { "folder", OutputLocation + @"\" + folder }, { "name", ExportName + ".dwfx" }, { "Views is not nothing", ((object)ljss.ViewSheetSet.Views != null).ToString() } });
                            FileTools.EnsureFolderExists(OutputLocation + @"\" + folder);
                            docSolve.Export(OutputLocation + @"\" + folder, ExportName + ".dwfx", ljss.ViewSheetSet.Views, dwfxOptions);
                            outputFiles?.Add(Path.Combine(OutputLocation + @"\" + folder, ExportName + ".dwfx"));

                            if (isServer == true)
                                if (emailAttachments is not null)
                                {
                                    emailAttachments.Add(OutputLocation + @"\" + folder + @"\" + ExportName + ".dwfx");
                                    Logger.LogTrace("Sending Email after publishing DWF", new Dictionary<string, string> { { "attachment", OutputLocation + @"\" + folder + @"\" + ExportName + ".dwfx" } });
                                }

                        }
                        // Only the PDF step is wrapped in try/catch. A PDF failure is logged as a
                        // warning and the loop moves on to the next set, while a DWF or DWFx
                        // export error leaves the method.
                        if (PublishPDF == true)
                        {
                            try
                            {
                                var viewIds = new List<ElementId>();
                                // Indexing OrderedViewList from 0 to Views.Size - 1 keeps the
                                // sheet set's own order for the PDF pages.
                                for (int i = 0, loopTo = ljss.ViewSheetSet.Views.Size - 1; i <= loopTo; i++)
                                {
                                    View vw = ljss.ViewSheetSet.OrderedViewList[i];
                                    viewIds.Add(vw.Id);
                                }

                                // Precedence is: default options, then the global setup if one was
                                // found, then the sheet set's own setup. The last one that is
                                // non-null wins.
                                var viewSheetSettings = new PDFExportOptions();

                                // If there is a pdf export setting that was set in the lotjobsheetset, then use it, but use the global PDF Export Setting if there is none
                                if (globalExportPDFSettings is not null)
                                {
                                    viewSheetSettings = globalExportPDFSettings.GetOptions();
                                    Logger.LogTrace("Checking Export PDF Options after getting value from globalExportPDFSettings", new Dictionary<string, string> { { "peo is nothing", ((object)viewSheetSettings == null).ToString() } });
                                }

                                if (ljss.ExportPDFSettingsModel.ExportPDFSettings is not null)
                                {
                                    viewSheetSettings = ljss.ExportPDFSettingsModel.ExportPDFSettings.GetOptions();
                                    Logger.LogTrace("Checking Export PDF Options after getting value from ljss.ExportPDFSettingsModel.ExportPDFSettings", new Dictionary<string, string> { { "peo is nothing", ((object)viewSheetSettings == null).ToString() } });
                                }

                                // FileName is set after the options are chosen, so it replaces
                                // whatever name the chosen setup carried.
                                viewSheetSettings.FileName = ExportName;

                                Logger.LogTrace("Checking Export PDF Options", new Dictionary<string, string> { { "FileName", viewSheetSettings.FileName }, { "PaperSize", viewSheetSettings.PaperFormat.ToString() }, { "ZoomType", viewSheetSettings.ZoomType.ToString() },
                        { "ZoomPercentage", viewSheetSettings.ZoomPercentage.ToString() }, { "Orientation", viewSheetSettings.PaperOrientation.ToString() }, {"ColorDepth", viewSheetSettings.ColorDepth.ToString() }, { "Combine", viewSheetSettings.Combine.ToString() },
                        {"StopOnError", viewSheetSettings.StopOnError.ToString() }, { "IsValidObject", viewSheetSettings.IsValidObject.ToString() }, });

                                Logger.LogTrace("Publishing PDF", new Dictionary<string, string> { { "folder", OutputLocation + @"\" + folder }, { "ViewIds count", ((viewIds != null) ? viewIds.Count : -1).ToString() } });
                                FileTools.EnsureFolderExists(OutputLocation + @"\" + folder);
                                // The Combine flag in the options decides whether Revit writes one
                                // PDF named ExportName or separate PDFs in the folder.
                                docSolve.Export(OutputLocation + @"\" + folder, viewIds, viewSheetSettings);

                                // path has no extension; AddOutputFiles adds ".pdf" or ".zip".
                                // sourceFolder is the folder whose PDFs are zipped when Combine is
                                // off.
                                string path = Path.Combine(OutputLocation, folder, ExportName);
                                string sourceFolder = Path.Combine(OutputLocation, folder);

                                // The zip is built here, before its path is added to the email
                                // attachments below.
                                AddOutputFiles(viewSheetSettings.Combine, outputFiles, sourceFolder, path);

                                if (isServer == true)
                                    if (emailAttachments is not null)
                                    {
                                        // A combined export attaches the single PDF, and a split
                                        // export attaches the zip built by AddOutputFiles. The
                                        // Path.Combine around a single argument just returns that
                                        // string.
                                        if (viewSheetSettings.Combine)
                                        {
                                            emailAttachments.Add(path + ".pdf");
                                        }
                                        else
                                        {
                                            emailAttachments.Add(Path.Combine(path + ".zip"));
                                        }

                                        // The logged attachment always shows the .pdf name, even
                                        // when the zip was attached.
                                        Logger.LogTrace("Sending Email after publishing PDF", new Dictionary<string, string> { { "attachment", OutputLocation + @"\" + folder + @"\" + ExportName + ".pdf" } });
                                    }
                            }
                            catch (Exception ex)
                            {
                                Logger.LogWarning(ex);
                            }

                        }
                    }
                }
            }
        }

        /// <summary>
        /// Publishes the Views/Sheet Set configured in <see cref="QcPdfExportOverride"/> as PDF to the output location,
        /// using the configured PDF Export Setup or the default options when none is configured.
        /// </summary>
        private static void PublishQcPdf(string outputLocation, string outputName, Document docSolve, RevitProjectFile rpf, GarbeRen.Revit.Models.QcPdfExportOverride qcExport, List<string> outputFiles)
        {
            // Each invalid configuration ends the method early with a warning and no files, and
            // every exception is caught at the end and logged as a warning.
            Logger.LogDebug($"{nameof(SolveTools)}.{nameof(PublishQcPdf)}");

            try
            {
                // Both a null id and InvalidElementId count as not configured.
                if (qcExport.ViewSheetSetId is null || qcExport.ViewSheetSetId == ElementId.InvalidElementId)
                {
                    Logger.LogWarning("QC PDF export skipped: no Views/Sheet Set is configured in Settings > QC Option Sets.");
                    return;
                }
                // The pattern match rejects three cases: an id that resolves to nothing, an id
                // that resolves to something other than a ViewSheetSet, and a set with no views.
                if (docSolve.GetElement(qcExport.ViewSheetSetId) is not ViewSheetSet viewSheetSet || viewSheetSet.Views is null || viewSheetSet.Views.IsEmpty)
                {
                    Logger.LogWarning("QC PDF export skipped: the configured Views/Sheet Set is missing or empty in the solved model.");
                    return;
                }

                var viewIds = new List<ElementId>();
                for (int i = 0, loopTo = viewSheetSet.Views.Size - 1; i <= loopTo; i++)
                {
                    View vw = viewSheetSet.OrderedViewList[i];
                    viewIds.Add(vw.Id);
                }

                var viewSheetSettings = new PDFExportOptions();
                // If a setup id is configured but resolves to something other than
                // ExportPDFSettings, the default options stay in place and no warning is logged.
                // The warning only fires when no id is configured.
                if (qcExport.ExportPDFSettingsId is not null && qcExport.ExportPDFSettingsId != ElementId.InvalidElementId)
                {
                    if (docSolve.GetElement(qcExport.ExportPDFSettingsId) is ExportPDFSettings qexpSetup)
                        viewSheetSettings = qexpSetup.GetOptions();
                }
                else
                    Logger.LogWarning("QC PDF export: no PDF Export Setup configured; using default PDFExportOptions.");

                // The naming matches the regular path, e.g. "Lot12(Plan A - Sheets)".
                viewSheetSettings.FileName = outputName + @"(" + rpf.SolvedFileName + " - " + viewSheetSet.Name + ")";
                Logger.LogTrace("Publishing QC PDF", new Dictionary<string, string> { { "folder", outputLocation }, { "FileName", viewSheetSettings.FileName }, { "ViewIds count", viewIds.Count.ToString() }, { "Combine", viewSheetSettings.Combine.ToString() } });

                // Here the transaction is committed after the export.
                using (var trans = new Transaction(docSolve, "Export QC PDF"))
                {
                    trans.Start();
                    // QC output goes directly into outputLocation, with no SolvedCategory
                    // subfolder.
                    FileTools.EnsureFolderExists(outputLocation);
                    docSolve.Export(outputLocation, viewIds, viewSheetSettings);
                    trans.Commit();
                }

                // This runs only if the export returned without throwing, so a failed export adds
                // nothing to outputFiles.
                AddOutputFiles(viewSheetSettings.Combine, outputFiles, outputLocation, Path.Combine(outputLocation, viewSheetSettings.FileName));
            }
            catch (Exception ex)
            {
                Logger.LogWarning(ex);
            }
        }

        /// <summary>
        /// For a combined export, only "path.pdf" is recorded. Otherwise "path.zip" is recorded
        /// first, and then FileTools.ZipFiles builds that zip from the "*.pdf" files in
        /// sourceFolder; OutputFiles is also passed to it.
        /// </summary>
        public static void AddOutputFiles(bool IsCombine, List<string> OutputFiles, string sourceFolder, string path)
        {
            if (IsCombine)
            {
                OutputFiles?.Add(path + ".pdf");
            }
            else
            {
                OutputFiles?.Add(path + ".zip");
                FileTools.ZipFiles(sourceFolder, path + ".zip", "*.pdf", true, OutputFiles);
            }
        }

        public static void WriteSolveLog(DirectoryInfo diProj, OptSet ost, RevitProjectFile rpf, FileInfo slvRevitFile, List<OptSel> OptSels, bool ExportFBX, bool ExportIFC, bool ExportXray, bool Mirror, bool execRoutines, bool collectDetails = false, bool isSolveLot = false, bool exportPdf = false)
        {
            // The method fills the shared SolveLog on ExtApp.thisApp with this solve's settings
            // and writes it to the history file. It mutates the existing object, so fields not set
            // here, such as Failed, keep their earlier values.
            Logger.LogDebug($"{nameof(SolveTools)}.{nameof(WriteSolveLog)}");
            // Write entry for SolveHistory.xml
            SolveLog sl = ExtApp.thisApp.sl;
            sl.ProjectFileName = rpf.FileName;
            // The trailing backslash makes the project directory act as the base, so the stored
            // path is relative to the project folder.
            sl.SolvedFilePath = Common.Tools.GetRelativePath(slvRevitFile.FullName, diProj.FullName + @"\");
            sl.User = Environment.UserName;
            // With no option set, OptionSet is left as it was on the shared log.
            if (ost is not null)
                sl.OptionSet = ost.Code;
            // The selections are copied into a new ObservableCollection, so later changes to the
            // OptSels list do not change the log.
            sl.SelectedOptions = new ObservableCollection<OptSel>(OptSels);
            sl.ExportFBX = ExportFBX;
            sl.ExportIFC = ExportIFC;
            sl.ExportXray = ExportXray;
            sl.Mirror = Mirror;
            sl.ExecuteRoutines = execRoutines;
            sl.CollectDetails = collectDetails;
            sl.ExportPDF = exportPdf;
            // Lot solves keep their history inside the SolvedCategory subfolder, and other solves
            // keep it at the project root.
            if (isSolveLot)
                sl.UpdateSolveHistory(Path.Combine(diProj.FullName, GarbeRenDefaults.SolvedCategory, "SolveHistory.xml"));
            else
                sl.UpdateSolveHistory(diProj.FullName + "\\SolveHistory.xml");
        }

        private static void UploadItemInRootJobFolder_LotJobSolve(UIApplication app, Document doc, DispatchNote dn, string lspecfile, APSFolder jobFolder)
        {
            // The hub and project ids come from the lspec settings file. The project is fetched so
            // its Type can be checked case-insensitively for "bim360". Then the whole job
            // directory is uploaded recursively into jobFolder. If no project is returned, nothing
            // is uploaded and nothing is logged.
            Logger.LogDebug($"{nameof(SolveTools)}.{nameof(UploadItemInRootJobFolder_LotJobSolve)}");
            // utility function to be able to upload all the items in the root folder of the job
            // Process all files directly in the source directory (e.g., source rvt, backup rvt, highlights.pdf)
            var di = new DirectoryInfo(dn.JobDirectory.FullName);
            // retrieve hub, project and folder ids from lspec
            string hubId = GarbeRenXml.GetAutodeskDocsSelHubSettings(lspecfile);
            string projectId = GarbeRenXml.GetAutodeskDocsSelProjectSettings(lspecfile);
            // retrieve the project type
            APSProject apsProj = APSTools.GetAPSProject(hubId, projectId);
            // GetAPSProject runs before this try, so only failures while uploading reach the catch
            // below.
            try
            {
                if (apsProj is not null)
                {
                    bool isBim360 = apsProj.Type.ToLower().Contains("bim360");
                    UploadAllItems_LotJobSolve(app, doc, lspecfile, di, jobFolder, isBim360);
                }

            }
            catch (Exception ex)
            {
                // The catch replaces the shared SolveLog with a fresh failed "Upload Attempts"
                // entry carrying the stack trace and message, and appends it to SolveHistory.xml
                // in the lspec file's directory.
                ExtApp.thisApp.sl = new SolveLog(SolveRequest.None);
                SolveLog sl = ExtApp.thisApp.sl;
                sl.Failed = true;
                sl.ProjectFileName = "Upload Attempts";
                sl.User = Environment.UserName;
                ExtApp.thisApp.sl.GarbeRenFailureMessages.Add(new FailureMessage(ex.StackTrace, "Error uploading project: " + ex.Message));
                // Write entry for SolveHistory.xml
                var diProj = new FileInfo(lspecfile).Directory;
                sl.UpdateSolveHistory(diProj.FullName + "\\SolveHistory.xml");
                Logger.LogError(nameof(UploadItemInRootJobFolder_LotJobSolve), ex);
            }
        }
        private static void UploadItemsInFolder(UIApplication app, Document doc, string lspecfile, APSFolder folder, DirectoryInfo dir, bool isBim360)
        {
            // Files in one directory are split into Revit models, which are queued for cloud model
            // upload, and everything else. The cloud model export runs before the other files are
            // handed to the APS worker, and it runs only after the loop has filled the queue.
            Logger.LogDebug($"{nameof(SolveTools)}.{nameof(UploadItemsInFolder)}");
            // seperate rvt file and non rvt file
            var otherFiles = new List<FileInfo>();
            // The switch compares the extension exactly and case-sensitively, so a file ending
            // ".RVT" goes to otherFiles.
            foreach (FileInfo fi in dir.GetFiles())
                switch (fi.Extension)
                {
                    case ".rvt":
                        {
                            // This continue applies to the foreach, so a backup file is neither
                            // queued nor added to otherFiles.
                            if (IsRevitBackupFile(fi))
                            {
                                // skip backup rvt files
                                continue;
                            }

                            SolveRevitItem cmi = new SolveRevitItem(fi);
                            // CloudModelUploadList is a static queue on APSTools, so the items
                            // build up there across calls until they are processed.
                            APSTools.CloudModelUploadList.Enqueue(cmi);
                            break;
                        }

                    default:
                        {
                            // Non-Revit files, such as PDFs, are later added one by one to the
                            // worker with this folder's hub, project and folder ids.
                            otherFiles.Add(fi);
                            break;
                        }
                }

            // Upload Cloud Model First
            ExportCloudModelToSpecificFolder(lspecfile, app, doc, folder.Id, true);

            // Add other files to Cloud Model
            otherFiles.ForEach(fi => APSTools.AddItemToWorker(folder.HubId, folder.ProjectId, folder.Id, fi));
        }
        private static void UploadAllItems_LotJobSolve(UIApplication app, Document doc, string lspecfile, DirectoryInfo dir, APSFolder dirAPSFolder, bool isBim360)
        {
            // The method walks the local tree depth-first. It uploads a directory's own files into
            // dirAPSFolder, then creates a matching cloud folder for each child and recurses into
            // it. A directory with neither files nor subdirectories is skipped.
            Logger.LogDebug($"{nameof(SolveTools)}.{nameof(UploadAllItems_LotJobSolve)}");
            // only process directories that contain files
            if (!dir.GetFiles().Any() && !dir.GetDirectories().Any())
                return;
            // Process files in 'dir' here
            if (dir.GetFiles().Any())
                UploadItemsInFolder(app, doc, lspecfile, dirAPSFolder, dir, isBim360);
            // Skip 'solved' folders. Recurse on child directories
            foreach (DirectoryInfo di in dir.GetDirectories())
            {
                // Any subdirectory named exactly SolvedCategory is skipped at every depth,
                // together with everything beneath it.
                if (di.Name == GarbeRenDefaults.SolvedCategory)
                {
                    // skip processing solved directories
                }
                else
                {
                    // create folder on cloud to match structure
                    APSFolder folder = APSTools.CreateAPSFolder(dirAPSFolder.HubId, dirAPSFolder.ProjectId, dirAPSFolder.Id, di.Name);
                    // A null folder means creation failed, so that child's whole subtree is
                    // skipped and its siblings still run.
                    if (folder is null)
                        continue;   // we have encountered errors, no need to go and upload anything
                    UploadAllItems_LotJobSolve(app, doc, lspecfile, di, folder, isBim360);
                }
            }
        }
        private static bool IsRevitBackupFile(FileInfo fi)
        {
            // Matches Revit's numbered backup naming. For "House.0001.rvt", removing from the last
            // dot gives "House.0001", the extension strip gives "House", and the pattern
            // "House.####.rvt" matches, since each # is one digit. For "House.rvt" the same
            // pattern becomes "House.####.rvt" against "House.rvt", which does not match.
            Logger.LogDebug($"{nameof(SolveTools)}.{nameof(IsRevitBackupFile)}");
            switch (fi.Extension)
            {
                // The .rvt case guarantees the name contains a dot, so LastIndexOf never returns
                // -1 here.
                case ".rvt":
                    {
                        // ensure name of file is the same as source file
                        string sourceFile = Path.GetFileNameWithoutExtension(fi.Name.Remove(fi.Name.LastIndexOf("."))) + ".";
                        // check if filename ends with ####.rvt
                        if (LikeOperator.LikeString(fi.Name, sourceFile + "####.rvt", Microsoft.VisualBasic.CompareMethod.Binary)) // four-digit backup suffix
                            return true;
                        break;
                    }
            }

            return false;
        }

        public static string GetCleanupFolderId(string lspecfile, FileInfo fi)
        {
            // The hub, project and folder ids are read from the lspec file, and APSTools is asked
            // for the target solved folder id, searching only the top level. An empty string is
            // returned on failure. Errors are added to the current shared SolveLog rather than to
            // a new one.
            Logger.LogDebug($"{nameof(SolveTools)}.{nameof(GetCleanupFolderId)}");
            string targetSolvedFolderId = "";
            try
            {
                // Get Values from Settings file
                int maximumNoSolvedProjectsToKeep = GarbeRenXml.GetAutodeskDocsMaxSolvedProjectsToKeepSettings(lspecfile);
                string hubId = GarbeRenXml.GetAutodeskDocsSelHubSettings(lspecfile);
                string projectId = GarbeRenXml.GetAutodeskDocsSelProjectSettings(lspecfile);
                string folderId = GarbeRenXml.GetAutodeskDocsSelFolderSettings(lspecfile);

                targetSolvedFolderId = APSTools.GetTargetSolvedFolderId(fi, hubId, projectId, folderId, SearchOption.TopDirectoryOnly);

            }
            catch (Exception ex)
            {
                ExtApp.thisApp.sl.GarbeRenFailureMessages.Add(new FailureMessage(ex.StackTrace, "Error encountered during cleanup process: " + ex.Message));
                Logger.LogError(nameof(GetCleanupFolderId), ex);
            }
            // Display Error Message
            if (APSTools.IsError())
                ExtApp.thisApp.sl.GarbeRenFailureMessages.Add(new FailureMessage("An error occurred during cleanup process.", "Error encountered during cleanup process: " + APSTools.GetErrorMessage()));
            return targetSolvedFolderId;
        }
        public static void PerformVersionLimitCleanup(string lspecfile, List<string> folderIds)
        {
            // For each given folder id, the matching folder is fetched and the items beyond the
            // configured maximum are removed. A folder that is not found is skipped silently. Any
            // exception ends the loop, so the remaining folders are not cleaned.
            Logger.LogDebug($"{nameof(SolveTools)}.{nameof(PerformVersionLimitCleanup)}");
            try
            {
                // Get Values from Settings file
                int maximumNoSolvedProjectsToKeep = GarbeRenXml.GetAutodeskDocsMaxSolvedProjectsToKeepSettings(lspecfile);
                // keep everything by default
                if (maximumNoSolvedProjectsToKeep < 1)
                    return;
                // Get Hub, Project, Folder Ids
                string hubId = GarbeRenXml.GetAutodeskDocsSelHubSettings(lspecfile);

                string projectId = GarbeRenXml.GetAutodeskDocsSelProjectSettings(lspecfile);

                foreach (string folderId in folderIds)
                {
                    // Get Folder Object
                    APSFolder folderObj = APSTools.GetAPSFolder(hubId, projectId, folderId);
                    // Delete Excess Items
                    if (folderObj is not null)
                    {

                        // A false result produces a separate failed history entry for that folder,
                        // and the loop goes on to the next folder.
                        bool result = APSTools.RemoveExcessAPSItems(lspecfile, folderObj, maximumNoSolvedProjectsToKeep);
                        if (result == false)
                        {
                            // Each failing folder replaces the shared SolveLog with its own entry,
                            // naming the folder and its id, before writing it to SolveHistory.xml.
                            ExtApp.thisApp.sl = new SolveLog(SolveRequest.None);
                            SolveLog sl = ExtApp.thisApp.sl;
                            sl.Failed = true;
                            sl.ProjectFileName = "Cleanup Folder: " + folderObj.Name;
                            sl.SolvedFilePath = "Folder Id:" + folderId;
                            sl.User = Environment.UserName;
                            // Display Error Message
                            if (string.IsNullOrEmpty(APSTools.GetErrorMessage()) == false)
                                ExtApp.thisApp.sl.GarbeRenFailureMessages.Add(new FailureMessage("An error occurred during cleanup process.", "Error encountered during cleanup process: " + APSTools.GetErrorMessage()));
                            // Write entry for SolveHistory.xml
                            var diProj = new FileInfo(lspecfile).Directory;
                            sl.UpdateSolveHistory(diProj.FullName + "\\SolveHistory.xml");
                        }
                    }
                }

            }
            catch (Exception ex)
            {
                ExtApp.thisApp.sl = new SolveLog(SolveRequest.None);
                SolveLog sl = ExtApp.thisApp.sl;
                sl.Failed = true;
                sl.ProjectFileName = "Cleanup Attempts";
                sl.User = Environment.UserName;
                ExtApp.thisApp.sl.GarbeRenFailureMessages.Add(new FailureMessage(ex.StackTrace, "Error encountered during cleanup process: " + ex.Message));
                // Write entry for SolveHistory.xml
                var diProj = new FileInfo(lspecfile).Directory;
                sl.UpdateSolveHistory(diProj.FullName + "\\SolveHistory.xml");
                Logger.LogError(nameof(PerformVersionLimitCleanup), ex);
            }
        }
        /// <summary>
        /// An explicit folder overrides the folder id configured in the lspec file. The hub and
        /// project always come from the settings.
        /// </summary>
        public static void ExportSolvedCloudModel(string lspecfile, UIApplication app, Document sourceDoc, APSFolder folder = null, bool closeSolvedModel = true, List<string> listOfPublishedFiles = null)
        {
            Logger.LogDebug($"{nameof(SolveTools)}.{nameof(ExportSolvedCloudModel)}");
            try
            {
                // Get Values from Settings file
                string hubId = GarbeRenXml.GetAutodeskDocsSelHubSettings(lspecfile);
                string projectId = GarbeRenXml.GetAutodeskDocsSelProjectSettings(lspecfile);
                string folderId = GarbeRenXml.GetAutodeskDocsSelFolderSettings(lspecfile);
                if (folder is not null)
                    folderId = folder.Id;
                // Missing ids are raised as an ArgumentNullException, which the catch below turns
                // into a failed "Upload Attempts" history entry instead of letting it escape.
                if (string.IsNullOrEmpty(hubId) || string.IsNullOrEmpty(projectId) || string.IsNullOrEmpty(folderId))
                    throw new System.ArgumentNullException("hubId, projectId, folderId", "The hubId, projectId, and folderId cannot be null or empty.");
                // Upload Solved Model as a Cloud Model to Apss Revit Worker
                UploadAsCloudModelForSolvedModelOnly(hubId, projectId, folderId, app, sourceDoc, false, closeSolvedModel, listOfPublishedFiles);
            }
            catch (Exception ex)
            {
                // As in the other upload catch, the shared log is replaced, so earlier solve
                // details on it are not part of this entry.
                ExtApp.thisApp.sl = new SolveLog(SolveRequest.None);
                SolveLog sl = ExtApp.thisApp.sl;
                sl.Failed = true;
                sl.ProjectFileName = "Upload Attempts";
                sl.User = Environment.UserName;
                ExtApp.thisApp.sl.GarbeRenFailureMessages.Add(new FailureMessage(ex.StackTrace, "Error uploading solved project: " + ex.Message));
                // Write entry for SolveHistory.xml
                var diProj = new FileInfo(lspecfile).Directory;
                sl.UpdateSolveHistory(diProj.FullName + "\\SolveHistory.xml");
                Logger.LogError(nameof(ExportSolvedCloudModel), ex);
            }
        }
    }
}
