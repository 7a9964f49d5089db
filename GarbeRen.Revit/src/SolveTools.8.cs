/*
 * Publishes solved Revit documents and moves their outputs to cloud storage.
 * PublishFormat_DWF_DWFx_PDF walks the lot job sheet sets of the solved document, filters them by
 * option rules, and exports each one to DWF, DWFx and/or PDF, collecting file paths in lists the
 * caller supplies. A QC override sends it to PublishQcPdf instead, and both PDF paths finish
 * through AddOutputFiles. WriteSolveLog fills the shared ExtApp.thisApp.sl and appends it to a
 * SolveHistory.xml. The upload methods recurse over a job directory, queuing .rvt files for
 * cloud-model export and uploading the rest, while the cleanup methods find solved folders and
 * trim them to a configured count.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Linq;
using Autodesk.Revit.DB;
using GarbeRen.Common;
using GarbeRen.Common.Models;
using GarbeRen.Revit.AutoDesk_Platform_Services.Models;
using GarbeRen.Revit.Models;
using Microsoft.VisualBasic.CompilerServices;
using Autodesk.Revit.UI;

namespace GarbeRen.Revit
{
    public sealed partial class SolveTools
    {
        /// <summary>
        /// doc supplies the project setting that points at the global PDF export settings, while
        /// docSolve supplies the sheet sets and receives every export. PublishDWF, PublishDWFx and
        /// PublishPDF are independent, so one sheet set can yield up to three outputs.
        /// emailAttachments is only filled when isServer is true. Only PDF failures are caught
        /// here; a failing DWF or DWFx export throws out of the loop and skips the remaining sets.
        /// </summary>
        public static void PublishFormat_DWF_DWFx_PDF(global::System.String OutputLocation, global::System.String OutputName, global::System.Collections.Generic.List<GarbeRen.Common.Models.OptSel> OptSels, Autodesk.Revit.DB.Document doc, Autodesk.Revit.DB.Document docSolve, GarbeRen.Common.Models.RevitProjectFile rpf, System.Boolean PublishDWF, System.Boolean PublishDWFx, System.Boolean PublishPDF, System.Boolean isServer = false, global::System.Collections.Generic.List<System.String> emailAttachments = null, System.Boolean isSolveMultiFamily = false, global::System.Collections.Generic.List<System.String> outputFiles = null, GarbeRen.Revit.Models.QcPdfExportOverride qcExport = null)
        {
            Logger.LogDebug(nameof(SolveTools) + "." + nameof(PublishFormat_DWF_DWFx_PDF));

            // QC PDF export publishes its own PDF and skips the lot job sheet sets.
            if (qcExport != null)
            {
                // The override returns early, so no lot job sheet set is exported and the DWF and
                // DWFx flags have no effect on this call.
                PublishQcPdf(OutputLocation, OutputName, docSolve, rpf, qcExport, outputFiles);
                return;
            }
            ExportPDFSettings globalExportPDFSettings = null;
            // The id is read from doc but resolved against docSolve below. A null id or
            // InvalidElementId leaves globalExportPDFSettings null, so PDFs fall back to the
            // per-set or default options.
            ElementId epdfId = SettingTools.GetElemIdProjectSetting(doc, SchemaProvider.LotJobSheetSetSchema());
            Logger.LogTrace("Checking export PDF setting", new Dictionary<string, string>
            {
                ["epdfId is nothing"] = (epdfId == null).ToString(),
                ["epdfId Id"] = epdfId == null ? "Invalid Element Id" : epdfId.Value.ToString()
            });
            if (epdfId != null && epdfId != ElementId.InvalidElementId)
            {
                // This is a direct cast: an element that exists but is not ExportPDFSettings
                // throws here, unlike the as-cast used in PublishQcPdf.
                globalExportPDFSettings = (ExportPDFSettings)docSolve.GetElement(epdfId);
                Logger.LogTrace("Checking global Export PDF Settings", new Dictionary<string, string>
                {
                    ["globalExportPDFSettings is nothing"] = (globalExportPDFSettings == null).ToString()
                });
            }
            // Single-lot solves write into the SolvedCategory subfolder. Multi-family solves leave
            // it empty, so the folder strings built below end in a backslash and files land
            // directly in OutputLocation.
            var outputSubfolder = string.Empty;
            if (!isSolveMultiFamily)
            {
                outputSubfolder = GarbeRenDefaults.SolvedCategory;
            }

            global::System.Collections.Generic.List<LotJobSheetSet>.Enumerator lljd = SettingTools.GetLotJobSheetSets(docSolve).GetEnumerator();
            while (lljd.MoveNext())
            {
                LotJobSheetSet ljss = lljd.Current;
                Logger.LogTrace("Checking ViewSheetSet.Views", new Dictionary<string, string>
                {
                    ["ljss.ViewSheetSet.Views.IsEmpty"] = ljss.ViewSheetSet.Views.IsEmpty.ToString()
                });
                // Empty sets are skipped before the rule check, so they produce no transaction and
                // no file.
                if (ljss.ViewSheetSet.Views.IsEmpty)
                {
                    continue;
                }

                // checking rules to publish the lot job sheet
                if (!string.IsNullOrEmpty(ljss.Rule))
                {

                    if (!OptionRule.SolveRule(OptSels, ljss.Rule))
                    {
                        // The trace evaluates the rule again, so SolveRule runs twice for every
                        // rejected set.
                        Logger.LogTrace("Checking Rule", new Dictionary<string, string>
                        {
                            ["ljss.Rule"] = ljss.Rule,
                            ["ljss.Rule is true"] = OptionRule.SolveRule(OptSels, ljss.Rule).ToString()
                        });
                        continue;
                    }
                }
                // Example: OutputName "Lot12", SolvedFileName "PlanA" and set name "Front" give
                // "Lot12(PlanA - Front)", the base name for the .dwf, the .dwfx and the PDF.
                string exportName = OutputName + "(" + rpf.SolvedFileName + " - " + ljss.ViewSheetSet.Name + ")";
                Logger.LogTrace("Checking ExportName", new Dictionary<string, string>
                {
                    ["ExportName"] = exportName
                });
                // One transaction per sheet set wraps all the exports of that set.
                using (Transaction lljs = new Transaction(docSolve, "Export Lot Job Sheet Sets"))
                {
                    lljs.Start();
                    if (PublishDWF)
                    {
                        var dwfOption = new DWFExportOptions();

                        // MergedViews makes one multi-sheet file rather than one file per view.
                        dwfOption.MergedViews = true;
                        Logger.LogTrace("Publishing DWF", new Dictionary<string, string>
                        {
                            ["folder"] = OutputLocation + "\\" + outputSubfolder,
                            ["name"] = exportName + ".dwf",
                            ["Views is not nothing"] = (ljss.ViewSheetSet.Views != null).ToString()
                        });
                        // The folder is ensured before each format, so whichever formats are
                        // enabled, the folder exists before the first export.
                        FileTools.EnsureFolderExists(OutputLocation + "\\" + outputSubfolder);
                        docSolve.Export(OutputLocation + "\\" + outputSubfolder, exportName + ".dwf", ljss.ViewSheetSet.Views, dwfOption);
                        if (outputFiles != null) outputFiles.Add(Path.Combine(OutputLocation + "\\" + outputSubfolder, exportName + ".dwf"));

                        // Attachments are only collected on server runs with a non-null list;
                        // nothing is sent from this method.
                        if (isServer)
                        {
                            if (emailAttachments != null)
                            {
                                emailAttachments.Add(OutputLocation + "\\" + outputSubfolder + @"\" + exportName + ".dwf");
                                Logger.LogTrace("Sending Email after publishing DWF", new Dictionary<string, string>
                                {
                                    ["attachment"] = OutputLocation + "\\" + outputSubfolder + @"\" + exportName + ".dwf"
                                });
                            }
                        }
                    }

                    // Same flow as the DWF branch, with DWFXExportOptions and the .dwfx extension,
                    // into the same folder.
                    if (PublishDWFx)
                    {
                        var dwfOption = new DWFXExportOptions();

                        dwfOption.MergedViews = true;

                        Logger.LogTrace("Publishing DWFx", new Dictionary<string, string>
                        {
                            ["folder"] = OutputLocation + "\\" + outputSubfolder,
                            ["name"] = exportName + ".dwfx",
                            ["Views is not nothing"] = (ljss.ViewSheetSet.Views != null).ToString()
                        });
                        FileTools.EnsureFolderExists(OutputLocation + "\\" + outputSubfolder);
                        docSolve.Export(OutputLocation + "\\" + outputSubfolder, exportName + ".dwfx", ljss.ViewSheetSet.Views, dwfOption);
                        if (outputFiles != null) outputFiles.Add(Path.Combine(OutputLocation + "\\" + outputSubfolder, exportName + ".dwfx"));

                        if (isServer)
                        {
                            if (emailAttachments != null)
                            {
                                emailAttachments.Add(OutputLocation + "\\" + outputSubfolder + @"\" + exportName + ".dwfx");
                                Logger.LogTrace("Sending Email after publishing DWF", new Dictionary<string, string>
                                {
                                    ["attachment"] = OutputLocation + "\\" + outputSubfolder + @"\" + exportName + ".dwfx"
                                });
                            }
                        }
                    }

                    if (PublishPDF)
                    {
                        try
                        {
                            List<ElementId> viewIds = new List<ElementId>();
                            // Views are read through OrderedViewList so the PDF keeps the set's
                            // order. Size is at least 1 here because empty sets were skipped
                            // above.
                            int num2 = ljss.ViewSheetSet.Views.Size - 1;
                            for (int l = 0; l <= num2; l = checked(l + 1))
                            {
                                var dum = ljss.ViewSheetSet.OrderedViewList[l];
                                viewIds.Add(dum.Id);
                            }

                            // Option precedence runs from the defaults, to the global settings, to
                            // the set's own ExportPDFSettings. Each later source replaces the
                            // whole options object, not single fields.
                            PDFExportOptions peo = new PDFExportOptions();
                            if ((globalExportPDFSettings != null))
                            {
                                
                                peo = globalExportPDFSettings.GetOptions();

                                Logger.LogTrace("Checking Export PDF Options after getting value from globalExportPDFSettings", new Dictionary<string, string>
                                {
                                    ["peo is nothing"] = (peo == null).ToString()
                                });
                            }


                            if ((ljss.ExportPDFSettingsModel.ExportPDFSettings != null))
                            {
                     

                                // This overwrites any global options, so a per-set PDF setup
                                // always wins.
                                peo = ljss.ExportPDFSettingsModel.ExportPDFSettings.GetOptions();

                                Logger.LogTrace("Checking Export PDF Options after getting value from ljss.ExportPDFSettingsModel.ExportPDFSettings", new Dictionary<string, string>
                                {
                                    ["peo is nothing"] = (peo == null).ToString()
                                });
                            }

                            // FileName is set after the options are chosen, so the naming pattern
                            // applies whichever source supplied them.
                            peo.FileName = exportName;
                            Logger.LogTrace("Checking Export PDF Options", new Dictionary<string, string>
                            {
                                ["FileName"] = peo.FileName,
                                ["PaperSize"] = peo.PaperFormat.ToString(),
                                ["ZoomType"]= peo.ZoomType.ToString(),
                                ["ZoomPercentage"] = peo.ZoomPercentage.ToString(),
                                ["Orientation"] = peo.PaperOrientation.ToString(),
                                ["ColorDepth"] = peo.ColorDepth.ToString(),
                                ["Combine"] = peo.Combine.ToString(),
                                ["StopOnError"] = peo.StopOnError.ToString(),
                                ["IsValidObject"] = peo.IsValidObject.ToString()
                            });
                            Logger.LogTrace("Publishing PDF", new Dictionary<string, string>
                            {
                                ["folder"] = OutputLocation + "\\" + outputSubfolder,
                                ["ViewIds count"] = Conversions.ToString(viewIds?.Count)
                            });
                            FileTools.EnsureFolderExists(OutputLocation + "\\" + outputSubfolder);
                            // This overload takes the folder and the ordered view ids; the file
                            // name comes from peo.FileName.
                            docSolve.Export(OutputLocation + "\\" + outputSubfolder, viewIds, peo);

                            // outName carries no extension; AddOutputFiles and the attachment
                            // logic append .pdf or .zip depending on peo.Combine.
                            var outName = Path.Combine(OutputLocation, outputSubfolder, exportName);

                            var sourceFolder = Path.Combine(OutputLocation, outputSubfolder);
                            // When Combine is false, the listed output is a .zip built from the
                            // *.pdf files in sourceFolder rather than the individual PDFs.
                            AddOutputFiles(peo.Combine, outputFiles, sourceFolder, outName);

                            if (isServer)
                            {
                                if (emailAttachments != null)
                                {
                                    // The attachment matches what AddOutputFiles recorded: the
                                    // combined .pdf, or the .zip of separate PDFs.
                                    if (peo.Combine)
                                    {
                                        emailAttachments.Add(outName + ".pdf");
                                    }
                                    else
                                    {
                                        emailAttachments.Add(Path.Combine(outName + ".zip"));
                                    }

                                    Logger.LogTrace("Sending Email after publishing PDF", new Dictionary<string, string>
                                    {
                                        ["attachment"] = OutputLocation + "\\" + outputSubfolder + @"\" + exportName + ".pdf"
                                    });
                                }
                            }
                        }
                        catch (Exception ex)
                        {
                            // The VB project-error calls keep the Err state in step around the
                            // logging. A PDF failure is logged as a warning and the loop moves on
                            // to the next set.
                            ProjectData.SetProjectError(ex);
                            var vbtrace = ex;
                            Logger.LogWarning(vbtrace);
                            ProjectData.ClearProjectError();
                        }
                    } // IF PUBLISH pdf

                } // using
            }
        }

        /// <summary>
        /// Exports the configured QC Views/Sheet Set to its own PDF.
        /// A missing or empty sheet set is skipped with a logged warning, and errors are
        /// logged without aborting the solve.
        /// </summary>
        private static void PublishQcPdf(string outputLocation, string outputName, Autodesk.Revit.DB.Document docSolve, GarbeRen.Common.Models.RevitProjectFile rpf, GarbeRen.Revit.Models.QcPdfExportOverride qcExport, List<string> outputFiles)
        {
            Logger.LogDebug(nameof(SolveTools) + "." + nameof(PublishQcPdf));

            try
            {
                // A missing set id is treated as a configuration gap rather than an error, so the
                // method returns after a warning without touching outputFiles.
                if (qcExport.ViewSheetSetId == null || qcExport.ViewSheetSetId == ElementId.InvalidElementId)
                {
                    Logger.LogWarning("QC PDF export skipped: no Views/Sheet Set is configured in Settings > QC Option Sets.");
                    return;
                }

                // The as-cast turns an id that points at a non-ViewSheetSet element into null,
                // which then takes the same skip path as a missing set.
                ViewSheetSet qcViewSheetSet = docSolve.GetElement(qcExport.ViewSheetSetId) as ViewSheetSet;
                if (qcViewSheetSet == null || qcViewSheetSet.Views == null || qcViewSheetSet.Views.IsEmpty)
                {
                    Logger.LogWarning("QC PDF export skipped: the configured Views/Sheet Set is missing or empty in the solved model.");
                    return;
                }

                List<ElementId> viewIds = new List<ElementId>();
                // Same ordered collection as the lot job path. Size is at least 1 because empty
                // sets returned above.
                int num = qcViewSheetSet.Views.Size - 1;
                for (int l = 0; l <= num; l = checked(l + 1))
                {
                    View dum = qcViewSheetSet.OrderedViewList[l];
                    viewIds.Add(dum.Id);
                }

                PDFExportOptions peo = new PDFExportOptions();
                // Unlike the lot job path there is no per-set override: the QC settings id alone
                // chooses the options. A valid id whose element is missing, or is of another type,
                // keeps the defaults without a warning.
                if (qcExport.ExportPDFSettingsId != null && qcExport.ExportPDFSettingsId != ElementId.InvalidElementId)
                {
                    ExportPDFSettings globalExportPDFSettings = docSolve.GetElement(qcExport.ExportPDFSettingsId) as ExportPDFSettings;
                    if (globalExportPDFSettings != null)
                    {
                        peo = globalExportPDFSettings.GetOptions();
                    }
                }
                else
                {
                    Logger.LogWarning("QC PDF export: no PDF Export Setup configured; using default PDFExportOptions.");
                }

                // Same naming pattern as the lot job sheets, e.g. "Lot12(PlanA - QC)", but the
                // file is written straight into outputLocation with no SolvedCategory subfolder.
                peo.FileName = outputName + "(" + rpf.SolvedFileName + " - " + qcViewSheetSet.Name + ")";
                Logger.LogTrace("Publishing QC PDF", new Dictionary<string, string>
                {
                    ["folder"] = outputLocation,
                    ["FileName"] = peo.FileName,
                    ["ViewIds count"] = viewIds.Count.ToString(),
                    ["Combine"] = peo.Combine.ToString()
                });

                // In this path the transaction is committed once the export returns.
                using (Transaction qcTran = new Transaction(docSolve, "Export QC PDF"))
                {
                    qcTran.Start();
                    FileTools.EnsureFolderExists(outputLocation);
                    docSolve.Export(outputLocation, viewIds, peo);
                    qcTran.Commit();
                }

                // Combining outputLocation and peo.FileName gives the extensionless base path;
                // AddOutputFiles appends .pdf, or builds the .zip from the PDFs in outputLocation.
                AddOutputFiles(peo.Combine, outputFiles, outputLocation, Path.Combine(outputLocation, peo.FileName));
            }
            catch (Exception ex3)
            {
                ProjectData.SetProjectError(ex3);
                Exception ex = ex3;
                Logger.LogWarning(ex);
                ProjectData.ClearProjectError();
            }
        }

        /// <summary>
        /// Records the result of a PDF export. For a combined PDF it adds path + ".pdf". Otherwise
        /// it lists path + ".zip" first and then has FileTools.ZipFiles build that zip from the
        /// *.pdf files in sourceFolder. A null OutputFiles skips the listing, but the zip is still
        /// built. Example: path out\Lot12(PlanA - Front) with IsCombine false lists out\Lot12(PlanA
        /// - Front).zip.
        /// </summary>
        public static void AddOutputFiles(bool IsCombine, global::System.Collections.Generic.List<System.String> OutputFiles, string sourceFolder, string path)
        {
            if (IsCombine)
            {
                if (OutputFiles != null) OutputFiles.Add(path + ".pdf");
            }
            else
            {
                if (OutputFiles != null) OutputFiles.Add(path + ".zip");
                FileTools.ZipFiles(sourceFolder, path + ".zip", "*.pdf", true, OutputFiles);
            }
        }

        /// <summary>
        /// Fills the shared ExtApp.thisApp.sl in place rather than creating a new log. Fields not
        /// set here keep whatever the solve stored there, including OptionSet when ost is null.
        /// SolvedFilePath is made relative to diProj by passing its path with a trailing backslash.
        /// The history goes to SolveHistory.xml in the SolvedCategory subfolder for lot solves, or
        /// in diProj itself otherwise.
        /// </summary>
        public static void WriteSolveLog(DirectoryInfo diProj, global::GarbeRen.Common.Models.OptSet ost, global::GarbeRen.Common.Models.RevitProjectFile rpf, FileInfo slvRevitFile, global::System.Collections.Generic.List<global::GarbeRen.Common.Models.OptSel> OptSels, System.Boolean ExportFBX, System.Boolean ExportIFC, System.Boolean ExportXray, System.Boolean Mirror, System.Boolean execRoutines, System.Boolean collectDetails = false, System.Boolean isSolveLot = false, System.Boolean exportPdf = false)
        {
            Logger.LogDebug(nameof(SolveTools) + "." + nameof(WriteSolveLog));
            global::GarbeRen.Revit.Models.SolveLog sl = ExtApp.thisApp.sl;
            sl.ProjectFileName =rpf.FileName;
            sl.SolvedFilePath = global::GarbeRen.Common.Tools.GetRelativePath(slvRevitFile.FullName, diProj.FullName + @"\");
            sl.User = Environment.UserName;
            if (ost != null)
                sl.OptionSet = ost.Code;
            // The options are copied into a new ObservableCollection, so later changes to the
            // caller's list do not reach the log.
            sl.SelectedOptions = new global::System.Collections.ObjectModel.ObservableCollection<global::GarbeRen.Common.Models.OptSel>(OptSels);
            sl.ExportFBX = ExportFBX;
            sl.ExportIFC = ExportIFC;
            sl.ExportXray = ExportXray;
            sl.Mirror = Mirror;
            sl.ExecuteRoutines = execRoutines;
            sl.CollectDetails = collectDetails;
            sl.ExportPDF = exportPdf;
            if (isSolveLot)
                sl.UpdateSolveHistory(Path.Combine(diProj.FullName, GarbeRenDefaults.SolvedCategory, "SolveHistory.xml"));
            else
                sl.UpdateSolveHistory(diProj.FullName + @"\SolveHistory.xml");
        }

        /// <summary>
        /// Reads the hub and project ids from the lspec file and, if that project exists, uploads
        /// the whole job directory tree into jobFolder. A null project ends the method silently.
        /// The project lookup runs outside the try, so its exceptions reach the caller.
        /// </summary>
        private static void UploadItemInRootJobFolder_LotJobSolve(global::Autodesk.Revit.UI.UIApplication app, Autodesk.Revit.DB.Document doc, global::GarbeRen.Common.Models.DispatchNote dn, string lspecfile, global::GarbeRen.Revit.AutoDesk_Platform_Services.Models.APSFolder jobFolder)
        {
            Logger.LogDebug(nameof(SolveTools) + "." + nameof(UploadItemInRootJobFolder_LotJobSolve));
            var dir = new DirectoryInfo(dn.JobDirectory.FullName);
            string hubId = GarbeRenXml.GetAutodeskDocsSelHubSettings(lspecfile);
            string projectId = GarbeRenXml.GetAutodeskDocsSelProjectSettings(lspecfile);

            var selProject = APSTools.GetAPSProject(hubId, projectId);
            try
            {
                if (selProject != null)
                {
                    // The BIM 360 flag comes from a case-insensitive search for "bim360" in the
                    // project type.
                    bool isBim360 = selProject.Type.ToLower().Contains("bim360");
                    UploadAllItems_LotJobSolve(app, doc, lspecfile, dir, jobFolder, isBim360);
                }
            }
            catch (Exception ex)
            {
                ProjectData.SetProjectError(ex);
                Exception ex2 = ex;
                // Replacing the shared log discards whatever the solve had stored in it; the new
                // entry records only the upload failure and is appended to SolveHistory.xml beside
                // the lspec file.
                ExtApp.thisApp.sl = new SolveLog(SolveRequest.None);
                ExtApp.thisApp.sl.Failed = true;
                ExtApp.thisApp.sl.ProjectFileName = "Upload Attempts";
                ExtApp.thisApp.sl.User = Environment.UserName;
                ExtApp.thisApp.sl.GarbeRenFailureMessages.Add(new FailureMessage(ex2.StackTrace, "Error uploading project: " + ex2.Message));
                var di = new System.IO.FileInfo(lspecfile).Directory;
                ExtApp.thisApp.sl.UpdateSolveHistory(di.FullName + @"\SolveHistory.xml");
                Logger.LogError(nameof(UploadItemInRootJobFolder_LotJobSolve), ex2);
                ProjectData.ClearProjectError();
            }
        }

        /// <summary>
        /// Handles the files of one directory level, not its subfolders. .rvt files that are not
        /// numbered backups are queued on APSTools.CloudModelUploadList, and all other files are
        /// uploaded directly to folder. The extension test is case-sensitive, so a file ending in
        /// .RVT is uploaded as an ordinary file. ExportCloudModelToSpecificFolder runs after the
        /// queuing and before the other uploads.
        /// </summary>
        private static void UploadItemsInFolder(global::Autodesk.Revit.UI.UIApplication app, Autodesk.Revit.DB.Document doc, string lspecfile, global::GarbeRen.Revit.AutoDesk_Platform_Services.Models.APSFolder folder, global::System.IO.DirectoryInfo dir, global::System.Boolean isBim360)
        {
            Logger.LogDebug(nameof(SolveTools) + "." + nameof(UploadItemsInFolder));
            var otherFiles = new System.Collections.Generic.List<System.IO.FileInfo>();
            var fileInfoArray = dir.GetFiles();
            for (int f = 0; f < fileInfoArray.Length; f = checked(f + 1))
            {
                var current = fileInfoArray[f];
                string Extension = current.Extension;
                if ((Operators.CompareString(Extension, ".rvt", false) == 0))
                {
                    if (IsRevitBackupFile(current))
                    {
                        continue;
                    }

                    SolveRevitItem sri = new SolveRevitItem(current);
                    APSTools.CloudModelUploadList.Enqueue(sri);
                }
                else
                {
                    otherFiles.Add(current);
                }
            }
            ExportCloudModelToSpecificFolder(lspecfile, app, doc, folder.Id, true);
            otherFiles.ForEach(fi => { APSTools.UploadAPSFileFromExistingFile(fi.FullName, folder.ProjectId, folder.Id); });
        }

        /// <summary>
        /// Recursively mirrors dir into dirAPSFolder. A directory with no files and no
        /// subdirectories returns at once. Files at this level are uploaded first. Then each
        /// subdirectory, except one named exactly GarbeRenDefaults.SolvedCategory, gets a new APS
        /// folder and is processed the same way.
        /// </summary>
        private static void UploadAllItems_LotJobSolve(global::Autodesk.Revit.UI.UIApplication app, Autodesk.Revit.DB.Document doc, string lspecfile, global::System.IO.DirectoryInfo dir, global::GarbeRen.Revit.AutoDesk_Platform_Services.Models.APSFolder dirAPSFolder, global::System.Boolean isBim360)
        {
            Logger.LogDebug(nameof(SolveTools) + "." + nameof(UploadAllItems_LotJobSolve));
            if (!((IEnumerable<FileInfo>)dir.GetFiles()).Any() && !((IEnumerable<DirectoryInfo>)dir.GetDirectories()).Any())
                return;
            if (((IEnumerable<FileInfo>)dir.GetFiles()).Any())
                UploadItemsInFolder(app, doc, lspecfile, dirAPSFolder, dir, isBim360);
            var directoryInfoArray = dir.GetDirectories();
            for (int i = 0; i < directoryInfoArray.Length; i = checked(i + 1))
            {
                var current2 = directoryInfoArray[i];
                // The name test is case-sensitive; the empty branch is what keeps the solved
                // folder out of the upload.
                if ((Operators.CompareString(current2.Name, GarbeRenDefaults.SolvedCategory, false) == 0))
                {
                }
                else
                {
                    var dirJobItemFolder = APSTools.CreateAPSFolder(dirAPSFolder.HubId, dirAPSFolder.ProjectId, dirAPSFolder.Id, current2.Name);
                    if (dirJobItemFolder == null)
                    {
                        // If creating the APS folder returns null, that whole subtree is skipped
                        // and the loop moves on to the next sibling.
                        continue;
                    }

                    UploadAllItems_LotJobSolve(app, doc, lspecfile, current2, dirJobItemFolder, isBim360);
                }
            }
        }

        // we need to know if there is a backup file, skip uploading that 
        private static global::System.Boolean IsRevitBackupFile(global::System.IO.FileInfo fi)
        {
            Logger.LogDebug(nameof(SolveTools) + "." + nameof(IsRevitBackupFile));
            string Extension = fi.Extension;
            // Only a name ending in exactly ".rvt" can count as a backup; anything else returns
            // false.
            if ((Operators.CompareString(Extension, ".rvt", false) == 0))
            {
                // Strips the last extension, then one more, and tests the name against that base +
                // ".####.rvt", where # matches one digit in the VB Like operator. Example:
                // "House.0003.rvt" becomes "House.0003", then "House", and matches
                // "House.####.rvt", so it is a backup. "House.rvt" gives base "House" and fails
                // the match.
                var filenamenoext = Path.GetFileNameWithoutExtension(fi.Name.Remove(fi.Name.LastIndexOf(".")));
                string text = filenamenoext + ".";
                if (LikeOperator.LikeString(fi.Name, text + "####.rvt", Microsoft.VisualBasic.CompareMethod.Binary))
                {
                    return true;
                }
            }

            return false;
        }

        /// <summary>
        /// Finds the id of the solved folder for fi within the configured hub, project and folder,
        /// searching the top level only. If the lookup throws, the returned id stays empty. On an
        /// exception, or when APSTools reports an error afterwards, a failure message is added to
        /// the existing ExtApp.thisApp.sl rather than replacing it.
        /// </summary>
        public static string GetCleanupFolderId(string lspecfile, FileInfo fi)
        {
            Logger.LogDebug(nameof(SolveTools) + "." + nameof(GetCleanupFolderId));
            string targetSolvedFolderId = "";
            try
            {
                var maxSlvProjToKeep = GarbeRenXml.GetAutodeskDocsMaxSolvedProjectsToKeepSettings(lspecfile);
                // we know it will be in the folder 
                string hubId = GarbeRenXml.GetAutodeskDocsSelHubSettings(lspecfile);
                string projectId = GarbeRenXml.GetAutodeskDocsSelProjectSettings(lspecfile);
                string folderId = GarbeRenXml.GetAutodeskDocsSelFolderSettings(lspecfile);
                targetSolvedFolderId = APSTools.GetTargetSolvedFolderId(fi, hubId, projectId, folderId, SearchOption.TopDirectoryOnly);
            }
            catch (Exception ex)
            {
                ProjectData.SetProjectError(ex);
                Exception ex2 = ex;
                ExtApp.thisApp.sl.GarbeRenFailureMessages.Add(new FailureMessage(ex2.StackTrace, "Error encountered during cleanup process: " + ex2.Message));
                
                Logger.LogError(nameof(GetCleanupFolderId), ex2);
                ProjectData.ClearProjectError();
            }
            if (APSTools.IsError()) ExtApp.thisApp.sl.GarbeRenFailureMessages.Add(new FailureMessage("An error occurred during cleanup process.", "Error encountered during cleanup process: " + APSTools.GetErrorMessage()));

            return targetSolvedFolderId;
        }

        /// <summary>
        /// Trims each listed APS folder to the configured maximum number of solved projects. A
        /// maximum below 1 keeps everything and returns before any lookup. Folders that cannot be
        /// fetched are skipped. An exception stops the remaining folders and is recorded as a
        /// "Cleanup Attempts" failure in SolveHistory.xml beside the lspec file.
        /// </summary>
        public static void PerformVersionLimitCleanup(string lspecfile, System.Collections.Generic.List<System.String> folderIds)
        {
            Logger.LogDebug(nameof(SolveTools) + "." + nameof(PerformVersionLimitCleanup));
            try
            {
                var maxSlvProjToKeep = GarbeRenXml.GetAutodeskDocsMaxSolvedProjectsToKeepSettings(lspecfile);
                // limit of zero will keep all, so don't do anything 
                if (maxSlvProjToKeep < 1)
                    return;
                // we know it will be in the folder 
                string hubId = GarbeRenXml.GetAutodeskDocsSelHubSettings(lspecfile);
                string projectId = GarbeRenXml.GetAutodeskDocsSelProjectSettings(lspecfile);
                global::System.Collections.Generic.List<string>.Enumerator lj = folderIds.GetEnumerator();
                while (lj.MoveNext())
                {
                    System.String ls = lj.Current;

                    var jsolvedrjf = APSTools.GetAPSFolder(hubId, projectId, ls);
                    if (jsolvedrjf != null)
                    {
                        var bUps= APSTools.RemoveExcessAPSItems(lspecfile, jsolvedrjf, maxSlvProjToKeep);
                        // Each folder whose trim reports false gets its own new failed log, naming
                        // the folder and its id, which replaces ExtApp.thisApp.sl and is appended
                        // to the history.
                        if (!bUps)
                        {
                            ExtApp.thisApp.sl = new SolveLog(SolveRequest.None);
                            ExtApp.thisApp.sl.Failed = true;
                            ExtApp.thisApp.sl.ProjectFileName = "Cleanup Folder: " + jsolvedrjf.Name;
                            ExtApp.thisApp.sl.SolvedFilePath = "Folder Id:" + ls;
                            ExtApp.thisApp.sl.User = Environment.UserName;
                            // The APS error text is only added when there is one; otherwise the
                            // failed entry carries just the folder name and id.
                            if (!string.IsNullOrEmpty(APSTools.GetErrorMessage()))
                                ExtApp.thisApp.sl.GarbeRenFailureMessages.Add(new FailureMessage("An error occurred during cleanup process.", "Error encountered during cleanup process: " + APSTools.GetErrorMessage()));

                            var di = new System.IO.FileInfo(lspecfile).Directory;
                            ExtApp.thisApp.sl.UpdateSolveHistory(di.FullName + @"\SolveHistory.xml");
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                ProjectData.SetProjectError(ex);
                Exception ex2 = ex;
                ExtApp.thisApp.sl = new SolveLog(SolveRequest.None);
                ExtApp.thisApp.sl.Failed = true;
                ExtApp.thisApp.sl.ProjectFileName = "Cleanup Attempts";
                ExtApp.thisApp.sl.User = Environment.UserName;
                ExtApp.thisApp.sl.GarbeRenFailureMessages.Add(new FailureMessage(ex2.StackTrace, "Error encountered during cleanup process: " + ex2.Message));
                var di = new System.IO.FileInfo(lspecfile).Directory;
                ExtApp.thisApp.sl.UpdateSolveHistory(di.FullName + @"\SolveHistory.xml");
                
                Logger.LogError(nameof(PerformVersionLimitCleanup), ex2);
                ProjectData.ClearProjectError();
            }
        }

        /// <summary>
        /// Uploads sourceDoc as a cloud model to the configured hub and project. When folder is
        /// given, its id replaces the configured folder id. Missing ids throw ArgumentNullException
        /// inside the try, so the caller never sees it: like any upload error, it becomes a failed
        /// "Upload Attempts" entry in SolveHistory.xml beside the lspec file.
        /// </summary>
        public static void ExportSolvedCloudModel(global::System.String lspecfile, global::Autodesk.Revit.UI.UIApplication app, Autodesk.Revit.DB.Document sourceDoc, global::GarbeRen.Revit.AutoDesk_Platform_Services.Models.APSFolder folder = null, global::System.Boolean closeSolvedModel = true, global::System.Collections.Generic.List<global::System.String> listOfPublishedFiles = null)
        {
            Logger.LogDebug(nameof(SolveTools) + "." + nameof(ExportSolvedCloudModel));
            try
            {
                string hubId = GarbeRenXml.GetAutodeskDocsSelHubSettings(lspecfile);
                string projectId = GarbeRenXml.GetAutodeskDocsSelProjectSettings(lspecfile);
                string folderId = GarbeRenXml.GetAutodeskDocsSelFolderSettings(lspecfile);
                if (folder != null)
                    folderId = folder.Id;
                if (String.IsNullOrEmpty(hubId) || String.IsNullOrEmpty(projectId) || String.IsNullOrEmpty(folderId))
                {
                    throw (new System.ArgumentNullException("hubId, projectId, folderId", "The hubId, projectId, and folderId cannot be null or empty."));
                }

                UploadAsCloudModelForSolvedModelOnly(hubId, projectId, folderId, app, sourceDoc, false, closeSolvedModel, listOfPublishedFiles);
            }
            catch (Exception ex)
            {
                ProjectData.SetProjectError(ex);
                Exception ex2 = ex;
                ExtApp.thisApp.sl = new SolveLog(SolveRequest.None);
                ExtApp.thisApp.sl.Failed = true;
                ExtApp.thisApp.sl.ProjectFileName = "Upload Attempts";
                ExtApp.thisApp.sl.User = Environment.UserName;
                ExtApp.thisApp.sl.GarbeRenFailureMessages.Add(new FailureMessage(ex2.StackTrace, "Error uploading solved project: " + ex2.Message));
                var di = new System.IO.FileInfo(lspecfile).Directory;
                ExtApp.thisApp.sl.UpdateSolveHistory(di.FullName + @"\SolveHistory.xml");
               
                Logger.LogError(nameof(ExportSolvedCloudModel), ex2);
                ProjectData.ClearProjectError();
            }
        }
    }
}
