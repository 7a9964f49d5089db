/*
 * Runs the pieces of a lot solve job around the solved Revit models. It exports Xray data under a
 * temporarily switched database path, reads output settings, and copies the job folder into the
 * system temp folder. It then builds the option list, points each project file at the temp copy
 * and the solved folder, and fills project information from the job. After the solve it relinks
 * Revit links to the solved files, then copies results back, uploads to the cloud when asked, and
 * deletes the temp folder. Several steps share state through ref parameters and RevitProjectFile
 * paths, and lspecfile is redirected to the temp copy of garberen.xml.
 */
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;
using GarbeRen.Common;
using GarbeRen.Common.Models;
using GarbeRen.DataIsolation.DTOs;
using GarbeRen.Revit.AutoDesk_Platform_Services;
using GarbeRen.Revit.AutoDesk_Platform_Services.Models;
using GarbeRen.Revit.Views;
using Microsoft.VisualBasic.CompilerServices;
using PCON.Revit.API.Models;
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using WIC = System.Windows.Input.Cursors;
using FailureMessage = GarbeRen.Common.Models.FailureMessage;

namespace GarbeRen.Revit;

public sealed partial class SolveTools
{

    #region XrayCollect

    /// <summary>
    /// Does nothing unless Xray is installed. It writes the export to xmlStreamPath: with no option
    /// set it does a BIM pipeline export, otherwise an as-built export tagged with the option set.
    /// The previous database path is saved first and restored on both the success path and the
    /// failure path.
    /// </summary>
    public static void XrayCollect(Document doc, string xmlStreamPath, OptSet? ost, ProjectSettings ps)
    {
        Logger.LogDebug($"{nameof(SolveTools)}.{nameof(XrayCollect)}");

        /// Run Xray exporter if Xray is Installed.
        if (SettingTools.IsXrayInstalled())
        {
            /// Save Current database path 
            string cdb = PCON.Revit.API.Utils.getDatabasePath();

            /// Set database paths for Xray            
            
            try
            {
                // If the project's Xray database file is missing, the current database path stays
                // in use. A bad or null path makes FileInfo throw; that is logged and the export
                // still runs.
                if (new FileInfo(ps.XrayDatabase).Exists)
                    PCON.Revit.API.Utils.setDatabasePath(ps.XrayDatabase);
            }
            catch (Exception ex)
            {
                Logger.LogWarning(ex);
            }

            var houseCode = "";
            var houseName = "";

            /// Get house code and name
            try
            {
                houseCode = ProjectTools.GetXrayHouseCode(doc);
                houseName = ProjectTools.GetXrayHouseName(doc);
            }
            catch (Exception ex)
            {
                Logger.LogWarning(ex);
            }


            try
            {
                var uidoc = new UIDocument(doc);
                var uiapp = uidoc.Application;
                var collector = new PCON.Revit.API.ScanningEngine.ElementCollector();
                // FileMode.Create overwrites any existing file. The using declaration closes the
                // stream when the try block ends, before the database path is restored.
                using var fs = new FileStream(xmlStreamPath, FileMode.Create);

                if (ost is null)
                    collector.Collect_AsBIMPipelineXML(doc, fs);
                else
                {
                    // Each option selection becomes an OptionInformation with its code and name,
                    // and the set's name, code and description are copied onto the configuration.
                    var cfg = new PCON.Revit.API.Models.Configuration();
                    cfg.name = ost.Name;
                    var options = new List<OptionInformation>();
                    foreach (OptSel optSel in ost.OptSels)
                    {
                        options.Add(new OptionInformation { code = optSel.Code, description = optSel.Name });
                    }
                    cfg.options = options;
                    cfg.code = ost.Code;
                    cfg.description = ost.Description;
                    collector.Collect_AsBuilt_AsXML(doc, fs, options: cfg);
                }
            }
            catch (Exception ex)
            {
                // The path is restored before rethrowing, so a failed export does not leave the
                // Xray database active for later Revit calls.
                Logger.LogWarning(ex);
                /// Restore database path
                PCON.Revit.API.Utils.setDatabasePath(cdb);
                throw;
            }

            /// Restore database path
            PCON.Revit.API.Utils.setDatabasePath(cdb);
        }
    }

