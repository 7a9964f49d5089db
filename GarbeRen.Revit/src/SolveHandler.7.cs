/*
 * Runs solve requests that arrive through a Revit external event, with Execute dispatching on the
 * request field to the matching retrieve-and-solve routine. Callers set the public fields (general
 * info, units, export flags, progress view models) before raising the event, and the methods here
 * both read and overwrite them: SolveMultiFamilyUnit replaces OptSels and the export flags for
 * each unit, while AssembleStripDrawing resets OptSels again. Each solved unit is appended to a
 * shared list of MultiFamilyUnit entries. AssembleStripDrawing then needs one entry per unit to
 * link them side by side into the strip drawing, run its solve routines, store solve data and
 * publish. Helper methods find open documents by path and unload links that point at files about
 * to be solved.
 */
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;
using GarbeRen.Common;
using GarbeRen.Common.Extensions;
using GarbeRen.Common.GarbeRenXml;
using GarbeRen.Revit.Models;
using GarbeRen.Revit.ViewModels;
using GarbeRen.Revit.Views;
using Microsoft.VisualBasic.CompilerServices;
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Threading.Tasks;
using static GarbeRen.Revit.Models.RevitSolveRoutine;

namespace GarbeRen.Revit;

public partial class SolveHandler : IExternalEventHandler
{
    /// <summary>
    ///     The request received by the event.
    /// </summary>
    public SolveRequest request;

    /// <summary>
    /// Backing store for lspecFile. It is assigned through the property so that the XML data access
    /// is initialised along with it.
    /// </summary>
    private string _lspecFile;

    public string SolveFilePath;
    public List<GarbeRen.Common.Models.OptSel> OptSels;
    public List<GarbeRen.Common.Models.OptSet> OptSets;

    public List<GarbeRen.Common.Models.RevitProjectFile> SelProjectFiles;

    // for publishing settings
    public GarbeRen.Common.Models.DispatchNote dn;

    /// <summary>
    /// Assigning this property stores the path first and then initialises garbeRenXmlStateService
    /// with it, so every assignment re-initialises, even with the same value.
    /// </summary>
    public string lspecFile
    {
        get => _lspecFile;
        set
        {
            _lspecFile = value;
            garbeRenXmlStateService.InitializeGarbeRenXmlDataAccess(value);
        }
    }

    public List<ViewModel> ExportViews;
    public bool ExportFBX;
    public bool ExportIFC;
    public bool ExportXray;
    /// <summary>
    /// Starts as the option-sets category, and SolveMultiFamilyUnit replaces it with each unit's
    /// own output category.
    /// </summary>
    public string OutputCategory = GarbeRenDefaults.OptionSetsCategory;
    public bool ExportPDF;
    public bool ThreeD;
    public bool ThreeDActiveView;
    public bool ThreeDSelViews;
    public bool ThreeDAndPlans;
    public List<ViewModel> ViewPlans;
    public List<ViewModel> ViewElevs;
    /// <summary>
    /// CollectUnitOptionSelections sets this to true for a mirrored unit and never sets it back to
    /// false, so it stays true for the units that follow.
    /// </summary>
    public bool Mirror;

    public bool ExecRoutines;
    public List<Element> SelElems;
    public List<GarbeRen.Common.ViewModels.UnitTabViewModel> Units;
    public GarbeRen.Common.ViewModels.GeneralTabViewModel GeneralInfo;
    public GarbeRen.Common.Models.MultiFamilySolveData OriginalSolveData;
    public List<ScopeBoxOpt> ScopeBoxOpts;
    public SolveInPlaceProgressPartial SolveInPlaceProgressPartial;
    public ReverseSolveInPlaceProgress ReverseSolveInPlaceProgress;
    public SolveInPlaceProgress SolveInPlaceProgress;
    public SolveProjectProgress SolveProjectProgress;
    public SolveMultipleProjectsProgress SolveMultipleProjectsProgress;
    public SolveOptionSetsProgress SolveOptionSetsProgress;
    public SolveMultiFamilyProgressViewModel SolveMultiFamilyProgress;

    /// <summary>
    /// Publishing adds the files it produces for the assembled strip drawing to this list, in
    /// PublishAssembledOutputs.
    /// </summary>
    public readonly List<string> AssembledOutputFiles = new List<string>();

    public readonly List<string> UnitOutputFiles = new List<string>();
    /// <summary>
    /// Receives the Pipeline Connect output files that GenerateMaterialForUnit produces for the
    /// assembled strip drawing.
    /// </summary>
    public readonly List<string> AssembledConnectOutputFiles = new List<string>();
    public readonly List<string> UnitConnectOutputFiles = new List<string>();

    // UI ELEMENTS

    public List<ScopeBoxOpt> _ScopeBoxOpts;
    public List<ScopeBoxOpt> _FalseSBOSs;
    public List<ElementId> _deletedElements;

    public bool CloudModel;

    /// <summary>
    /// Passed as the connect output suffix when a single multi-family unit publishes its outputs.
    /// </summary>
    public const string MasterSuffix = "_Master";
    private const string UnitSettingsSuffix = " Settings";

    /// <summary>
    /// All working state comes from public fields that are assigned before the external event is
    /// raised, so construction does nothing.
    /// </summary>
    public SolveHandler()
    {
    }

