/*
 * Solves a lot job in Revit. SolveLot reads output settings from a dispatch note, copies the job
 * folder into the system temp folder and from then on works only on that copy. It builds option
 * selections and the list of Revit project files from the copied garberen.xml, points each file at
 * its path in the copy and at a target in a shared Solved folder, and creates a cloud job folder.
 * Each project file is then opened, given project details, optionally scanned into an Xray device
 * file, saved, relinked to solved siblings, uploaded and published in turn. Cleanup uploads what
 * remains for cloud lots, copies the temp copy back over the job directory, refreshes local copies
 * of cloud models and deletes the temp copy; each step reads paths or settings written by the step
 * before it.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Threading.Tasks;
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;
using Microsoft.VisualBasic.CompilerServices;
using PCON.Revit.API.Models;
using PCON.Revit.API.ScanningEngine;
using GarbeRen.Common;
using GarbeRen.Common.Models;
using GarbeRen.DataIsolation;
using GarbeRen.DataIsolation.DTOs;
using GarbeRen.PostHog;
using GarbeRen.Revit.AutoDesk_Platform_Services.Models;
using GarbeRen.Revit.Views;
using PCON.Revit;
using DateTime = System.DateTime;
using Exception = System.Exception;
using FailureMessage = GarbeRen.Common.Models.FailureMessage;
using Utils = PCON.Revit.API.Utils;

namespace GarbeRen.Revit
{
    public static partial class SolveTools
    {
        /// <summary>
        /// Writes an Xray element export of doc to xmlStreamPath while the scanning library
        /// temporarily points at the project's Xray database, and does nothing when Xray is not
        /// installed. With ost null it runs the BIM pipeline collection; otherwise it builds a
        /// Configuration from the option set and its selections and runs the as-built collection
        /// with it.
        /// </summary>
        public static void XrayCollect(Document doc, string xmlStreamPath, OptSet ost, ProjectSettings ps)
        {
            Logger.LogDebug($"{nameof(SolveTools)}.{nameof(XrayCollect)}");
            if (SettingTools.IsXrayInstalled())
            {
                // The library's current database path is saved so it can be put back on both the
                // success path and the failure path.
                string xrayDB = Utils.getDatabasePath();
                try
                {
                    // The project database is used only if the file exists; a null or malformed
                    // path makes the FileInfo constructor throw, which is logged and leaves the
                    // saved path in effect.
                    var xrayDatabaseFile = new FileInfo(ps.XrayDatabase);
                    if (xrayDatabaseFile.Exists)
                        Utils.setDatabasePath(ps.XrayDatabase);
                }
                catch (Exception ex)
                {
                    Logger.LogWarning(ex);
                }

                // Lookup failures are logged and leave the house code and name as empty strings.
                string houseCode = "";
                string houseName = "";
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
                    var uiDoc = new UIDocument(doc);
                    var uiApp = uiDoc.Application;
                    var eleCollector = new ElementCollector();
                    // FileMode.Create truncates an existing file, so each call replaces any
                    // earlier export at the same path.
                    using (var xrayFileXmlStream = new FileStream(xmlStreamPath, FileMode.Create))
                    {
                    // SolveProjectFileCore always passes null for ost, so lot solving takes this
                    // branch.
                    if (ost is null)
                    {
                        eleCollector.Collect_AsBIMPipelineXML(doc, xrayFileXmlStream, ElementCollector.OptionSupport.Built, true, false);
                    }
                    else
                    {
                        // Each selection in the option set becomes one OptionInformation, using
                        // its code and name as code and description, in the set's order.
                        var selections = new Configuration
                        {
                            name = ost.Name
                        };
                        var options = new List<OptionInformation>();
                        foreach (var optSel in ost.OptSels)
                        {
                            options.Add(new OptionInformation
                            {
                                code = optSel.Code,
                                description = optSel.Name
                            });
                        }

                        selections.options = options;
                        selections.code = ost.Code;
                        selections.description = ost.Description;
                        eleCollector.Collect_AsBuilt_AsXML(doc, xrayFileXmlStream, ElementCollector.OptionSupport.Built, selections);
                    }
                    }
                }
                catch (Exception ex)
                {
                    // The database path is restored before rethrowing so a failed collection does
                    // not leave the library on the project database.
                    Logger.LogWarning(ex);
                    Utils.setDatabasePath(xrayDB);
                    throw ex;
                }

                Utils.setDatabasePath(xrayDB);
            }
        }

        /// <summary>
        /// Runs a whole lot job and returns the paths that the upload steps collect in
        /// listOfPublishedFiles. isServer skips progress updates and moving the job XML;
        /// EmailAttachments is passed down to the per-file solve unchanged.
        /// </summary>
        public static async Task<List<string>> SolveLot(Autodesk.Revit.UI.UIApplication app, DispatchNote dn, bool isServer, SolveMultipleProjectsProgress SolveMultipleProjectsProgress, List<string> EmailAttachments)
        {
            Logger.LogDebug($"{nameof(SolveTools)}.{nameof(SolveLot)}");

            string JobName = null;
            string OutputName = null;
            string OutputLocation = null;
            bool PublishDWF = false;
            bool PublishDWFx = false;
            bool PublishPDF = false;
            string lspecfile = null;
            string tempPath = null;
            string sourcePath = null;
            var excludedFolders = new List<DirectoryInfo>();
            var excludedFiles = new List<FileInfo>();
            var rpfs = new List<RevitProjectFile>();
            var OptSels = new List<OptSel>();
            var RevitProjectFiles = new List<RevitProjectFile>();
            var listOfPublishedFiles = new List<string>();

            var solveLotJob = dn.SolveLotOptions;
            JobName = solveLotJob.JobName;

            // Output name, location and the three publish flags come from the job; if reading them
            // fails they fall back to the job name, the job directory and no publishing.
            ParseOutputSettings(solveLotJob, JobName, dn, ref OutputName, ref OutputLocation, ref PublishDWF, ref PublishDWFx, ref PublishPDF);

            // After this call lspecfile always points at garberen.xml inside the temporary copy,
            // so every later read and write of job settings works on the copy, not the source
            // folder.
            PrepareJobFolderAndOptions(dn, solveLotJob, ref lspecfile, ref tempPath, ref sourcePath, ref excludedFolders, ref excludedFiles);

            // Needs the copied garberen.xml in place, since option details are looked up there.
            OptSels = BuildOptionSelections(solveLotJob, lspecfile);

            // collect all rvtfiles in job
            RevitProjectFiles = solveLotJob.GetProjectFiles(tempPath, false, true);
            Logger.LogTrace("Revit files in job folder", new Dictionary<string, string>(){{ "Files", string.Join(";", RevitProjectFiles.Select(o => o.SourceFilePath).ToList())}}, new List<Type>(){ typeof(SolveTools)});

            // The active document stays open for the whole lot and is passed to the link check and
            // to every close step.
            var doc = app.ActiveUIDocument.Document;

            // Whether the active document is cloud based decides the upload path for the whole
            // lot: cloud uploads and the final job-folder upload happen only when it is.
            bool saveAsCloudModel = ProjectTools.IsDocCloudBased(doc);
            var jobDirectoryFI = new System.IO.FileInfo(lspecfile);

            // Solved is created in the parent of the temp job copy, beside it in the system temp
            // folder, so it is shared by lots and is not removed when the temp copy is deleted
            // during cleanup. CreateSubdirectory returns the folder if it already exists.
            var diSolved = jobDirectoryFI.Directory.Parent.CreateSubdirectory("Solved");
            
            // set all project filenames
            PrepareRevitProjectFiles(RevitProjectFiles, tempPath, diSolved);

            // pull from project files settings
            List<ProjectFile> sProjectFiles = new List<ProjectFile>();
            // With a named package only that package is solved and rpfs keeps a copy of the file
            // list for cleanup; without one all packages from garberen.xml are used and rpfs stays
            // empty, so cleanup then makes no local copies of cloud models.
            if (!string.IsNullOrEmpty(solveLotJob.Package))
            {
                rpfs = new List<RevitProjectFile>(RevitProjectFiles);
                ProjectFile pf = GarbeRenXml.GetBuildingPackageForLot(lspecfile, solveLotJob.Package);
                if (pf != null)
                {
                    sProjectFiles.Add(pf);
                }
                else
                {
                    Logger.LogError("Project Files in Solve Lot do not match loaded files. Check building package entires in Solve Lot tool.");
                }
            }
            else
            {
                sProjectFiles = GarbeRenXml.GetBuildingPackages(lspecfile);
            }

            // The cloud job folder is prepared whether or not the lot is cloud based, and may be
            // null when creation fails.
            APSFolder jobFolder = PrepareCloudJobFolder(lspecfile, JobName);

            // Solving is skipped, with an error logged, only when both lists are empty; cleanup
            // below runs either way, so the temp copy is still copied back and deleted.
            if (rpfs.Count == 0 && sProjectFiles.Count == 0)
            {
                Logger.LogError("Fatal error. Missing required information. Stopping solve lot.");
            }
            else
            {
                await SolveEachProjectFile(app, app, doc, solveLotJob, lspecfile, diSolved, RevitProjectFiles, OptSels, PublishDWF, PublishDWFx, PublishPDF, OutputName, OutputLocation, isServer, SolveMultipleProjectsProgress, EmailAttachments, saveAsCloudModel, jobFolder, dn, listOfPublishedFiles);
            }
            
            // The solved file list is cleared only after solving; rpfs still holds the same file
            // objects because it is a separate copy of the list made before the variable is nulled.
            sProjectFiles.Clear();
            RevitProjectFiles.Clear();
            RevitProjectFiles = null;

            // post settings
            PostSolveCleanup(isServer, dn, lspecfile, doc, tempPath, listOfPublishedFiles, saveAsCloudModel, jobFolder, app, rpfs, SolveMultipleProjectsProgress);

            return listOfPublishedFiles;
        }

        /// <summary>
        /// Conversions.ToBoolean accepts values such as "True", "false" or numeric strings like
        /// "1", and throws on anything it cannot convert. The catch then resets every output to no
        /// publishing, the job name and the job directory, so one bad flag also discards the values
        /// already read for the others.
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
                Logger.LogTrace("Getting info from dispatch note job file", new Dictionary<string, string>
                {
                    {"OutputName", OutputName},
                    {"OutputLocation", OutputLocation},
                    {"PublishDWF", PublishDWF.ToString()},
                    {"PublishDWFx", PublishDWFx.ToString()},
                    {"PublishPDF", PublishPDF.ToString()}
                });
            }
            catch (Exception ex)
            {
                PublishDWF = false;
                PublishDWFx = false;
                PublishPDF = false;
                OutputName = JobName;
                OutputLocation = dn.JobDirectory.FullName;
                Logger.LogWarning(ex);
                Logger.LogTrace("Issue happens. Skip exporting", new Dictionary<string, string>
                {
                    {"OutputName", OutputName},
                    {"OutputLocation", OutputLocation},
                    {"PublishDWF", PublishDWF.ToString()},
                    {"PublishDWFx", PublishDWFx.ToString()},
                    {"PublishPDF", PublishPDF.ToString()}
                });
            }
        }

        /// <summary>
        /// Picks the folder to copy from, copies it into a temp folder named after the job and
        /// leaves lspecfile pointing at the copied garberen.xml. When PullLocation is empty or
        /// missing, the job directory is copied, lspecfile keeps the value it came in with and no
        /// exclusions are read; otherwise exclusions come from the pull location's garberen.xml.
        /// </summary>
        private static void PrepareJobFolderAndOptions(DispatchNote dn, SolveLotDto solveLotJob,
            ref string lspecfile, ref string tempPath, ref string sourcePath, 
            ref List<DirectoryInfo> excludedFolders, ref List<FileInfo> excludedFiles)
        {
            Logger.LogDebug($"{nameof(SolveTools)}.{nameof(PrepareJobFolderAndOptions)}");
            
            string JobName = solveLotJob.JobName;

            // GetTempPath ends with a directory separator, so a job named Lot12 gives <temp>\Lot12
            // with no separator added here.
            tempPath = System.IO.Path.GetTempPath() + JobName;

            if (string.IsNullOrEmpty(dn.PullLocation) || !System.IO.Directory.Exists(dn.PullLocation))
            {
                sourcePath = dn.JobDirectory.FullName;
            }
            else
            {
                sourcePath = dn.PullLocation;
                lspecfile = System.IO.Path.Combine(sourcePath, "garberen.xml");
                excludedFolders = GarbeRenXml.GetLotExcludeFolders(lspecfile);
                excludedFiles = GarbeRenXml.GetLotExcludeFilesAndFolders(lspecfile);
            }
            var errors = new List<FailureMessage>();
            Common.Tools.CopyJobFolder(sourcePath, tempPath, excludedFolders, ref errors, excludedFiles, lspecfile);
            
            lspecfile = tempPath + @"\garberen.xml";
        }

        /// <summary>
        /// Turns the job's option codes into selections found in the copied garberen.xml, dropping
        /// codes not found there. Entries built from group codes follow the individual selections,
        /// then ALWAYS and, for mirrored lots, MIRROR. Example: options A and B, where only A
        /// belongs to group G, give A, B, an entry for G, then ALWAYS.
        /// </summary>
        private static List<OptSel> BuildOptionSelections(SolveLotDto solveLotJob, string lspecfile)
        {
            Logger.LogDebug($"{nameof(SolveTools)}.{nameof(BuildOptionSelections)}");

            var OptSels = new List<OptSel>();

            //Begin get selections based on SolveLotOptions
            foreach (string Option in solveLotJob.Options)
            {
                OptSel os = GarbeRenXml.GetOptSel(lspecfile, new OptSel(Option));
                if (os != null)
                    OptSels.Add(os);
            }

            List<OptSel> OptGroups = new List<OptSel>();
            foreach (OptSel os in OptSels)
            {
                // os.OptGroup is read without a null check, so every found selection must carry a
                // group object, even when its code is empty.
                if (! string.IsNullOrEmpty(os.OptGroup.Code))
                {
                    var groups = OptGroups.Where(o => string.Equals(o.OptGroup.Code, os.Code.ToString()));
                    if (groups.Count() < 1)
                        OptGroups.Add(new OptSel(os.OptGroup.Code));
                }
            }
            // Groups are appended only after the loop above, so the list being enumerated there is
            // not changed during enumeration.
            foreach (OptSel os in OptGroups)
                OptSels.Add(os);

            //End

            OptSels.Add(new OptSel("ALWAYS"));

            if (solveLotJob.Mirror)
                OptSels.Add(new OptSel("MIRROR"));

            return OptSels;
        }

        /// <summary>
        /// Points each file at its copy in the temp folder and at its target in Solved, changing
        /// the objects in place. A missing SolvedFileName defaults to FileName; e.g. House1 with no
        /// solved name gives &lt;temp job&gt;\House1.rvt as source and &lt;Solved&gt;\House1 plus
        /// SolvedExtension plus .rvt as target.
        /// </summary>
        private static void PrepareRevitProjectFiles(List<RevitProjectFile> RevitProjectFiles, string tempPath, DirectoryInfo diSolved)
        {
            Logger.LogDebug($"{nameof(SolveTools)}.{nameof(PrepareRevitProjectFiles)}");
            
            foreach (RevitProjectFile rpf in RevitProjectFiles)
            {
                rpf.SourceFilePath = tempPath + @"\" + rpf.FileName + ".rvt";

                if (String.IsNullOrEmpty(rpf.SolvedFileName))
                    rpf.SolvedFileName = rpf.FileName;

                rpf.SolvedFilePath = diSolved.FullName + @"\" + rpf.SolvedFileName + GarbeRenDefaults.SolvedExtension + ".rvt";
            }
        }

        /// <summary>
        /// Reads the selected hub, project and parent folder ids from the copied garberen.xml and
        /// creates a folder named after the job under them. On success the new folder's id is saved
        /// into that same file, replacing the folder setting in the copy, so later reads of the
        /// setting see the job folder.
        /// </summary>
        private static APSFolder PrepareCloudJobFolder(string lspecfile, string JobName)
        {
            Logger.LogDebug($"{nameof(SolveTools)}.{nameof(PrepareCloudJobFolder)}");
            
            string sHubId = GarbeRenXml.GetAutodeskDocsSelHubSettings(lspecfile);
            string sProjectId = GarbeRenXml.GetAutodeskDocsSelProjectSettings(lspecfile);
            string sParentFolderId = GarbeRenXml.GetAutodeskDocsSelFolderSettings(lspecfile);

            APSFolder jobFolder = APSTools.CreateAPSJobFolder(sHubId, sProjectId, sParentFolderId, JobName);
            if (jobFolder != null)
                GarbeRenXml.SaveAutodeskDocsSelFolderSettings(lspecfile, jobFolder.Id);
            
            return jobFolder;
        }

        /// <summary>
        /// Solves the files one after another, awaiting each before starting the next; app and
        /// uiapp receive the same object from SolveLot.
        /// </summary>
        private static async Task SolveEachProjectFile(Autodesk.Revit.UI.UIApplication app, Autodesk.Revit.UI.UIApplication uiapp, Document doc,
            SolveLotDto solveLotJob, string lspecfile, DirectoryInfo diSolved,
            List<RevitProjectFile> RevitProjectFiles, List<OptSel> OptSels,
            bool PublishDWF, bool PublishDWFx, bool PublishPDF,
            string OutputName, string OutputLocation, bool isServer,
            SolveMultipleProjectsProgress SolveMultipleProjectsProgress, List<string> EmailAttachments,
            bool saveAsCloudModel, APSFolder jobFolder, DispatchNote dn, List<string> listOfPublishedFiles)
        {
            Logger.LogDebug($"{nameof(SolveTools)}.{nameof(SolveEachProjectFile)}");
            
            Document tempDoc = null;

            int nLoop = 0;
            foreach (RevitProjectFile rpf in RevitProjectFiles)
            {
                nLoop += 1;

                // Example: the second of three files shows "Solving project 2 of 3 (66%)", since
                // 2/3*100 is truncated by the int cast.
                if (! isServer && SolveMultipleProjectsProgress != null)
                    SolveMultipleProjectsProgress.Message = $"Solving project {nLoop} of {RevitProjectFiles.Count} ({(int)(((double)nLoop / RevitProjectFiles.Count) * 100)}%)";

                Document masterCoordinationDocument = null;

                // Only the first file collects details, and its upload is deferred by default.
                bool CollectDetails = nLoop == 1;      
                bool isUploadDeferred = CollectDetails;

                // if this is a local project, and there are links - we postpone the upload to the end, so master coordination model is uploaded after all the slaves
                // otherwise - the master coordination model stays on the queue to be uploaded - and since it is simultaneous link mode update - the cloud process will be waiting for the slaves to be uploaded and it will be restarted for each slave - which will take long time
                if (! saveAsCloudModel && uiapp.Application.UseSimultaneousLinkModeUpdate)
                {
                    // check if there are any links
                    var allLinks = SimultaneousLinkIterations.GetAllLinkedModelsChain(tempDoc ?? doc, new HashSet<string>());
                    // tempDoc is still null at this point, so the chain is read from the active
                    // document and gives the same result for every file in the loop.
                    if (allLinks.Count > 0)
                        isUploadDeferred = true;
                }

                // masterCoordinationDocument is null for every call, and the assignment inside
                // SolveProjectFileCore does not reach back to this variable.
                await SolveProjectFileCore(app, uiapp, doc, solveLotJob, lspecfile, diSolved, rpf,
                    OptSels, PublishDWF, PublishDWFx, PublishPDF,
                    OutputName, OutputLocation, isServer,
                    EmailAttachments, saveAsCloudModel,
                    jobFolder, dn, masterCoordinationDocument,
                    CollectDetails, isUploadDeferred, listOfPublishedFiles);
            }
        }

        /// <summary>
        /// Solves one project file. The order matters: project details are written before the first
        /// save, links are repointed to solved files before upload, and a second save follows the
        /// upload before publishing and closing.
        /// </summary>
        private static async Task SolveProjectFileCore(Autodesk.Revit.UI.UIApplication app, Autodesk.Revit.UI.UIApplication uiapp, Document doc,
            SolveLotDto solveLotJob, string lspecfile, DirectoryInfo diSolved,
            RevitProjectFile rpf, List<OptSel> OptSels,
            bool PublishDWF, bool PublishDWFx, bool PublishPDF,
            string OutputName, string OutputLocation, bool isServer,
            List<string> EmailAttachments, bool saveAsCloudModel,
            APSFolder jobFolder, DispatchNote dn, Document masterCoordinationDocument,
            bool CollectDetails, bool isUploadDeferred, List<string> listOfPublishedFiles)
        {
            Logger.LogDebug($"{nameof(SolveTools)}.{nameof(SolveProjectFileCore)}");

            DateTime tstamp = DateTime.Now;

            string tempDoc = rpf.SourceFilePath;
            // ExportWorksharingFile returns a path that replaces the source path, and docSolve is
            // then opened from that path.
            tempDoc = ExportWorksharingFile(app, ReuseOrRecreateDocument(app, null, tempDoc, true), doc);
            Document docSolve = ReuseOrRecreateDocument(app, masterCoordinationDocument, tempDoc, false);
            if (masterCoordinationDocument == null)
                masterCoordinationDocument = docSolve;

            PostHogCalls.Post(PostHogEvents.solvedGarbeRenFile);

            SetProjectInfoFromJobFile(docSolve, solveLotJob, rpf);

            PostHogCalls.Post(PostHogEvents.solvedXrayProjectFile);

            // Xray collection needs the dispatch note flag, an installed Xray, an output name or
            // location, and a database path in the job; if any is missing it is skipped with
            // nothing logged.
            if (dn.ExportXray && SettingTools.IsXrayInstalled())
            {
                // Non-empty job values override the name and location passed in.
                if (!string.IsNullOrEmpty(solveLotJob.OutputName))
                    OutputName = solveLotJob.OutputName;
                if (!string.IsNullOrEmpty(solveLotJob.OutputLocation))
                    OutputLocation = solveLotJob.OutputLocation;

                // Collection runs if either value is set; the other one is left null when it is
                // null.
                if (!string.IsNullOrEmpty(OutputName) || !string.IsNullOrEmpty(OutputLocation))
                {
                    OutputName = OutputName?.Trim();
                    OutputLocation = OutputLocation?.Trim();

                    // The export goes to one fixed file in the temp folder, so each solved file
                    // overwrites the previous file's export.
                    string xmlStreamPath = Path.GetTempPath() + "xraydevices.pbf";
                    ProjectSettings ps = new ProjectSettings();
                    ps.XrayDatabase = solveLotJob.XrayDatabase;
                    if (!string.IsNullOrEmpty(ps.XrayDatabase))
                    {
                        XrayCollect(docSolve, xmlStreamPath, null, ps);
                    }
                }
            }

            // Saved before relinking so the committed project details are on disk before links
            // change.
            docSolve.Save();

            // Link candidates are read from the copied job folder, the directory holding
            // lspecfile.
            RelinkRevitLinks(docSolve, diSolved, rpf, solveLotJob.GetProjectFiles(Path.GetDirectoryName(lspecfile), false, true));

            // docSolve is passed by ref, so the save and publish steps below act on whatever
            // document the upload leaves in it.
            var modelPath = UploadSolvedRevitFile_LotJobSolve(diSolved, rpf, OptSels, app, ref docSolve, masterCoordinationDocument, saveAsCloudModel, jobFolder, isUploadDeferred, listOfPublishedFiles);

            docSolve.Save();

            PublishOutputAsPdfDwgDwfx_LotJobSolve(PublishPDF, PublishDWF, PublishDWFx, docSolve, isServer, OutputName, OutputLocation, rpf);

            // CollectDetails, true only for the first file, is passed on to the close step.
            CloseCurrentDocument(app, doc, docSolve, CollectDetails);
        }

        /// <summary>
        /// Writes project information parameters for the file from the job's project details. A
        /// details file matches when its FileName equals the lower-cased project file name in a
        /// case-sensitive compare, so names stored with capitals never match. A parameter is picked
        /// when its definition name equals the category name and its parameter group text equals
        /// the entry name, and the first such match gets the entry value.
        /// </summary>
        private static void SetProjectInfoFromJobFile(Document docSolve, SolveLotDto solveLotJob, RevitProjectFile rpf)
        {
            Logger.LogDebug($"{nameof(SolveTools)}.{nameof(SetProjectInfoFromJobFile)}");
            
            using (var trans = new Transaction(docSolve, "Save Project Details"))
            {
                trans.Start();
                FilteredElementCollector collector = new FilteredElementCollector(docSolve);
                collector.OfCategory(BuiltInCategory.OST_ProjectInformation);
                ProjectInfo projectInfo = (ProjectInfo)collector.ElementAtOrDefault(0);
                IList<Parameter> parms = projectInfo.GetOrderedParameters();
                foreach (ProjectDetailsFileDto pdf in solveLotJob.ProjectDetailsFiles)
                {
                    if (string.Compare(pdf.FileName, rpf.FileName.ToLower()) == 0)
                    {
                        foreach (ProjectDetailsCategoryDto pdc in pdf.ProjectDetails)
                        {
                            foreach (ProjectDetailsEntryDto pde in pdc.Entries)
                            {
                                var param = parms.Where(o => o.Definition.Name == pdc.Name && o.Definition.ParameterGroup.ToString() == pde.Name).ToList();
                                if (param.Count > 0)
                                {
                                    try
                                    {
                                        param[0].Set(pde.Value);
                                    }
                                    catch (Exception ex)
                                    {
                                        // A failed Set marks the shared solve log as failed and
                                        // records a message, but the loop goes on and the
                                        // transaction still commits the values that did succeed.
                                        ExtApp.thisApp.sl.Failed = true;
                                        ExtApp.thisApp.sl.GarbeRenFailureMessages.Add(new FailureMessage(ex.Message, "Error populating project details."));
                                        Logger.LogError(nameof(GarbeRen.Revit.SolveTools.SolveLot), ex);
                                    }
                                }
                            }
                        }
                    }
                }
                trans.Commit();
            }
        }

        /// <summary>
        /// Repoints each top-level link with an absolute path to its solved copy in diSolved, when
        /// the link's file name, stripped of the solved suffix, matches a project file in the job.
        /// Example: links to House2 and to House2 plus SolvedExtension both match House2, and the
        /// new path is built from the link type's element name in the Solved folder.
        /// </summary>
        private static void RelinkRevitLinks(Document docSolve, DirectoryInfo diSolved, RevitProjectFile rpf, List<RevitProjectFile> RevitProjectFiles)
        {
            Logger.LogDebug($"{nameof(SolveTools)}.{nameof(RelinkRevitLinks)}");
            
            FilteredElementCollector docCollector = new FilteredElementCollector(docSolve);
            docCollector.OfClass(typeof(RevitLinkType));
            foreach (Element e in docCollector)
            {
                var rlt = (RevitLinkType)e;
                if (rlt.IsExternalFileReference() && !rlt.IsNestedLink)
                {
                    ExternalFileReference efr = rlt.GetExternalFileReference();
                    if (efr.PathType == PathType.Absolute)
                    {
                        string s = ModelPathUtils.ConvertModelPathToUserVisiblePath(efr.GetAbsolutePath());
                        string sfileName = Path.GetFileNameWithoutExtension(s);
                        // LastIndexOf removes only the final occurrence of the suffix.
                        if (sfileName.EndsWith(GarbeRenDefaults.SolvedExtension))
                            sfileName = sfileName.Substring(0, sfileName.LastIndexOf(GarbeRenDefaults.SolvedExtension));

                        var linkSourceFiles = RevitProjectFiles.Where(o => o.FileName == sfileName);
                        
                        if (linkSourceFiles.Count() > 0)
                        {
                            string sNewPath = "";
                            if (s.Contains(GarbeRenDefaults.SolvedExtension + ".rvt"))
                                sNewPath = diSolved.FullName + @"\" + e.Name;
                            else
                                sNewPath = diSolved.FullName + @"\" + e.Name.Replace(".rvt", GarbeRenDefaults.SolvedExtension + ".rvt");

                            // A load failure is logged and the remaining links are still
                            // processed.
                            try
                            {
                                rlt.LoadFrom(ModelPathUtils.ConvertUserVisiblePathToModelPath(sNewPath), null);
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
        /// Runs once after all files. It moves the job XML on workstations, applies post-solve
        /// exclusions and, for cloud lots, uploads the solved models and other files. The job
        /// directory is then cleaned except for published files and refilled from the temp copy,
        /// local cloud copies are made, the job copy is uploaded, and the temp copy is deleted last
        /// because the earlier steps read from it.
        /// </summary>
        private static void PostSolveCleanup(bool isServer, DispatchNote dn, string lspecfile, Document doc,
            string tempPath, List<string> listOfPublishedFiles, bool saveAsCloudModel, APSFolder jobFolder,
            Autodesk.Revit.UI.UIApplication uiapp, List<RevitProjectFile> RevitProjectFiles,
            SolveMultipleProjectsProgress SolveMultipleProjectsProgress)
        {
            Logger.LogDebug($"{nameof(SolveTools)}.{nameof(PostSolveCleanup)}");
            
            if (!isServer)
                MoveGarberenJobXML(dn, lspecfile);
            PostOptionCleanUp(dn, GarbeRenXml.GetPostLotExcludeFilesAndFolders(lspecfile), doc, lspecfile, isServer, tempPath);

            if (saveAsCloudModel)
            {
                if (!isServer)
                    SolveMultipleProjectsProgress.Message = "Uploading";
                ExportSolvedCloudModel(lspecfile, uiapp, doc , jobFolder, true, listOfPublishedFiles);
                bool exportXray = dn.ExportXray && SettingTools.IsXrayInstalled();
                UploadNonRevitFiles_LotJobSolve(uiapp, lspecfile, jobFolder, exportXray, listOfPublishedFiles);
            }

            // Cleaning must come before CopyAll so the job directory ends up holding the temp copy
            // plus the published files.
            FileTools.CleanDirExceptJobAndPublished(dn.JobDirectory.FullName, listOfPublishedFiles);
            FileTools.CopyAll(tempPath, dn.JobDirectory.FullName);

            // update the local projects with the cloud model
            CreateLocalCopyForSourceCloudModel_LotJobSolve(uiapp, dn, doc, RevitProjectFiles, isServer);

            // upload the job copy back to the job folder
            if (saveAsCloudModel && jobFolder != null)
                UploadItemInRootJobFolder_LotJobSolve(uiapp, doc, dn, lspecfile, jobFolder);

            var diTempPath = new DirectoryInfo(tempPath);
            if (diTempPath.Exists)
                DeleteDirectoryRecursive(diTempPath);

            // On workstations the progress object is cleared, given the elapsed time since its
            // StartTime, and woken.
            if (! isServer)
            {
                SolveMultipleProjectsProgress.Message = "";
                SolveMultipleProjectsProgress.IsSolving = false;
                SolveMultipleProjectsProgress.ElapsedTime = DateTime.Now.Subtract(SolveMultipleProjectsProgress.StartTime);
                SolveMultipleProjectsProgress.WakeUp();
            }
        }
        
        /// <summary>
        /// Deletes depth first: subfolders, then files, then the folder itself. Every delete error
        /// is swallowed, so a locked file stays in place, along with its parent folders, and
        /// nothing is reported.
        /// </summary>
        private static void DeleteDirectoryRecursive(DirectoryInfo di)
        {
            Logger.LogDebug($"{nameof(SolveTools)}.{nameof(DeleteDirectoryRecursive)}");
            
            var aDir = di.GetDirectories();
            foreach (DirectoryInfo diSub in aDir)
            {
                DeleteDirectoryRecursive(diSub);
            }
            var aFile = di.GetFiles();
            // For an empty folder loopTo is -1 and the loop body does not run.
            for (int nFile = 0, loopTo = checked(aFile.Length - 1); nFile <= loopTo; nFile++)
            {
                FileInfo fi = aFile[nFile];
                try
                {
                    fi.Delete();
                }
                catch (Exception)
                {
                }
            }
            try
            {
                di.Delete();
            }
            catch (Exception)
            {
            }
        }

        /// <summary>
        /// For each cloud model in the list, copies its source file into the job directory as
        /// FileName.rvt, overwriting any existing file and clearing read-only, then opens it,
        /// detaching if it is workshared, and closes it again. On a server the local cache path is
        /// set first. A failure for one model is logged and the rest still run.
        /// </summary>
        private static void CreateLocalCopyForSourceCloudModel_LotJobSolve(Autodesk.Revit.UI.UIApplication app, DispatchNote dn, Document doc, List<RevitProjectFile> RevitProjectFiles, bool isServer)
        {
            Logger.LogDebug($"{nameof(SolveTools)}.{nameof(CreateLocalCopyForSourceCloudModel_LotJobSolve)}");

            foreach (RevitProjectFile rpf in RevitProjectFiles.Where(x => x.IsCloudModel))
            {
                try
                {
                    if (isServer)
                        ProjectTools.SetCloudModelLocalCacheFilepath(app, rpf, doc);

                    FileInfo orFI = new FileInfo(rpf.SourceFilePath);
                    string target = dn.JobDirectory.FullName + @"\" + rpf.FileName + ".rvt";
                    orFI.CopyTo(target, true);
                    FileTools.ClearReadOnlyAttribute(target);

                    Document newDoc = null;

                    newDoc = OpenAndDetachIfWorkshared(app, target, true);
                    
                    CloseCurrentDocument(app, doc, newDoc, false);
                } catch (Exception ex)
                {
                    Logger.LogWarning(ex);
                }
            }
        }
    }
}