    #endregion

    #region ParseOutputSettings
    /// <summary>
    /// Results come back through the ref parameters. Conversions.ToBoolean is the Visual Basic
    /// runtime conversion, so text such as "True" or "False" is accepted. A value it cannot convert
    /// throws and moves control to the fallback below.
    /// </summary>
    private static void ParseOutputSettings(SolveLotDto solveLotJob, string JobName, DispatchNote dn,
        ref string OutputName, ref string OutputLocation, ref bool PublishDWF, ref bool PublishDWFx, ref bool PublishPDF)
    {
        Logger.LogDebug($"{nameof(SolveTools)}.{nameof(ParseOutputSettings)}");

        try
        {
            OutputName = solveLotJob.OutputName;
            OutputLocation = solveLotJob.OutputLocation;
            PublishDWF = Conversions.ToBoolean(solveLotJob.OutputDWF);
            PublishDWFx = Conversions.ToBoolean(solveLotJob.OutputDWFx);
            PublishPDF = Conversions.ToBoolean(solveLotJob.OutputPDF);
            Logger.LogTrace("Getting info from dispatch note job file",
                new Dictionary<string, string>
                {
                    { nameof(OutputName), OutputName },
                    { nameof(OutputLocation), OutputLocation },
                    { nameof(PublishDWF), PublishDWF.ToString() },
                    { nameof(PublishDWFx), PublishDWFx.ToString() },
                    { nameof(PublishPDF), PublishPDF.ToString() }
                });
        }
        catch (Exception ex)
        {
            // Any exception switches off all three publish flags and resets name and location to
            // the job name and job directory. This overwrites values already assigned before the
            // failure, so the outputs are never half taken from the job file.
            PublishDWF = false;
            PublishDWFx = false;
            PublishPDF = false;
            OutputName = JobName;
            OutputLocation = dn.JobDirectory.FullName;
            Logger.LogWarning(ex);
            Logger.LogTrace("Issue happens. Skip exporting",
                new Dictionary<string, string>
                {
                    { nameof(OutputName), OutputName },
                    { nameof(OutputLocation), OutputLocation },
                    { nameof(PublishDWF), PublishDWF.ToString() },
                    { nameof(PublishDWFx), PublishDWFx.ToString() },
                    { nameof(PublishPDF), PublishPDF.ToString() }
                });
        }
    }
    #endregion

    #region PrepareJobFolderAndOptions
    /// <summary>
    /// Example: job name "Lot12" gives tempPath = Path.GetTempPath() + "Lot12", because GetTempPath
    /// already ends with a separator. The exclusion lists and lspecfile are only read when the pull
    /// location exists. Otherwise the caller's ref values are passed to CopyJobFolder unchanged,
    /// and the job directory itself is copied.
    /// </summary>
    private static void PrepareJobFolderAndOptions(DispatchNote dn, SolveLotDto solveLotJob,
        ref string lspecfile, ref string tempPath, ref string sourcePath,
        ref List<DirectoryInfo> excludedFolders, ref List<FileInfo> excludedFiles)
    {
        Logger.LogDebug($"{nameof(SolveTools)}.{nameof(PrepareJobFolderAndOptions)}");

        string JobName = solveLotJob.JobName;
        tempPath = Path.GetTempPath() + JobName;

        if (string.IsNullOrEmpty(dn.PullLocation) || !Directory.Exists(dn.PullLocation))
            sourcePath = dn.JobDirectory.FullName;
        else
        {
            sourcePath = dn.PullLocation;
            lspecfile = Path.Combine(sourcePath, "garberen.xml");
            excludedFolders = GarbeRenXml.GetLotExcludeFolders(lspecfile);
            excludedFiles = GarbeRenXml.GetLotExcludeFilesAndFolders(lspecfile);
        }

        var failures = new List<FailureMessage>();
        Common.Tools.CopyJobFolder(sourcePath, tempPath, excludedFolders, ref failures, excludedFiles, lspecfile, true, null);

        // From here on lspecfile points at the copy in the temp folder, so later reads and saves
        // never touch the source garberen.xml.
        lspecfile = tempPath + "\\garberen.xml";
    }
    #endregion

