/*
 * Carries solve settings for a Revit external-event handler in public fields, and for multi-family
 * solves builds a strip drawing that links each solved unit model side by side.
 * AssembleStripDrawing drives that path: it checks that there is one solved unit per unit tab,
 * runs template routines around the linking, writes project information, saves, stores the solve
 * data in the document and publishes outputs. Other helpers copy general settings onto units,
 * create output folders, collect option selections, compute solved file paths and unload links in
 * open documents that point at files about to be solved. Most methods read GeneralInfo and Units,
 * so both must be set before any of them runs.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Linq;
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;
using GarbeRen.Common;
using GarbeRen.Common.Models;
using GarbeRen.Common.ViewModels;
using GarbeRen.Revit.Models;
using GarbeRen.Revit.ViewModels;
using GarbeRen.Revit.Views;
using FailureMessage = GarbeRen.Common.Models.FailureMessage;

namespace GarbeRen.Revit
{
    public partial class SolveHandler : IExternalEventHandler
    {
        /// <summary>
        /// The four output lists are created once here and are readonly, so every publish step in
        /// the handler's lifetime appends to the same instances.
        /// </summary>
        public SolveHandler()
        {
            OutputCategory = GarbeRenDefaults.OptionSetsCategory;
            AssembledOutputFiles = new List<string>();
            UnitOutputFiles = new List<string>();
            AssembledConnectOutputFiles = new List<string>();
            UnitConnectOutputFiles = new List<string>();
        }

        /// <summary>
        /// Compared with SolveRequest.EditMultiFamily in AssembleStripDrawing to decide between
        /// rebuilding an existing strip drawing and assembling a new one.
        /// </summary>
        public SolveRequest request;
        string _lspecFile;
        public string lspecFile
        {
            get
            {
                return _lspecFile;
            }
            set
            {
                // Every assignment re-initializes the XML data access with the new value, even
                // when the same path is set again.
                _lspecFile = value;
                GarbeRenXml.garbeRenXmlStateService.InitializeGarbeRenXmlDataAccess(value);
            }
        }

        public string SolveFilePath;
        // AdvSolve metadata
        public List<OptSel> OptSels;
        public List<OptSet> OptSets;
        public List<RevitProjectFile> SelProjectFiles;
        public DispatchNote dn;
        public List<ViewModel> ExportViews;
        public bool ExportFBX, ExportIFC, ExportXray;
        public string OutputCategory;
        public bool ExportPDF, ThreeD, ThreeDActiveView, ThreeDSelViews, ThreeDAndPlans;
        public List<ViewModel> ViewPlans, ViewElevs;
        public bool Mirror, ExecRoutines;
        public List<Element> SelElems;

        // MultiFamily metadata
        public List<UnitTabViewModel> Units;
        public GeneralTabViewModel GeneralInfo;
        public MultiFamilySolveData OriginalSolveData;
        public List<ScopeBoxOpt> ScopeBoxOpts;
        public SolveInPlaceProgressPartial SolveInPlaceProgressPartial;
        public ReverseSolveInPlaceProgress ReverseSolveInPlaceProgress;
        public SolveInPlaceProgress SolveInPlaceProgress;
        public SolveProjectProgress SolveProjectProgress;
        public SolveMultipleProjectsProgress SolveMultipleProjectsProgress;
        public SolveOptionSetsProgress SolveOptionSetsProgress;
        public SolveMultiFamilyProgressViewModel SolveMultiFamilyProgress;

        // Publish metadata
        public readonly List<string> AssembledOutputFiles;
        public readonly List<string> UnitOutputFiles;
        public readonly List<string> AssembledConnectOutputFiles;
        public readonly List<string> UnitConnectOutputFiles;

        // Temp working lists
        public List<ScopeBoxOpt> _ScopeBoxOpts;
        public List<ScopeBoxOpt> _FalseSBOSs;
        public List<ElementId> _deletedElements;

        public bool CloudModel;

        public const string MasterSuffix = "_Master";
        const string UnitSettingsSuffix = " Settings";
        /// <summary>
        /// Returns the open document whose PathName matches the given path, ignoring case; invalid
        /// documents are skipped, and a blank path or no match returns null.
        /// </summary>
        private Document FindOpenDocument(UIApplication app, string filePath)
        {
            Logger.LogDebug($"{nameof(SolveHandler)}.{nameof(FindOpenDocument)}");
            if (string.IsNullOrWhiteSpace(filePath)) return null;
            foreach (Document candidate in app.Application.Documents)
            {
                if (!candidate.IsValidObject) continue;
                if (string.Equals(candidate.PathName, filePath, StringComparison.OrdinalIgnoreCase))
                {
                    return candidate;
                }
            }

            return null;
        }

        /// <summary>
        /// Unloads each top-level external link in the strip drawing. Nested link types are
        /// skipped. A link that fails to unload is logged and the loop moves on to the next one.
        /// </summary>
        private void UnloadStripLinks(Document stripDoc)
        {
            Logger.LogDebug($"{nameof(SolveHandler)}.{nameof(UnloadStripLinks)}");

            FilteredElementCollector collector = new FilteredElementCollector(stripDoc);
            collector.OfClass(typeof(RevitLinkType));
            foreach (RevitLinkType linkType in collector)
            {
                if (linkType.IsExternalFileReference() == false)
                {
                    continue;
                }

                if (linkType.IsNestedLink)
                {
                    continue;
                }

                try
                {
                    linkType.Unload(null);
                }
                catch (Exception ex)
                {
                    Logger.LogWarning($"{nameof(SolveHandler)}: Failed to unload link '{linkType.Name}' from the strip drawing - {ex.Message}");
                    Logger.LogWarning(ex);
                }
            }
        }

        /// <summary>
        /// Saves the strip drawing into the folder JobLocation\JobName under its current file name
        /// and returns the path it now lives at, so callers must use the return value. For example,
        /// with C:\Old\Strip.rvt, JobLocation D:\Jobs and JobName A, the target is
        /// D:\Jobs\A\Strip.rvt.
        /// </summary>
        private string RelocateStripDrawing(Document stripDoc, string currentPath)
        {
            Logger.LogDebug($"{nameof(SolveHandler)}.{nameof(RelocateStripDrawing)}");

            if (string.IsNullOrWhiteSpace(GeneralInfo.JobLocation) || string.IsNullOrWhiteSpace(GeneralInfo.JobName))
            {
                Logger.LogWarning($"{nameof(SolveHandler)}: The edited job has no location or no name, so the strip drawing stays at '{currentPath}'.");
                return currentPath;
            }

            // A cloud model or an unsaved document has no local file to relocate, so its current
            // path is returned unchanged.
            if (stripDoc.IsModelInCloud || string.IsNullOrWhiteSpace(currentPath))
            {
                Logger.LogWarning($"{nameof(SolveHandler)}: The strip drawing is not a saved local file, so it stays where it is.");
                return currentPath;
            }

            string targetDirectory = Path.Combine(GeneralInfo.JobLocation, GeneralInfo.JobName);
            string targetPath = Path.Combine(targetDirectory, new FileInfo(currentPath).Name);

            // When the drawing is already in the target folder, returning early avoids a SaveAs
            // onto its own file.
            if (string.Equals(targetPath, currentPath, StringComparison.OrdinalIgnoreCase))
            {
                return currentPath;
            }

            try
            {
                if (Directory.Exists(targetDirectory) == false)
                {
                    Directory.CreateDirectory(targetDirectory);
                }

                // Save the strip drawing at its new location; the old file stays on disk.
                SaveAsOptions options = new SaveAsOptions();
                // Any file already at the target path is replaced.
                options.OverwriteExistingFile = true;
                stripDoc.SaveAs(targetPath, options);

                Logger.LogWarning($"{nameof(SolveHandler)}: Moved the strip drawing to '{targetPath}'. The copy at '{currentPath}' was left behind.");
                return targetPath;
            }
            catch (Exception ex)
            {
                // A failed move is reported to the user and the original path is returned, so the
                // caller keeps working with the file that was not moved.
                ExtApp.thisApp.sl.GarbeRenFailureMessages.Add(new FailureMessage(ex.StackTrace, $"Could not move the strip drawing into the renamed job folder"));
                Logger.LogDebug("Failed to move the strip drawing. Exception: " + ex.Message);
                Logger.LogWarning(ex);
                return currentPath;
            }
        }

        /// <summary>
        /// Builds or rebuilds the strip drawing from listOfMfu, which must line up index for index
        /// with Units. Steps run in this order: pre-solve routines, link removal when editing, unit
        /// linking, post-solve routines, project information, save, solve data persistence,
        /// publishing.
        /// </summary>
        private void AssembleStripDrawing(Document stripDoc, string solvedFilePath, string outputAssembledProject, List<MultiFamilyUnit> listOfMfu, MultiFamilySolveContext context, bool saveAsCloudModel)
        {
            Logger.LogDebug($"{nameof(SolveHandler)}.{nameof(AssembleStripDrawing)}");
            bool editExistingStrip = this.request == SolveRequest.EditMultiFamily;
            // Only a new solve can be marked Remote. An edit is always recorded as Local, even
            // when the remote flag is set.
            string solveOrigin = (!editExistingStrip && GeneralInfo.IsSolveOnLspRemote) ? "Remote" : "Local";

            int availableUnitCount = listOfMfu == null ? 0 : listOfMfu.Count;
            // LinkUnitsIntoStrip indexes listOfMfu by each unit's position in Units. A count
            // mismatch, such as a null list (0 of 3), would misplace units or throw, so the method
            // returns before touching the document.
            if (availableUnitCount != Units.Count)
            {
                Logger.LogWarning($"{nameof(SolveHandler)}: Cannot assemble the strip drawing - {availableUnitCount} of {Units.Count} units are available. Leaving it unchanged.");
                if (ExtApp.thisApp.sl != null)
                    ExtApp.thisApp.sl.GarbeRenFailureMessages.Add(new FailureMessage("", $"Cannot assemble the strip drawing: {availableUnitCount} of {Units.Count} units are available."));
                return;
            }

            // The routines file is read from garberen.xml in the assembly template's folder. If
            // that file is missing, no routines run in any phase.
            string templateFolder = new FileInfo(GeneralInfo.AssemblyTemplate).Directory.FullName;
            string templateSettingsFilePath = Path.Combine(templateFolder, "garberen.xml");

            List<RevitSolveRoutine> templateSolveRoutines = new List<RevitSolveRoutine>();
            // OptSels is replaced by a list holding only ALWAYS, which discards any earlier
            // selections on the handler. The routines and the publish step then see only this one
            // option.
            OptSels = new List<OptSel>();
            OptSels.Add(new OptSel("ALWAYS", "Always", false));
            // The pre-solve phase runs outside the try block, so an exception here leaves this
            // method instead of becoming a failure message.
            if (GeneralInfo.IsSolveRoutines && File.Exists(templateSettingsFilePath))
            {
                FileInfo templateSettingsFile = new FileInfo(templateSettingsFilePath);
                // The routines are read once and reused for the post-solve phases below.
                templateSolveRoutines = SettingTools.GetSolveRoutines(templateSettingsFilePath);
                SolveTools.ExecuteSolveRoutines(stripDoc, templateSettingsFile, OptSels, templateSolveRoutines, RevitSolveRoutine.SolveRoutinePhase.PreSolve);
            }

            try
            {
                // For an existing drawing the old unit links are removed before the
                // layout is rebuilt.
                if (editExistingStrip)
                {
                    // Old unit instances and link types are removed before relinking so the
                    // rebuilt layout does not sit on top of the previous one.
                    RemoveStripLinks(stripDoc);
                }

                LinkUnitsIntoStrip(stripDoc, listOfMfu);

                if (GeneralInfo.IsSolveRoutines && File.Exists(templateSettingsFilePath))
                {
                    FileInfo templateSettingsFile = new FileInfo(templateSettingsFilePath);
                    // Both post-solve phases run back to back on the strip drawing. No mirror step
                    // runs between them here.
                    SolveTools.ExecuteSolveRoutines(stripDoc, templateSettingsFile, OptSels, templateSolveRoutines, RevitSolveRoutine.SolveRoutinePhase.PostSolve_PreMirror);
                    SolveTools.ExecuteSolveRoutines(stripDoc, templateSettingsFile, OptSels, templateSolveRoutines, RevitSolveRoutine.SolveRoutinePhase.PostSolve_PostMirror);
                }

                Dictionary<string, string> projInfoParams = new Dictionary<string, string>
                {
                    { "Client Name", GeneralInfo.ClientName },
                    { "Project Address", GeneralInfo.ProjectAddress },
                    { "Subdivision", GeneralInfo.Subdivision },
                    { "Lot Number", GeneralInfo.LotNumber }
                };

                SetProjectInformation(stripDoc, projInfoParams);
                // The document is saved before PersistSolveData, which saves again after storing
                // the solve data.
                stripDoc.Save();

                PersistSolveData(stripDoc, listOfMfu, solveOrigin);
                // context.Doc is the document passed on as the host for publishing, and
                // context.Settings supplies the project settings for the Connect export.
                PublishAssembledOutputs(stripDoc, context.Doc, context.Settings, solvedFilePath, outputAssembledProject, saveAsCloudModel);
            }
            catch (Exception ex)
            {
                // Any exception from linking onward stops the remaining steps, such as publishing.
                // It is reported once as an assembly failure.
                ExtApp.thisApp.sl.GarbeRenFailureMessages.Add(new FailureMessage(ex.StackTrace, "An error occurred while assembling the units."));
                Logger.LogWarning(ex);
            }
        }

        /// <summary>
        /// Deletes every link instance and then every top-level link type in a single transaction.
        /// Instances go first so their types have nothing still placed when they are deleted.
        /// </summary>
        private void RemoveStripLinks(Document stripDoc)
        {
            Logger.LogDebug($"{nameof(SolveHandler)}.{nameof(RemoveStripLinks)}");

            using (Transaction t = new Transaction(stripDoc, "Remove MultiFamily links"))
            {
                t.Start();

                // ToList takes a snapshot of the collector so that deleting elements does not
                // disturb the loop.
                foreach (RevitLinkInstance linkInstance in new FilteredElementCollector(stripDoc).OfClass(typeof(RevitLinkInstance)).Cast<RevitLinkInstance>().ToList())
                {
                    stripDoc.Delete(linkInstance.Id);
                }

                foreach (RevitLinkType linkType in new FilteredElementCollector(stripDoc).OfClass(typeof(RevitLinkType)).Cast<RevitLinkType>().ToList())
                {
                    // Nested link types not meant to be deleted
                    if (linkType.IsNestedLink)
                    {
                        continue;
                    }
                    stripDoc.Delete(linkType.Id);
                }

                t.Commit();
            }
        }

        /// <summary>
        /// Links each unit's solved model and moves it into place along X. Each unit gets its own
        /// transaction, and progress is reported after each one.
        /// </summary>
        private void LinkUnitsIntoStrip(Document stripDoc, List<MultiFamilyUnit> listOfMfu)
        {
            Logger.LogDebug($"{nameof(SolveHandler)}.{nameof(LinkUnitsIntoStrip)}");

            double translateX = 0;
            for (int j = 0; j <= Units.Count - 1; j++)
            {
                UnitTabViewModel unit = Units[j];
                MultiFamilyUnit mfu = listOfMfu[j];
                using (Transaction t = new Transaction(stripDoc, "Link files"))
                {
                    t.Start();

                    string modelPath = mfu.UnitPath;
                    ModelPath unitPath = ModelPathUtils.ConvertUserVisiblePathToModelPath(modelPath);
                    // The false argument asks for an absolute link path rather than a relative
                    // one.
                    RevitLinkOptions options = new RevitLinkOptions(false);
                    LinkLoadResult loadResult = RevitLinkType.Create(stripDoc, unitPath, options);
                    RevitLinkInstance instance = RevitLinkInstance.Create(stripDoc, loadResult.ElementId);
                    // The Y and Z offsets come from each unit's own settings and do not
                    // accumulate, unlike X.
                    double translate_y = ConvertToDecimalFeetForMultifamilySolve(unit.FrontBackUnitOffset);
                    double translate_z = ConvertToDecimalFeetForMultifamilySolve(unit.VerticalUnitOffset);

                    XYZ move = new XYZ(translateX, translate_y, translate_z);
                    instance.Location.Move(move);

                    // The X shift for the next unit is this unit's right extent minus the next
                    // unit's left extent, added to the running total. For example, if unit 0 has
                    // FarthestRight 30 and unit 1 has FarthestLeft -2, unit 1 is moved to X = 0 +
                    // 30 - (-2) = 32. The last unit adds nothing.
                    if ((j + 1) <= Units.Count - 1)
                    {
                        MultiFamilyUnit nextMfu = listOfMfu[j + 1];
                        translateX += mfu.FarthestRight - nextMfu.FarthestLeft;
                    }

                    t.Commit();
                }

                UpdateSolveProgress(this.SolveMultiFamilyProgress);
            }
        }

        /// <summary>
        /// Records which unit paths were used, in unit order, together with the tab view models as
        /// the document's solve data, then saves. A failure is only logged as a warning, so
        /// assembly still goes on to publish.
        /// </summary>
        private void PersistSolveData(Document stripDoc, List<MultiFamilyUnit> listOfMfu, string solveOrigin)
        {
            Logger.LogDebug($"{nameof(SolveHandler)}.{nameof(PersistSolveData)}");

            try
            {
                List<string> posUsed = new List<string>();
                foreach (MultiFamilyUnit unit in listOfMfu)
                {
                    posUsed.Add(unit.UnitPath);
                }

                MultiFamilySolveData currentSolveData = MultiFamilyTools.CreateSolveDataFromViewModels(
                    GeneralInfo,
                    Units.ToList(),
                    posUsed);
                currentSolveData.SolveOrigin = solveOrigin;

                MultiFamilyTools.SaveMultiFamilySolveData(stripDoc, currentSolveData);
                stripDoc.Save();
            }
            catch (Exception ex)
            {
                Logger.LogWarning($"{nameof(SolveHandler)}: Failed to save multi-family solve data - {ex.Message}");
            }
        }

        /// <summary>
        /// Publishes DWF, DWFx and PDF to the custom location and name when set, otherwise to
        /// outputAssembledProject and JobName. The Connect and IFC/FBX exports always use
        /// outputAssembledProject, whatever the custom location. Generated files are appended to
        /// AssembledOutputFiles and AssembledConnectOutputFiles.
        /// </summary>
        private void PublishAssembledOutputs(Document stripDoc, Document doc, ProjectSettings ps, string solvedFilePath, string outputAssembledProject, bool saveAsCloudModel)
        {
            Logger.LogDebug($"{nameof(SolveHandler)}.{nameof(PublishAssembledOutputs)}");

            var fileName = GeneralInfo.JobName;
            var fileLocation = outputAssembledProject;
            if (GeneralInfo.IsOutPutLocationCustom)
                fileLocation = GeneralInfo.OutputLocation;
            if (GeneralInfo.IsOutPutNameCustom)
                fileName = GeneralInfo.OutputName;

            DirectoryInfo diOutputAssembledProject = new DirectoryInfo(outputAssembledProject);

            // Output counts as cloud only when the host document is in the cloud and a cloud save
            // was requested. In that case the DWF/PDF and IFC/FBX steps are skipped.
            bool cloudOutput = doc.IsModelInCloud && saveAsCloudModel;
            bool shouldPublishDwf = !cloudOutput && (GeneralInfo.IsDWF || GeneralInfo.IsDWFx || GeneralInfo.IsPDF);
            if (shouldPublishDwf)
            {
                RevitProjectFile rpf = new RevitProjectFile();
                rpf.SolvedFileName = Path.GetFileNameWithoutExtension(solvedFilePath);

                Logger.LogTrace($"Publishing DWF/DWFx/PDF for assembled MultiFamily project: {GeneralInfo.JobName}", new Dictionary<string, string>
                {
                    { "OutputLocation", fileLocation },
                    { "OutputName", fileName },
                    { "PublishDWF", GeneralInfo.IsDWF.ToString() },
                    { "PublishDWFx", GeneralInfo.IsDWFx.ToString() },
                    { "PublishPDF", GeneralInfo.IsPDF.ToString() }
                });

                // The DWF/PDF publish has no local try block, so an exception here escapes to
                // AssembleStripDrawing and the Connect and IFC/FBX exports do not run.
                SolveTools.PublishFormat_DWF_DWFx_PDF(
                    fileLocation,
                    fileName,
                    OptSels,
                    doc,
                    stripDoc,
                    rpf,
                    GeneralInfo.IsDWF,
                    GeneralInfo.IsDWFx,
                    GeneralInfo.IsPDF,
                    false,
                    null,
                    true,
                    AssembledOutputFiles);

                Logger.LogTrace($"Finish publishing DWF/DWFx/PDF for assembled MultiFamily project: {GeneralInfo.JobName}");
            }

            try
            {
                // The Connect export has its own try block so that its failure is reported but
                // does not prevent the IFC/FBX export.
                if (GeneralInfo.IsConnect && SettingTools.IsXrayInstalled())
                {
                    SolveTools.GenerateMaterialForUnit(doc, stripDoc, diOutputAssembledProject, solvedFilePath, saveAsCloudModel, ps, AssembledConnectOutputFiles);
                }
            }
            catch (Exception ex1)
            {
                ExtApp.thisApp.sl.GarbeRenFailureMessages.Add(new FailureMessage(ex1.StackTrace, "Error exporting Pipeline Connect : " + ex1.Message));
                Logger.LogWarning(ex1);
            }

            // Cloud models don't have a file path on disk and will lead to failures exporting the IFC and FBX.
            if (cloudOutput == false)
            {
                SolveTools.ExportIFCAndFBXForUnit(doc, stripDoc, diOutputAssembledProject, solvedFilePath, saveAsCloudModel, GeneralInfo.IsFBX, GeneralInfo.IsIFC);
            }
        }

        /// <summary>
        /// Overwrites the unit's publish fields and its job fields with the general values. Each
        /// group is overwritten only when its own flag is set, and any values entered on the unit
        /// for that group are lost.
        /// </summary>
        private void ApplyGeneralSettingsToUnit(UnitTabViewModel unit)
        {
            Logger.LogDebug($"{nameof(SolveHandler)}.{nameof(ApplyGeneralSettingsToUnit)}");

            if (unit.IsUseGeneralSettingsForPublishSection)
            {
                unit.JobName = GeneralInfo.JobName;
                unit.JobLocation = GeneralInfo.JobLocation;
                unit.OutputLocation = GeneralInfo.OutputLocation;
                unit.OutputName = GeneralInfo.OutputName;
                unit.IsOutPutLocationCustom = GeneralInfo.IsOutPutLocationCustom;
                unit.IsOutPutNameCustom = GeneralInfo.IsOutPutNameCustom;
                unit.EmailRecipient = GeneralInfo.EmailRecipient;
                unit.IsDWF = GeneralInfo.IsDWF;
                unit.IsDWFx = GeneralInfo.IsDWFx;
                unit.IsPDF = GeneralInfo.IsPDF;
                unit.IsSolveOnLspRemote = GeneralInfo.IsSolveOnLspRemote;
                unit.IsJobPriorityHigh = GeneralInfo.IsJobPriorityHigh;
            }

            if (unit.IsUseGeneralSettingsForJobSection)
            {
                unit.ClientName = GeneralInfo.ClientName;
                unit.Subdivision = GeneralInfo.Subdivision;
                unit.ProjectAddress = GeneralInfo.ProjectAddress;
                unit.LotNumber = GeneralInfo.LotNumber;
            }
        }

        /// <summary>
        /// Returns JobLocation\JobName for the unit and creates the folder, including any missing
        /// parent folders, when it does not exist.
        /// </summary>
        private string ResolveUnitOutputFolder(UnitTabViewModel unit)
        {
            Logger.LogDebug($"{nameof(SolveHandler)}.{nameof(ResolveUnitOutputFolder)}");

            string outputFolder = Path.Combine(unit.JobLocation, unit.JobName);
            if (Directory.Exists(outputFolder) == false)
            {
                Directory.CreateDirectory(outputFolder);
            }
            return outputFolder;
        }

        /// <summary>
        /// Copies the unit's project file over any existing destination file and clears the
        /// read-only attribute on the copy. A failure is only logged, so the caller is not told
        /// that the destination may be missing or out of date.
        /// </summary>
        private void CopyUnitProjectFile(UnitTabViewModel unit, string destinationPath)
        {
            Logger.LogDebug($"{nameof(SolveHandler)}.{nameof(CopyUnitProjectFile)}");

            FileInfo sourceFile = new FileInfo(unit.ProjectFile);
            try
            {
                sourceFile.CopyTo(destinationPath, true);
                FileTools.ClearReadOnlyAttribute(destinationPath);
            }
            catch (Exception ex)
            {
                Logger.LogWarning(ex);
            }
        }

        /// <summary>
        /// Returns the unit's selected options plus ALWAYS, and also MIRROR when the unit is
        /// mirrored.
        /// </summary>
        private List<OptSel> CollectUnitOptionSelections(UnitTabViewModel unit)
        {
            Logger.LogDebug($"{nameof(SolveHandler)}.{nameof(CollectUnitOptionSelections)}");

            List<OptPackage> lstPacks = new List<OptPackage>();
            foreach (OptPackageGroup g in unit.SelOptsControl.OptPackageGroups)
            {
                foreach (OptPackage p in g.GetSelPacks())
                {
                    lstPacks.Add(p);
                }
            }

            List<OptSel> lstSelOpts = new List<OptSel>();
            foreach (OptGroup g in unit.SelOptsControl.OptGroups)
            {
                foreach (OptSel o in g.GetSelOpts(false))
                {
                    lstSelOpts.Add(o);
                }
            }

            lstSelOpts.Add(new OptSel("ALWAYS", "Always", false));
            if (unit.IsMirrorProject)
            {
                lstSelOpts.Add(new OptSel("MIRROR", "Mirror", false));
                // This sets the handler-wide Mirror flag, and this method only ever sets it to
                // true, never back to false.
                this.Mirror = unit.IsMirrorProject;
            }
            return lstSelOpts;
        }

        /// <summary>
        /// Gives each project file a SolvedFilePath of the solved folder, a backslash, the solved
        /// name, SolvedExtension and ".rvt". An empty SolvedFileName falls back to FileName. This
        /// must run before UnloadSolveTargetLinks, which matches on SolvedFilePath.
        /// </summary>
        private void PrepareProjectFileSolvePaths(List<RevitProjectFile> allProjectFiles, DirectoryInfo diSolved)
        {
            Logger.LogDebug($"{nameof(SolveHandler)}.{nameof(PrepareProjectFileSolvePaths)}");

            foreach (var pf in allProjectFiles)
            {
                if (string.IsNullOrEmpty(pf.SolvedFileName))
                    pf.SolvedFileName = pf.FileName;
                pf.SolvedFilePath = diSolved.FullName + "\\" + pf.SolvedFileName + GarbeRenDefaults.SolvedExtension + ".rvt";
            }
        }

        /// <summary>
        /// Checks every open document except invalid ones and linked ones, because linked models
        /// also appear in the documents collection.
        /// </summary>
        private void UnloadSolveTargetLinks(UIApplication app, List<RevitProjectFile> allProjectFiles)
        {
            Logger.LogDebug($"{nameof(SolveHandler)}.{nameof(UnloadSolveTargetLinks)}");

            foreach (Document hostDoc in app.Application.Documents)
            {
                if (!hostDoc.IsValidObject || hostDoc.IsLinked) continue;
                UnloadSolveTargetLinksIn(hostDoc, allProjectFiles);
            }
        }

        /// <summary>
        /// Unloads top-level links in the host whose file name matches any solved file name,
        /// ignoring case. Only file names are compared, so a link to a same-named file in another
        /// folder is unloaded too.
        /// </summary>
        private void UnloadSolveTargetLinksIn(Document hostDoc, List<RevitProjectFile> allProjectFiles)
        {
            Logger.LogDebug($"{nameof(SolveHandler)}.{nameof(UnloadSolveTargetLinksIn)}");

            FilteredElementCollector fec = new FilteredElementCollector(hostDoc);
            fec.OfClass(typeof(RevitLinkType));

            foreach (RevitLinkType linkType in fec)
            {
                if (linkType.IsExternalFileReference() == false) continue;
                if (linkType.IsNestedLink) continue;

                string externalPath = ModelPathUtils.ConvertModelPathToUserVisiblePath(linkType.GetExternalFileReference().GetAbsolutePath());
                if (allProjectFiles.Where(x => string.Equals(Path.GetFileName(x.SolvedFilePath), Path.GetFileName(externalPath), StringComparison.OrdinalIgnoreCase)).Count() > 0)
                {
                    // Unlike UnloadStripLinks, this call is not wrapped in a try block, so an
                    // unload failure propagates to the caller.
                    linkType.Unload(null);
                }
            }
        }

    }
}