    /// <summary>
    ///     The entry point for the event.
    ///     It will determine which method to call based on the request received.
    /// </summary>
    /// <param name="app">The current UIApplication.</param>
    public async void Execute(UIApplication app)
    {
        // Because Execute is async void, control returns to Revit at the first await that has not
        // finished, and the rest runs later. A request value that no case matches does nothing.
        switch (request)
        {
            case SolveRequest.RetrieveAndSolve:
                // this should only be called from top level unit files(not assembled files), all users except unit level users
                await RetrieveAndSolve(app);
                break;
            case SolveRequest.RetrieveAndSolveInPlace:
                // this should only be called from solve progress, all users except unit level users
                await RetrieveAndSolveInPlace(app);
                break;
            // This is the only branch that does not pass the UIApplication on.
            case SolveRequest.ReverseSolveInPlace:
                await SolveInPlace();
                break;
            case SolveRequest.RetrieveAndSolveProject:
                await RetrieveAndSolveProject(app);
                break;
            case SolveRequest.RetrieveAndSolveMultipleProjects:
                await RetrieveAndSolveMultipleProjects(app);
                break;
            case SolveRequest.RetrieveAndSolveOptionSets:
                await RetrieveAndSolveOptionSets(app);
                break;
            // Editing a unit, adding a unit and editing the whole multi-family job all go down the
            // same multi-family solve path.
            case SolveRequest.EditUnit:
            case SolveRequest.AddUnit:
            case SolveRequest.EditMultiFamily:
                await RetrieveAndSolveMultiFamily(app);
                break;
        }
    }

    /// <summary>
    /// Scans the open documents in order and returns the first whose PathName matches filePath,
    /// ignoring case; for example "C:\Jobs\A.rvt" matches "c:\jobs\a.rvt". It returns null for a
    /// blank path or when nothing matches.
    /// </summary>
    private Document? FindOpenDocument(UIApplication app, string filePath)
    {
        Logger.LogDebug($"{nameof(SolveHandler)}.{nameof(FindOpenDocument)}");
        if (string.IsNullOrWhiteSpace(filePath)) return null;

        foreach (Document document in app.Application.Documents)
        {
            // A document that is no longer a valid object is skipped before its PathName is read.
            if (!document.IsValidObject) continue;
            if (string.Equals(document.PathName, filePath, StringComparison.OrdinalIgnoreCase)) return document;
        }

        return null;
    }