    #region BuildOptionSelections
    /// <summary>
    /// Result order is the chosen options found in garberen.xml, then one entry per distinct option
    /// group they belong to, then ALWAYS, then MIRROR when mirroring. Options missing from
    /// garberen.xml are dropped without notice.
    /// </summary>
    private static List<OptSel> BuildOptionSelections(SolveLotDto solveLotJob, string lspecfile)
    {
        Logger.LogDebug($"{nameof(SolveTools)}.{nameof(BuildOptionSelections)}");

        List<OptSel> opts = new List<OptSel>();
        foreach (string item in solveLotJob.Options)
        {
            // The lookup is by code, using a blank probe built from the option string. A null
            // result means the code is not defined in garberen.xml.
            OptSel? opt = GarbeRenXml.GetOptSel(lspecfile, new OptSel(item, "", false));
            if (opt is not null)
                opts.Add(opt);
        }

        // Worked example: options A and B in group G and C in group H give [A, B, C, G, H,
        // ALWAYS]. Each group is added once because of the Where check, and options whose group
        // code is empty add no group entry.
        var requiredGroups = new List<OptSel>();
        foreach (OptSel eui in opts)
        {
            if (!string.IsNullOrEmpty(eui.OptGroup.Code))
            {
                var matchingOpts = requiredGroups.Where(x => x.Code == eui.OptGroup.Code);
                if (matchingOpts.Count() < 1)
                    requiredGroups.Add(new OptSel(eui.OptGroup.Code, "", false));

            }
        }
        foreach (var group in requiredGroups)
            opts.Add(group);

        opts.Add(new OptSel("ALWAYS", "", false));

        if (solveLotJob.Mirror)
            opts.Add(new OptSel("MIRROR", "", false));

        return opts;
    }
    #endregion

    #region PrepareRevitProjectFiles
    /// <summary>
    /// Example: FileName "House" with no SolvedFileName gives SourceFilePath tempPath\House.rvt and
    /// SolvedFilePath diSolved\House + SolvedExtension + ".rvt". A SolvedFileName that is already
    /// set is kept.
    /// </summary>
    private static void PrepareRevitProjectFiles(List<RevitProjectFile> RevitProjectFiles, string tempPath, DirectoryInfo diSolved)
    {
        Logger.LogDebug($"{nameof(SolveTools)}.{nameof(PrepareRevitProjectFiles)}");

        foreach (RevitProjectFile rpf in RevitProjectFiles)
        {
            rpf.SourceFilePath = tempPath + "\\" + rpf.FileName + ".rvt";
            if (string.IsNullOrEmpty(rpf.SolvedFileName))
                rpf.SolvedFileName = rpf.FileName;
            rpf.SolvedFilePath = diSolved.FullName + "\\" + rpf.SolvedFileName + GarbeRenDefaults.SolvedExtension + ".rvt";
        }
    }
    #endregion

    #region PrepareCloudJobFolder
    /// <summary>
    /// Hub, project and parent folder ids are read from garberen.xml at lspecfile and passed in
    /// that order. The job folder is created under the selected folder and named after the job.
    /// </summary>
    private static APSFolder? PrepareCloudJobFolder(string lspecfile, string JobName)
    {
        Logger.LogDebug($"{nameof(SolveTools)}.{nameof(PrepareCloudJobFolder)}");

        string selHubId = GarbeRenXml.GetAutodeskDocsSelHubSettings(lspecfile);
        string selProjectId = GarbeRenXml.GetAutodeskDocsSelProjectSettings(lspecfile);
        string selFolderId = GarbeRenXml.GetAutodeskDocsSelFolderSettings(lspecfile);

        // Returns null when the folder cannot be created. On success the new folder id replaces
        // the selected folder setting in garberen.xml, so later reads of that setting get the job
        // folder.
        var jobFolder = APSTools.CreateAPSJobFolder(selHubId, selProjectId, selFolderId, JobName);

        if (jobFolder is not null)
            GarbeRenXml.SaveAutodeskDocsSelFolderSettings(lspecfile, jobFolder.Id);
        
        return jobFolder;
    }
    #endregion

    #region SetProjectInfoFromJobFile
    /// <summary>
    /// Everything runs inside one transaction. Only ProjectDetailsFiles whose FileName matches
    /// rpf.FileName, ignoring case, are used. Each entry is written to the project information
    /// parameter of the same name, also ignoring case. Entries with no such parameter are skipped.
    /// A failed Set marks the solve log as failed, records a failure message and goes on, and the
    /// transaction is still committed, so the sets that succeeded are kept.
    /// </summary>
    private static void SetProjectInfoFromJobFile(Document docSolve, SolveLotDto solveLotJob, RevitProjectFile rpf)
    {
        Logger.LogDebug($"{nameof(SolveTools)}.{nameof(SetProjectInfoFromJobFile)}");

        using var _ = new Transaction(docSolve, "Save Project Details");
        _.Start();

        /// Get first project info by default
        var projectInfoCollector = new FilteredElementCollector(docSolve);
        projectInfoCollector.OfCategory(BuiltInCategory.OST_ProjectInformation);
        // The first ProjectInformation element in collector order is used.
        var projectInfo = projectInfoCollector.ElementAtOrDefault(0) as ProjectInfo;

        var allParams = projectInfo.GetOrderedParameters();

        foreach (ProjectDetailsFileDto projectDetailFile in solveLotJob.ProjectDetailsFiles)
        {
            if (string.Equals(projectDetailFile.FileName, rpf.FileName, StringComparison.OrdinalIgnoreCase))
            {
                foreach (ProjectDetailsCategoryDto category in projectDetailFile.ProjectDetails)
                {
                    foreach (ProjectDetailsEntryDto entry in category.Entries)
                    {
                        // If several parameters share the name, only the first in
                        // GetOrderedParameters order is set.
                        var projectParam = allParams.Where(p => string.Equals(p.Definition.Name, entry.Name, StringComparison.OrdinalIgnoreCase));
                        if (projectParam.ToList().Count > 0)
                        {
                            try
                            {
                                projectParam.ToList()[0].Set(entry.Value);
                            }
                            catch (Exception ex)
                            {
                                ExtApp.thisApp.sl.Failed = true;
                                ExtApp.thisApp.sl.GarbeRenFailureMessages.Add(new GarbeRen.Common.Models.FailureMessage(ex.Message, "Error populating project details."));
                                Logger.LogError("SolveLot", ex);
                            }
                        }
                    }
                }
            }
        }
        _.Commit();
    }
    #endregion