    /// <summary>
    /// Unloads every top-level external link the strip drawing references.
    /// </summary>
    private void UnloadStripLinks(Document stripDoc)
    {
        Logger.LogDebug($"{nameof(SolveHandler)}.{nameof(UnloadStripLinks)}");
        // Collects only link type elements; link instances placed in the drawing are not touched
        // here.
        FilteredElementCollector linkTypes = new FilteredElementCollector(stripDoc);
        linkTypes.OfClass(typeof(RevitLinkType));

        foreach (RevitLinkType linkType in linkTypes)
        {
            // Only top-level links that reference an external file are unloaded, and nested link
            // types are passed over.
            if (!linkType.IsExternalFileReference() || linkType.IsNestedLink) continue;

            // Each unload has its own try block, so one link that fails is logged as a warning and
            // the remaining links are still unloaded.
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
    /// Moves the strip drawing into the job folder as the edited job is named and
    /// addressed right now.
    /// </summary>
    /// <returns>The path the strip drawing should publish under.</returns>
    private string RelocateStripDrawing(Document stripDoc, string currentPath)
    {
        // Returns the path that publishing should use: either the new path in the job folder or,
        // when the drawing is not relocated, the unchanged currentPath.
        Logger.LogDebug($"{nameof(SolveHandler)}.{nameof(RelocateStripDrawing)}");
        string jobLocation = GeneralInfo.JobLocation;
        string jobName = GeneralInfo.JobName;

        // Without both a job location and a job name there is no target folder, so the strip
        // drawing is left where it is.
        if (string.IsNullOrWhiteSpace(jobLocation) || string.IsNullOrWhiteSpace(jobName))
        {
            Logger.LogWarning($"{nameof(SolveHandler)}: The edited job has no location or no name, so the strip drawing stays at '{currentPath}'.");
            return currentPath;
        }

        // A cloud model, or a document that has never been saved (empty path), has no local file
        // to copy.
        if (stripDoc.IsModelInCloud || string.IsNullOrWhiteSpace(currentPath))
        {
            Logger.LogWarning($"{nameof(SolveHandler)}: The strip drawing is not a saved local file, so it stays where it is.");
            return currentPath;
        }

        // Example: job location "D:\Jobs", job name "Lot12" and current path "C:\Old\Strip.rvt"
        // give the new path "D:\Jobs\Lot12\Strip.rvt".
        string jobFolder = Path.Combine(jobLocation, jobName);
        string newPath = Path.Combine(jobFolder, new FileInfo(currentPath).Name);

        // Already where the edited job points. Nothing to move.
        if (string.Equals(newPath, currentPath, StringComparison.OrdinalIgnoreCase)) return currentPath;

        try
        {
            // The job folder is created first so that SaveAs has a directory to write into.
            if (!Directory.Exists(jobFolder)) Directory.CreateDirectory(jobFolder);

            // Save a copy where the job points and leave the original in place.
            SaveAsOptions saveAs = new SaveAsOptions();
            // With overwrite on, running again replaces a strip drawing already in the job folder
            // instead of failing.
            saveAs.OverwriteExistingFile = true;
            // After SaveAs the Revit document is bound to newPath, so later Save calls on stripDoc
            // write there and the old file stays as it was.
            stripDoc.SaveAs(newPath, saveAs);

            Logger.LogWarning($"{nameof(SolveHandler)}: Moved the strip drawing to '{newPath}'. The copy at '{currentPath}' was left behind.");
            return newPath;
        }
        catch (Exception ex)
        {
            // On failure the error goes to the shared failure list and the old path is returned,
            // so publishing can still use the drawing in place.
            ExtApp.thisApp.sl.GarbeRenFailureMessages.Add(new GarbeRen.Common.Models.FailureMessage(ex.StackTrace, "Could not move the strip drawing into the renamed job folder"));
            Logger.LogDebug($"Failed to move the strip drawing. Exception: {ex.Message}");
            Logger.LogWarning(ex);
            return currentPath;
        }
    }

    /// <summary>
    /// Builds the strip drawing from the solved units in this order: check the unit count, run the
    /// pre-solve routines, remove old links when editing, link the units, run the post-solve
    /// routines, fill project information, save, store solve data, and publish.
    /// </summary>
    private void AssembleStripDrawing(
        Document stripDoc,
        string solvedFilePath,
        string outputAssembledProject,
        List<MultiFamilyUnit> listOfMfu,
        MultiFamilySolveContext context,
        bool saveAsCloudModel)
    {
        Logger.LogDebug($"{nameof(SolveHandler)}.{nameof(AssembleStripDrawing)}");
        // The assembly origin is "Remote" only for a non-edit request with remote solving turned
        // on. An edit always records "Local".
        bool isEditMultiFamily = request == SolveRequest.EditMultiFamily;
        string assemblyOrigin = !isEditMultiFamily && GeneralInfo.IsSolveOnLspRemote
            ? "Remote"
            : "Local";

        // One module's failure must not discard the units that already finished. The
        // strip is simply skipped and the modules still publish.
        int availableUnits = listOfMfu == null ? 0 : listOfMfu.Count;

        // LinkUnitsIntoStrip pairs Units and listOfMfu by index, so the counts must match. For
        // example, with 4 units and only 3 built, this logs a warning, adds a failure message and
        // returns without changing the strip drawing.
        if (availableUnits != Units.Count)
        {
            Logger.LogWarning($"{nameof(SolveHandler)}: Cannot assemble the strip drawing - {availableUnits} of {Units.Count} units are available. Leaving it unchanged.");

            if (ExtApp.thisApp.sl != null)
                ExtApp.thisApp.sl.GarbeRenFailureMessages.Add(new GarbeRen.Common.Models.FailureMessage("", $"Cannot assemble the strip drawing: {availableUnits} of {Units.Count} units are available."));

            return;
        }

        // garberen.xml is looked for in the folder of the assembly template; a template
        // "T:\Tpl\Strip.rvt" gives "T:\Tpl\garberen.xml".
        string garbeRenXmlPath = Path.Combine(new FileInfo(GeneralInfo.AssemblyTemplate).Directory.FullName, "garberen.xml");
        FileInfo garbeRenXml;

        List<RevitSolveRoutine> revitSolveRoutines = new List<RevitSolveRoutine>();
        // OptSels is replaced with a single "Always" selection, so the strip routines run with
        // that option alone and not with whatever the last solved unit left behind.
        OptSels = new List<GarbeRen.Common.Models.OptSel>();
        OptSels.Add(new GarbeRen.Common.Models.OptSel("ALWAYS", "Always", false));
        // Pre-solve routines run only when routines are enabled and a garberen.xml sits beside the
        // assembly template. Otherwise revitSolveRoutines stays empty.
        if (GeneralInfo.IsSolveRoutines && File.Exists(garbeRenXmlPath))
        {
            garbeRenXml = new FileInfo(garbeRenXmlPath);
            // The routines are read once here and the same list is reused for the post-solve
            // phases below.
            revitSolveRoutines = SettingTools.GetSolveRoutines(garbeRenXmlPath);
            SolveTools.ExecuteSolveRoutines(stripDoc, garbeRenXml, OptSels, revitSolveRoutines, SolveRoutinePhase.PreSolve);
        }

        try
        {
            // An edit may have changed the unit count, so last build's links must
            // go rather than be duplicated underneath these.
            if (isEditMultiFamily) RemoveStripLinks(stripDoc);

            // The strip's pre-solve routines run above, outside this try block, so an exception
            // there leaves the method without reaching the catch below.
            LinkUnitsIntoStrip(stripDoc, listOfMfu);

            // Both post-solve phases run only after every unit link has been placed, with the
            // pre-mirror phase before the post-mirror phase.
            if (GeneralInfo.IsSolveRoutines && File.Exists(garbeRenXmlPath))
            {
                garbeRenXml = new FileInfo(garbeRenXmlPath);
                SolveTools.ExecuteSolveRoutines(stripDoc, garbeRenXml, OptSels, revitSolveRoutines, SolveRoutinePhase.PostSolve_PreMirror);
                SolveTools.ExecuteSolveRoutines(stripDoc, garbeRenXml, OptSels, revitSolveRoutines, SolveRoutinePhase.PostSolve_PostMirror);
            }

            // The project information values come from the general tab, not from any single unit.
            Dictionary<string, string> variableDictionary = new Dictionary<string, string>
            {
                { "Client Name", GeneralInfo.ClientName },
                { "Project Address", GeneralInfo.ProjectAddress },
                { "Subdivision", GeneralInfo.Subdivision },
                { "Lot Number", GeneralInfo.LotNumber }
            };

            SetProjectInformation(stripDoc, variableDictionary);

            // The strip drawing is saved before the solve data is stored, and PersistSolveData
            // saves it again after writing that data.
            stripDoc.Save();
            PersistSolveData(stripDoc, listOfMfu, assemblyOrigin);
            // context.Doc and context.Settings are passed as the source document and settings for
            // publishing, alongside the strip drawing.
            PublishAssembledOutputs(stripDoc, context.Doc, context.Settings, solvedFilePath, outputAssembledProject, saveAsCloudModel);

        }
        catch (Exception ex)
        {
            ExtApp.thisApp.sl.GarbeRenFailureMessages.Add(new GarbeRen.Common.Models.FailureMessage(ex.StackTrace, "An error occurred while assembling the units."));
            Logger.LogWarning(ex);
        }
    }

    /// <summary>
    /// Removes every linked unit Part the strip drawing currently carries before
    /// the fresh set is linked, so an edited job never ends up with the old units
    /// stacked underneath the new ones.
    /// </summary>
    private void RemoveStripLinks(Document stripDoc)
    {
        Logger.LogDebug($"{nameof(SolveHandler)}.{nameof(RemoveStripLinks)}");
        // All deletions share one transaction. If a Delete throws before Commit, the transaction
        // is disposed without being committed and Revit rolls the deletions back.
        using (Transaction removeMasterLinksTransaction = new Transaction(stripDoc, "Remove MultiFamily links"))
        {
            removeMasterLinksTransaction.Start();

            // The linked Parts must go first; a link type still in use cannot be deleted.
            foreach (RevitLinkInstance linkInstance in new FilteredElementCollector(stripDoc).OfClass(typeof(RevitLinkInstance)).Cast<RevitLinkInstance>().ToList())
                stripDoc.Delete(linkInstance.Id);

            // ToList takes a snapshot of the collector, so deleting elements does not disturb the
            // loop that is walking them.
            foreach (RevitLinkType linkType in new FilteredElementCollector(stripDoc).OfClass(typeof(RevitLinkType)).Cast<RevitLinkType>().ToList())
            {
                // Nested (second level) link types are left to cascade as their parents go.
                if (linkType.IsNestedLink) continue;
                stripDoc.Delete(linkType.Id);
            }

            // Once committed, the strip drawing holds no top-level link types, and
            // LinkUnitsIntoStrip can add the fresh set.
            removeMasterLinksTransaction.Commit();
        }
    }

    /// <summary>
    /// Links every successfully built unit into the strip drawing at its stacked
    /// offset, in unit order, and reports progress for each one.
    /// </summary>
    private void LinkUnitsIntoStrip(
        Document stripDoc,
        List<MultiFamilyUnit> listOfMfu)
    {
        Logger.LogDebug($"{nameof(SolveHandler)}.{nameof(LinkUnitsIntoStrip)}");
        // Holds the running X position of the next link in feet; the first unit is placed at X =
        // 0.
        var currentOffset = 0.0;
        // This is the last valid index, and the loop reads listOfMfu at the same index as Units.
        // That relies on AssembleStripDrawing having checked that the two counts are equal.
        var unitCount = Units.Count - 1;

        for (var i = 0; i <= unitCount; i++)
        {
            var unit = Units[i];
            var mfu = listOfMfu[i];

            // Each unit gets its own committed transaction, so every link is in place before the
            // progress bar moves for it.
            using (Transaction t = new Transaction(stripDoc, "Link files"))
            {
                t.Start();

                // get unit file path
                var templatePath = mfu.UnitPath;
                var modelPath = ModelPathUtils.ConvertUserVisiblePathToModelPath(templatePath);

                // create link
                var revitLinkOptions = new RevitLinkOptions(false);
                // A new link type and one instance of it are created for each unit, even when two
                // units share a file.
                var linkTypeResults = RevitLinkType.Create(stripDoc, modelPath, revitLinkOptions);
                var linkInstance =
                    RevitLinkInstance.Create(stripDoc, linkTypeResults.ElementId);

                // get offsets
                var frontBackOffset =
                    ConvertToDecimalFeetForMultifamilySolve(unit.FrontBackUnitOffset);
                var verticalOffset =
                    ConvertToDecimalFeetForMultifamilySolve(unit.VerticalUnitOffset);

                // move link according to offsets
                XYZ move = new XYZ(currentOffset, frontBackOffset, verticalOffset); //displacement vector
                // The link is moved by X = the accumulated strip position, Y = the converted
                // front/back offset and Z = the converted vertical offset.
                linkInstance.Location.Move(move);

                // set the next unit offset
                if (i + 1 <= Units.Count - 1)
                {
                    // The next unit's X is advanced so that its left extent meets this unit's
                    // right extent. For example, unit 0 with FarthestRight 30 and unit 1 with
                    // FarthestLeft -2 puts unit 1 at X = 32. If unit 1 has FarthestRight 28 and
                    // unit 2 has FarthestLeft 0, unit 2 lands at X = 60.
                    var nextMfu = listOfMfu[i + 1];
                    currentOffset += mfu.FarthestRight - nextMfu.FarthestLeft;
                }

                // The last unit skips the offset step above, because it has no next unit.
                t.Commit();
            }

            // Advance the strip build bar once the link is placed.
            UpdateSolveProgress(SolveMultiFamilyProgress);
        }
    }

    /// <summary>
    /// Stores the multi-family solve data, with the unit file paths and the solve
    /// origin, in the strip drawing.
    /// </summary>
    private void PersistSolveData(
        Document stripDoc,
        List<MultiFamilyUnit> listOfMfu,
        string solveOrigin)
    {
        // Any failure here is only logged, so stripDoc keeps whatever it already saved.
        Logger.LogDebug($"{nameof(SolveHandler)}.{nameof(PersistSolveData)}");
        try
        {
            var unitFilePaths = new List<string>();
            // The unit paths are collected in listOfMfu order, and the solve data builder pairs
            // them with Units by position.
            foreach (var mfu in listOfMfu) unitFilePaths.Add(mfu.UnitPath);
            var solveData = MultiFamilyTools.CreateSolveDataFromViewModels(GeneralInfo, Units.ToList(), unitFilePaths);
            // The origin passed in ("Remote" or "Local") overrides whatever the builder set.
            solveData.SolveOrigin = solveOrigin;
            MultiFamilyTools.SaveMultiFamilySolveData(stripDoc, solveData);
            // A second save keeps the stored solve data in the file.
            stripDoc.Save();
        }
        catch (Exception ex)
        {
            // A failure stamping the data must not discard a strip drawing that
            // otherwise assembled correctly.
            Logger.LogWarning($"{nameof(SolveHandler)}: Failed to save multi-family solve data - {ex.Message}");
        }
    }

    /// <summary>
    /// Publishes the assembled strip drawing's DWF/DWFx/PDF set and its Pipeline
    /// Connect and FBX/IFC outputs.
    /// </summary>
    private void PublishAssembledOutputs(
        Document stripDoc,
        Document doc,
        GarbeRen.Common.Models.ProjectSettings ps,
        string solvedFilePath,
        string outputAssembledProject,
        bool saveAsCloudModel)
    {
        // Publishes three kinds of output one after another. Only the Pipeline Connect step has
        // its own try block, so a failure there is recorded and FBX/IFC export still runs.
        Logger.LogDebug($"{nameof(SolveHandler)}.{nameof(PublishAssembledOutputs)}");
        var jobName = GeneralInfo.JobName;
        // By default the output goes to outputAssembledProject under the general job name. The
        // custom-location and custom-name flags override these two values independently.
        var outputLocation = outputAssembledProject;

        if (GeneralInfo.IsOutPutLocationCustom)
        {
            outputLocation = GeneralInfo.OutputLocation;
        }

        if (GeneralInfo.IsOutPutNameCustom)
        {
            jobName = GeneralInfo.OutputName;
        }

        // The Connect and FBX/IFC exports take diSolved, which always points at
        // outputAssembledProject, even when a custom output location is chosen.
        var diSolved = new DirectoryInfo(outputAssembledProject);

        #region publish DWF/DWFx/PDF

        // When the source document is in the cloud and the result is saved as a cloud model, the
        // DWF/DWFx/PDF set and the FBX/IFC exports are skipped here. Pipeline Connect still runs.
        var publishFromCloudManifest = doc.IsModelInCloud && saveAsCloudModel;
        var wantsPublishedSet =
            GeneralInfo.IsDWF || GeneralInfo.IsDWFx || GeneralInfo.IsPDF;

        if (!publishFromCloudManifest && wantsPublishedSet)
        {
            // Only SolvedFileName is filled: the solved path's file name without its extension, so
            // "C:\Out\Job.rvt" gives "Job".
            var rvtFile = new GarbeRen.Common.Models.RevitProjectFile();
            rvtFile.SolvedFileName = Path.GetFileNameWithoutExtension(solvedFilePath);

            Logger.LogTrace(
                $"Publishing DWF/DWFx/PDF for assembled MultiFamily project: {GeneralInfo.JobName}",
                new Dictionary<string, string>
                {
                    {"OutputLocation", outputLocation},
                    {"OutputName", jobName},
                    {"PublishDWF", Conversions.ToString(GeneralInfo.IsDWF)},
                    {"PublishDWFx", Conversions.ToString(GeneralInfo.IsDWFx)},
                    {"PublishPDF", Conversions.ToString(GeneralInfo.IsPDF)}
                });

            // Files produced by publishing are added to AssembledOutputFiles.
            SolveTools.PublishFormat_DWF_DWFx_PDF(outputLocation, jobName, OptSels, doc,
                stripDoc, rvtFile, GeneralInfo.IsDWF, GeneralInfo.IsDWFx, GeneralInfo.IsPDF, false,
                null, true, AssembledOutputFiles, null);

            Logger.LogTrace(
                $"Finish publishing DWF/DWFx/PDF for assembled MultiFamily project: {GeneralInfo.JobName}",
                null);
        }

        #endregion

        #region Pipeline Connect

        try
        {
            // Connect output is produced only when it is enabled and SettingTools reports Xray as
            // installed. Any failure is recorded in the shared failure list and does not stop the
            // FBX/IFC step.
            if (GeneralInfo.IsConnect && SettingTools.IsXrayInstalled())
                SolveTools.GenerateMaterialForUnit(doc, stripDoc, diSolved, solvedFilePath, saveAsCloudModel, ps, AssembledConnectOutputFiles);
        }
        catch (Exception ex)
        {
            ExtApp.thisApp.sl.GarbeRenFailureMessages.Add(new GarbeRen.Common.Models.FailureMessage(ex.StackTrace, "Error exporting Pipeline Connect : " + ex.Message));
            Logger.LogWarning(ex);
        }

        #endregion

        #region FBX and IFC
        // FBX and IFC follow their own general flags. Which of them are actually written is
        // decided inside ExportIFCAndFBXForUnit.
        if (!publishFromCloudManifest)
            SolveTools.ExportIFCAndFBXForUnit(doc, stripDoc, diSolved, solvedFilePath, saveAsCloudModel,
                GeneralInfo.IsFBX, GeneralInfo.IsIFC);
        #endregion
    }

    /// <summary>
    /// Solves one multi-family unit from start to finish: it copies the unit's project into its job
    /// folder, applies the unit's options and export settings to the shared fields, prepares and
    /// saves the document, solves and publishes it, adds a MultiFamilyUnit to listOfMfu, and
    /// returns the solved path, template version and collected links.
    /// </summary>
    private async Task<MultiFamilyUnitSolveResult> SolveMultiFamilyUnit(
        GarbeRen.Common.ViewModels.UnitTabViewModel unit,
        MultiFamilySolveContext context,
        List<string> namesOfNotUsedBackupFolders,
        List<MultiFamilyUnit> listOfMfu)
    {
        // General settings are copied onto the unit before the folder is resolved, because
        // JobLocation and JobName may come from the general tab.
        ApplyGeneralSettingsToUnit(unit);

        var unitDestinationFolder = ResolveUnitOutputFolder(unit);

        // The solved model path is the job folder, a backslash, the job name, the solved extension
        // and ".rvt".
        var solvedModelPath = unitDestinationFolder + "\\" + unit.JobName +
                              GarbeRenDefaults.SolvedExtension + ".rvt";
        var ps = RevitProjectFileStep.GetProjectSettings(unit.ProjectFile, "");
        var diSolved = new DirectoryInfo(unitDestinationFolder);

        // A failed copy is only logged, and the solve goes on with whatever file is already at the
        // destination.
        CopyUnitProjectFile(unit, solvedModelPath);

        #region Option Selections

        // Replaces the shared OptSels with this unit's selections, which the later solve steps
        // read.
        OptSels = CollectUnitOptionSelections(unit);

        #endregion

        #region Exports

        // These shared export fields are overwritten for each unit, so after a multi-family solve
        // they hold the last unit's settings.
        ExportViews = unit.SettingsDetailView.Views;
        OutputCategory = unit.SettingsDetailView.OutputCategory;
        ExportPDF = unit.SettingsDetailView.IsExportPDF;
        ExportIFC = unit.SettingsDetailView.IsExportIFC;
        ExportFBX = unit.SettingsDetailView.IsExportFBX;
        ExportXray = unit.SettingsDetailView.IsExportXray;
        ThreeD = unit.SettingsDetailView.IsView3D;
        ThreeDActiveView = unit.SettingsDetailView.IsView3DActiveView;
        ThreeDSelViews = unit.SettingsDetailView.IsView3DSelViews;
        ThreeDAndPlans = unit.SettingsDetailView.IsView3DAndPlans;
        ViewPlans = unit.SettingsPlansView.ViewsList;
        ViewElevs = unit.SettingsElevsView.ViewsList;
        ExecRoutines = unit.IsRunSolveRoutines;
        // When 3D export is off, each export view model is cleared of its 3D flag so no 3D view is
        // produced for it.
        if (!unit.SettingsDetailView.IsView3D)
            foreach (ViewModel viewModel in ExportViews)
                viewModel.IsView3D = false;

        #endregion

        #region Prepare And Save Revit Document

        var doc = await GetRevitDocument(unit.ProjectFile, unit.IsSolveOnLspRemote, ps, unitDestinationFolder);

        var unitFileName = new FileInfo(unit.ProjectFile).Name;
        var templateVersion = 0;
        // The file name and template version are passed by reference and may be changed. The
        // template version goes back to the caller in the result.
        TestForNonParameterizedOptions(doc, ref unitFileName, ref templateVersion,
            namesOfNotUsedBackupFolders);
        var directoryInfo = new DirectoryInfo(unitDestinationFolder);
        UnpackMasterFile(doc, directoryInfo, unitDestinationFolder);

        // The project information values come from the unit, which may already hold the general
        // job values if ApplyGeneralSettingsToUnit copied them.
        SetProjectInformation(doc, new Dictionary<string, string>
        {
            { "Client Name", unit.ClientName },
            { "Project Address", unit.ProjectAddress },
            { "Subdivision", unit.Subdivision },
            { "Lot Number", unit.LotNumber }
        });

        // The prepared document is saved before the solve, so the solve starts from a saved state.
        doc.Save();

        #endregion

        #region Solve And Publish

        // Returns the path of the solved file, and through the out flag whether a cloud export
        // happened, which the publishing step below needs.
        var solvedFilePath = _SolveAndPublishProjToMultifamilyMaster(
            doc,
            unitDestinationFolder,
            out var didExportCloud);

        #endregion

        #region Assemble Unit Model

        // The entry is appended in the order units are solved. AssembleStripDrawing later indexes
        // this list alongside Units.
        listOfMfu.Add(new MultiFamilyUnit
        {
            UnitPath = solvedFilePath,
            // The unit model's own module quantity and frame type - listOfMfu is ordered by
            // unit tag, so rows here are module-identical, never alignment-paired.
            ModuleCount = context.Settings.RevitShortParams.ModulesPerUnit,
            FrameType = context.Settings.RevitShortParams.IsModularUnit ? context.Settings.RevitShortParams.FrameType : ""
        });
        MergeMultiFamilyWorkspacePaths(unit, doc, ResolveBuildType(solvedFilePath, doc.IsModelInCloud), unitDestinationFolder);

        // Progress moves once per solved unit here, and again once per link placed in
        // LinkUnitsIntoStrip.
        UpdateSolveProgress(SolveMultiFamilyProgress);

        #endregion

        #region Publish Unit Outputs

        // Unit outputs are published as a fresh solve, not an edit, with the master suffix on
        // Connect outputs and no job manifest copy.
        PublishUnitOutputs(
            doc,
            unit,
            solvedFilePath,
            diSolved,
            didExportCloud,
            isEditMultiFamily: false,
            jobUnitOutputs: null,
            connectOutputDirectory: null,
            connectOutputSuffix: MasterSuffix,
            copyJobManifestToOutput: false);

        // Starts from the document path with every link field empty. The three blocks below fill
        // the fields in order of increasing priority.
        var unitLink = new UnitLink(doc.PathName, "", "", "", "", "", "", "", "", "");
        // The RevitShortParams links are read whenever project settings exist.
        if (context.Settings != null)
        {

            // The short-parameter links set their fields first. The settings links below only fill
            // fields that are still empty, and the unit's spec links override both.
            if (context.Settings.RevitShortParams.Links.Count > 0)
            {
                foreach (var link in context.Settings.RevitShortParams.Links)
                {
                    // Each entry is read as "NAME=VALUE": the prefix is removed from the name,
                    // which is then lowercased to match. The value is the text between the first
                    // and second '='. For example, "ZENRERO_OBJ_1_0_LINK_BUILD_DOC=abc" gives
                    // "build_doc" and "abc". An entry with no '=' makes index [1] throw.
                    var StaffingPlanLink = link.Split('=')[0].Replace("ZENRERO_OBJ_1_0_LINK_", "");
                    var StaffingPlanLinkValue = link.Split('=')[1];
                    // Names that match none of the five cases are ignored.
                    switch (StaffingPlanLink.ToLower())
                    {
                        case "staffing_plan":
                            unitLink.StaffingPlan = StaffingPlanLinkValue;
                            break;
                        case "build_doc":
                            unitLink.BuildDoc = StaffingPlanLinkValue;
                            break;
                        case "weekly_planning":
                            unitLink.WeeklyPlanning = StaffingPlanLinkValue;
                            break;
                        case "pre_close_checklist":
                            unitLink.PreClose = StaffingPlanLinkValue;
                            break;
                        case "2d_aws":
                            unitLink.ClosetAWS = StaffingPlanLinkValue;
                            break;
                    }
                }
            }

            // Unlike RevitShortParams.Links, this list is checked for null before it is used.
            if (context.Settings.Links != null && context.Settings.Links.Count > 0)
            {
                foreach (var link in context.Settings.Links)
                {
                    var StaffingPlanLink = link.Split('=')[0].Replace("ZENRERO_OBJ_1_0_LINK_", "");
                    var StaffingPlanLinkValue = link.Split('=')[1];
                    switch (StaffingPlanLink.ToLower())
                    {
                        case "staffing_plan":
                            // A value set by the short-parameter links is kept; this one is used
                            // only as a fallback.
                            if (string.IsNullOrEmpty(unitLink.StaffingPlan))
                                unitLink.StaffingPlan = StaffingPlanLinkValue;
                            break;
                        case "build_doc":
                            if (string.IsNullOrEmpty(unitLink.BuildDoc))
                                unitLink.BuildDoc = StaffingPlanLinkValue;
                            break;
                        case "weekly_planning":
                            if (string.IsNullOrEmpty(unitLink.WeeklyPlanning))
                                unitLink.WeeklyPlanning = StaffingPlanLinkValue;
                            break;
                        case "pre_close_checklist":
                            if (string.IsNullOrEmpty(unitLink.PreClose))
                                unitLink.PreClose = StaffingPlanLinkValue;
                            break;
                        case "2d_aws":
                            if (string.IsNullOrEmpty(unitLink.ClosetAWS))
                                unitLink.ClosetAWS = StaffingPlanLinkValue;
                            break;
                    }
                }
            }
        }

        // Links from the unit's spec view overwrite all earlier values without a check. If a tag
        // repeats, the last one wins.
        if (unit.SettingsSpecsView is not null && unit.SettingsSpecsView.Links is not null && unit.SettingsSpecsView.Links.Count > 0)
        {
            foreach (var link in unit.SettingsSpecsView.Links)
            {
                // Tags are matched case-insensitively by lowercasing them, against the same five
                // names used above.
                switch (link.XrefTagName.ToLower())
                {
                    case "staffing_plan":
                        unitLink.StaffingPlan = link.LinkValue;
                        break;
                    case "build_doc":
                        unitLink.BuildDoc = link.LinkValue;
                        break;
                    case "weekly_planning":
                        unitLink.WeeklyPlanning = link.LinkValue;
                        break;
                    case "pre_close_checklist":
                        unitLink.PreClose = link.LinkValue;
                        break;
                    case "2d_aws":
                        unitLink.ClosetAWS = link.LinkValue;
                        break;
                }
            }
        }

        #endregion

        // templateVersion holds whatever TestForNonParameterizedOptions left in it, and stays 0 if
        // it was never changed.
        return new MultiFamilyUnitSolveResult(solvedFilePath, templateVersion, unitLink);
    }

    /// <summary>
    /// Changes the unit in place. The publish section and the job section are copied from the
    /// general tab independently, each under its own flag.
    /// </summary>
    private void ApplyGeneralSettingsToUnit(GarbeRen.Common.ViewModels.UnitTabViewModel unit)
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
    /// The folder is JobLocation\JobName and is created if it is missing, so the file copy and the
    /// solve that follow can write into it.
    /// </summary>
    private string ResolveUnitOutputFolder(GarbeRen.Common.ViewModels.UnitTabViewModel unit)
    {
        Logger.LogDebug($"{nameof(SolveHandler)}.{nameof(ResolveUnitOutputFolder)}");
        var unitDestinationFolder = Path.Combine(unit.JobLocation, unit.JobName);
        if (!Directory.Exists(unitDestinationFolder)) Directory.CreateDirectory(unitDestinationFolder);
        return unitDestinationFolder;
    }

    /// <summary>
    /// The copy overwrites an earlier solved file and has its read-only attribute cleared so it can
    /// be written. Any failure is only logged.
    /// </summary>
    private void CopyUnitProjectFile(GarbeRen.Common.ViewModels.UnitTabViewModel unit, string destinationPath)
    {
        Logger.LogDebug($"{nameof(SolveHandler)}.{nameof(CopyUnitProjectFile)}");
        var originalModelPath = new FileInfo(unit.ProjectFile);

        try
        {
            originalModelPath.CopyTo(destinationPath, overwrite: true);
            FileTools.ClearReadOnlyAttribute(destinationPath);
        }
        catch (Exception ex)
        {
            Logger.LogWarning(ex);
        }
    }

    private List<GarbeRen.Common.Models.OptSel> CollectUnitOptionSelections(GarbeRen.Common.ViewModels.UnitTabViewModel unit)
    {
        Logger.LogDebug($"{nameof(SolveHandler)}.{nameof(CollectUnitOptionSelections)}");
        var selPacks = new List<GarbeRen.Common.Models.OptPackage>();

        foreach (var group in unit.SelOptsControl.OptPackageGroups)
            foreach (
                var pack in group
                    .GetSelPacks()
            )
                selPacks.Add(pack);

        // Selections come from each option group through GetSelOpts(false), then "Always" is
        // appended, then "Mirror" for mirrored units.
        var optSels = new List<GarbeRen.Common.Models.OptSel>();
        foreach (var group in unit.SelOptsControl.OptGroups)
        foreach (var optSel in group.GetSelOpts(false))
            optSels.Add(optSel);

        optSels.Add(new GarbeRen.Common.Models.OptSel("ALWAYS", "Always", false));

        // Only a mirrored unit adds the "Mirror" selection and sets the shared Mirror flag.
        if (unit.IsMirrorProject)
        {
            optSels.Add(new GarbeRen.Common.Models.OptSel("MIRROR", "Mirror", false));
            Mirror = unit.IsMirrorProject;
        }

        return optSels;
    }

    /// <summary>
    /// Gives each project file a solved path inside diSolved and falls back to FileName when no
    /// solved name is set. For example, FileName "A" in "D:\Out" gives "D:\Out\A" + the solved
    /// extension + ".rvt".
    /// </summary>
    private void PrepareProjectFileSolvePaths(
        List<GarbeRen.Common.Models.RevitProjectFile> allProjectFiles,
        DirectoryInfo diSolved)
    {
        Logger.LogDebug($"{nameof(SolveHandler)}.{nameof(PrepareProjectFileSolvePaths)}");
        foreach (var rvtFile in allProjectFiles)
        {
            if (string.IsNullOrEmpty(rvtFile.SolvedFileName)) rvtFile.SolvedFileName = rvtFile.FileName;
            rvtFile.SolvedFilePath = diSolved.FullName + "\\" + rvtFile.SolvedFileName +
                                     GarbeRenDefaults.SolvedExtension + ".rvt";
        }
    }

    /// <summary>
    /// Goes through every open document that is valid and not itself a linked model, and unloads
    /// its links to the files about to be solved.
    /// </summary>
    private void UnloadSolveTargetLinks(
        UIApplication app,
        List<GarbeRen.Common.Models.RevitProjectFile> allProjectFiles)
    {
        Logger.LogDebug($"{nameof(SolveHandler)}.{nameof(UnloadSolveTargetLinks)}");
        foreach (Document doc1 in app.Application.Documents)
        {
            if (!doc1.IsValidObject || doc1.IsLinked) continue;
            UnloadSolveTargetLinksIn(doc1, allProjectFiles);
        }
    }

    private void UnloadSolveTargetLinksIn(
        Document hostDoc,
        List<GarbeRen.Common.Models.RevitProjectFile> allProjectFiles)
    {
        Logger.LogDebug($"{nameof(SolveHandler)}.{nameof(UnloadSolveTargetLinksIn)}");
        FilteredElementCollector linkTypes = new FilteredElementCollector(hostDoc);
        linkTypes.OfClass(typeof(RevitLinkType));
        foreach (RevitLinkType linkType in linkTypes)
        {
            // As in UnloadStripLinks, only top-level external link types are considered.
            if (!linkType.IsExternalFileReference() || linkType.IsNestedLink) continue;

            // The link's absolute path is turned into a user-visible string so it can be compared
            // with the project files' FilePath values.
            var linkPath = ModelPathUtils.ConvertModelPathToUserVisiblePath(linkType.GetExternalFileReference().GetAbsolutePath());
            // The comparison is exact and case-sensitive. A link is unloaded when any project file
            // has exactly the same path.
            if (allProjectFiles.Where(x => x.FilePath == linkPath).ToList().Count > 0)
                linkType.Unload(null);
        }
    }
}