    #region RelinkRevitLinks
    /// <summary>
    /// Only top-level links with absolute paths are handled; nested links and relative or server
    /// paths are skipped. A link is reloaded when its file name, minus any trailing solved suffix,
    /// equals one of the job's project FileNames (case-sensitive). Example: a link to
    /// ...\Garage.rvt named "Garage.rvt" reloads from diSolved\Garage + SolvedExtension + ".rvt". A
    /// link whose path already contains the solved name reloads from diSolved with its type name as
    /// the file name.
    /// </summary>
    private static void RelinkRevitLinks(Document docSolve, DirectoryInfo diSolved, RevitProjectFile rpf,
        List<RevitProjectFile> RevitProjectFiles)
    {
        Logger.LogDebug($"{nameof(SolveTools)}.{nameof(RelinkRevitLinks)}");

        FilteredElementCollector fec = new FilteredElementCollector(docSolve);
        fec.OfClass(typeof(RevitLinkType));
        foreach (Element e in fec)
        {
            RevitLinkType type = (RevitLinkType)e;
            if (!type.IsExternalFileReference() || type.IsNestedLink)
                continue;

            ExternalFileReference r = type.GetExternalFileReference();
            if (r.PathType == PathType.Absolute)
            {
                string str = ModelPathUtils.ConvertModelPathToUserVisiblePath(r.GetAbsolutePath());
                string ImportedProjectName = Path.GetFileNameWithoutExtension(str);
                // Cutting at LastIndexOf removes only the final occurrence of the suffix, so a
                // base name that itself contains the suffix keeps the earlier part.
                if (ImportedProjectName.EndsWith(GarbeRenDefaults.SolvedExtension))
                    ImportedProjectName = ImportedProjectName.Substring(0, ImportedProjectName.LastIndexOf(GarbeRenDefaults.SolvedExtension));

                var found = from x in RevitProjectFiles where x.FileName == ImportedProjectName select x;

                if (found.Count() > 0)
                {
                    string fullname = "";
                    if (str.Contains(GarbeRenDefaults.SolvedExtension + ".rvt"))
                        fullname = diSolved.FullName + "\\" + type.Name;
                    else
                    {
                        fullname = diSolved.FullName + "\\" + type.Name.Replace(".rvt", GarbeRenDefaults.SolvedExtension + ".rvt");
                    }
                    try
                    {
                        // A failed reload is only logged, and the link keeps its previous target.
                        type.LoadFrom(ModelPathUtils.ConvertUserVisiblePathToModelPath(fullname), null);
                    }
                    catch (Exception ex)
                    {
                        Logger.LogWarning(ex);
                    }
                }
            }
        }
    }
    #endregion

    #region PostSolveCleanup
    /// <summary>
    /// The order of steps matters. The job directory is cleaned of everything except the job and
    /// published files, and only then are the temp contents copied back; the other way round, the
    /// clean would remove restored files. The temp folder is deleted last because later steps can
    /// still read from it, including the cloud model copy whose SourceFilePath was pointed into
    /// tempPath. Progress UI is touched only when not running on a server.
    /// </summary>
    private static void PostSolveCleanup(bool isServer, DispatchNote dn, string lspecfile, Document doc, string tempPath,
        List<string> listOfPublishedFiles, bool saveAsCloudModel, APSFolder jobFolder,
        UIApplication uiapp, List<RevitProjectFile> RevitProjectFiles, SolveMultipleProjectsProgress SolveMultipleProjectsProgress)
    {
        Logger.LogDebug($"{nameof(SolveTools)}.{nameof(PostSolveCleanup)}");

        if (!isServer)
            MoveGarberenJobXML(dn, lspecfile);

        PostOptionCleanUp(dn, GarbeRenXml.GetPostLotExcludeFilesAndFolders(lspecfile), doc, lspecfile, isServer, tempPath);

        if (saveAsCloudModel)
        {
            if (!isServer)
                SolveMultipleProjectsProgress.Message = "Uploading";

            ExportSolvedCloudModel(lspecfile, uiapp, doc, jobFolder, true, listOfPublishedFiles);
            // Xray output is uploaded only when the dispatch note asks for it and Xray is
            // installed on this machine.
            bool exportOutputXray = dn.ExportXray && SettingTools.IsXrayInstalled();
            UploadNonRevitFiles_LotJobSolve(uiapp, lspecfile, jobFolder,
                exportOutputXray, listOfPublishedFiles);
        }

        FileTools.CleanDirExceptJobAndPublished(dn.JobDirectory.FullName, listOfPublishedFiles);
        FileTools.CopyAll(tempPath, dn.JobDirectory.FullName);

        /// Cache the published files after restoring job directory
        CreateLocalCopyForSourceCloudModel_LotJobSolve(uiapp, dn, doc, RevitProjectFiles, isServer);

        // A null jobFolder means the cloud job folder could not be created, and the root job
        // folder upload is skipped.
        if (saveAsCloudModel && jobFolder is not null)
            UploadItemInRootJobFolder_LotJobSolve(uiapp, doc, dn, lspecfile, jobFolder);

        var td = new DirectoryInfo(tempPath);
        if (td.Exists)
            DeleteDirectoryRecursive(td);

        if (!isServer)
        {
            SolveMultipleProjectsProgress.Message = "";
            SolveMultipleProjectsProgress.IsSolving = false;

            // Elapsed time is measured against StartTime on the local clock.
            SolveMultipleProjectsProgress.ElapsedTime = DateTime.Now.Subtract(SolveMultipleProjectsProgress.StartTime);
            SolveMultipleProjectsProgress.WakeUp();
        }
    }
    #endregion

    #region DeleteDirectoryRecursive
    /// <summary>
    /// Works depth first: subfolders, then files, then the folder itself. Files that cannot be
    /// deleted are silently skipped. The folder delete then fails because the folder is not empty,
    /// and that failure is also swallowed, so leftovers remain without any error. Exceptions from
    /// GetDirectories or GetFiles are not caught and reach the caller.
    /// </summary>
    private static void DeleteDirectoryRecursive(DirectoryInfo di)
    {
        Logger.LogDebug($"{nameof(SolveTools)}.{nameof(DeleteDirectoryRecursive)}");

        /// Iterate through sub directories first
        DirectoryInfo[] arrDI = di.GetDirectories();
        for (int x = 0; x < arrDI.Length; x = checked(x + 1))
        {
            DirectoryInfo thisDir = arrDI[x];
            DeleteDirectoryRecursive(thisDir);
        }

        /// Delete files
        FileInfo[] arrFI = di.GetFiles();
        for (int x = 0; x < arrFI.Length; x = checked(x + 1))
        {
            FileInfo file = arrFI[x];
            try
            {
                file.Delete();
            }
            catch (Exception ex)
            { }
        }

        /// Delete directory
        try
        {
            di.Delete();
        }
        catch (Exception ex)
        { }
    }
    #endregion

    #region CreateLocalCopyForSourceCloudModel_LotJobSolve
    /// <summary>
    /// Handles only cloud models. On a server the source path is first reset to the local cache
    /// file. The file is copied to the job directory as FileName.rvt, overwriting any existing
    /// copy, and its read-only flag is cleared. It is then opened with detaching when workshared,
    /// and closed again. A failure for one file is logged and the remaining files are still
    /// processed.
    /// </summary>
    private static void CreateLocalCopyForSourceCloudModel_LotJobSolve(UIApplication app, DispatchNote dn, Document doc, List<RevitProjectFile> RevitProjectFiles, bool isServer)
    {
        Logger.LogDebug($"{nameof(SolveTools)}.{nameof(CreateLocalCopyForSourceCloudModel_LotJobSolve)}");

        foreach (RevitProjectFile rpf in RevitProjectFiles.Where(x => x.IsCloudModel))
        {
            try
            {
                /// Get APS Cache file path
                if (isServer)
                    ProjectTools.SetCloudModelLocalCacheFilepath(app, rpf, doc);

                /// Copy cache file to job directory
                FileInfo fi = new FileInfo(rpf.SourceFilePath);
                string outputPath = dn.JobDirectory.FullName + "\\" + rpf.FileName + ".rvt";
                fi.CopyTo(outputPath, true);

                FileTools.ClearReadOnlyAttribute(outputPath);

                Document? OpenedDoc = null;

                OpenedDoc = OpenAndDetachIfWorkshared(app, outputPath, true);

                CloseCurrentDocument(app, doc, OpenedDoc, false);

            }
            catch (Exception ex)
            {
                Logger.LogWarning(ex);
            }
        }
    }
    #endregion
}
