/*
 * Steps used while solving a lot, all on the static SolveTools class: mirroring levels back,
 * resetting room tag leaders after a mirror, writing the XML and IFC/FBX outputs for a solved
 * unit, and deleting or moving element sets. SolveLot drives the whole job. It reads settings from
 * the job file and garberen.xml, prepares folders and project files, awaits the solve of each
 * project file, then cleans up. Delete and move first try one batch call. If that throws, they
 * retry each element alone and add one entry to the shared
 * ExtApp.thisApp.sl.GarbeRenFailureMessages list. Methods that start their own Transaction need no
 * other transaction open on that document.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Threading.Tasks;
using Autodesk.Revit.DB;
using Autodesk.Revit.DB.Architecture;
using Autodesk.Revit.UI;
using GarbeRen.Common;
using GarbeRen.Common.Models;
using GarbeRen.Revit.Views;
using GarbeRen.Revit.AutoDesk_Platform_Services.Models;

namespace GarbeRen.Revit {
public static partial class SolveTools
{
    /// <summary>
    /// Mirrors every Level in doc across a vertical plane through the origin: Y-normal when
    /// IsRotatedPlanForMirror is set, X-normal otherwise. Any exception, including one from the
    /// transaction, is only logged as a warning, so callers get no sign of failure.
    /// </summary>
    public static void MirrorLevelsBack(Document doc)
    {
        try
        {
            Logger.LogDebug($"{nameof(SolveTools)}.{nameof(MirrorLevelsBack)}");
            IList<Element> levels = new FilteredElementCollector(doc).OfClass(typeof(Level)).ToElements();
            Plane mirrorPlane;

            if (ExtApp.thisApp.IsRotatedPlanForMirror)
            {
                mirrorPlane = Plane.CreateByNormalAndOrigin(new XYZ(0.0, 1.0, 0.0), new XYZ(0.0, 0.0, 0.0));
            }
            else
            {
                mirrorPlane = Plane.CreateByNormalAndOrigin(new XYZ(1.0, 0.0, 0.0), new XYZ(0.0, 0.0, 0.0));
            }

            using (Transaction trans = new Transaction(doc, "Mirror Levels Back"))
            {
                trans.Start();
                var elementIdsToMirror = new List<ElementId>();
                var pinnedStates = new Dictionary<ElementId, bool>();

                // Pins are lifted before mirroring, and each level's original state is kept in
                // pinnedStates so it can be restored afterwards.
                foreach (Level e in levels)
                {
                    pinnedStates[e.Id] = e.Pinned;
                    if (e.Pinned)
                    {
                        e.Pinned = false;
                    }
                    elementIdsToMirror.Add(e.Id);
                }

                // With mirrorCopies false the existing levels are mirrored in place, so no new
                // level elements are created.
                ElementTransformUtils.MirrorElements(doc, elementIdsToMirror, mirrorPlane, false);

                // Only levels that were pinned before get re-pinned; the rest stay unpinned.
                foreach (Level level in levels)
                {
                    if (pinnedStates[level.Id])
                    {
                        level.Pinned = true;
                    }
                }
                // If an exception skips this commit, disposing the started transaction rolls it
                // back, and the pin changes are undone too.
                trans.Commit();
            }
        }
        catch (Exception ex)
        {
            Logger.LogWarning(ex);
        }
    }

    /// <summary>
    /// One-shot Idling handler: it unsubscribes itself so it runs once, then raises
    /// _continueAfterCommandEvent.
    /// </summary>
    private static void OnIdling(object sender, Autodesk.Revit.UI.Events.IdlingEventArgs e)
    {
        ((UIApplication)sender).Idling -= new System.EventHandler<Autodesk.Revit.UI.Events.IdlingEventArgs>(OnIdling);
        _continueAfterCommandEvent.Raise();
    }

    /// <summary>
    /// Picks room tags by their leader state and overlap with protected tags, then sets LEADER_LINE
    /// on each picked tag in one transaction. Because the last value set is 0, every picked tag
    /// that has the parameter ends with its leader turned off.
    /// </summary>
    public static void FixRoomTagIssueAfterMirror(Document docSolve, List<RoomTag> doNotTouchRoomTags)
    {
        Logger.LogDebug($"{nameof(SolveTools)}.{nameof(FixRoomTagIssueAfterMirror)}");
        
        FilteredElementCollector fec = new FilteredElementCollector(docSolve);
        List<RoomTag> roomTags = (fec.WhereElementIsNotElementType().OfType<RoomTag>()).ToList();
        // Drops protected tags that are no longer valid objects before their dimensions are read.
        doNotTouchRoomTags = doNotTouchRoomTags.Where(rt => rt.IsValidObject).ToList();
        
        // Find roomtags with lines that do not break from spec tags and not inside view crop
        List<RoomTag> rtsWithLines = roomTags.Where(rt =>
        {
            // Selection rule: a tag without a leader is always kept; a tag with a leader and no
            // broken lines is dropped; a tag with a leader and broken lines is kept unless it
            // overlaps a protected tag.
            var ret = true;
            var dimToCheck = RevitAPIUE.ElementTools.GetElementDimensions(rt);
            ViewSketch viewSketch = null;

            if (rt.OwnerViewId != ElementId.InvalidElementId)
            {
                viewSketch = docSolve.GetElement(rt.OwnerViewId) as ViewSketch;
            }

            if ((rt.AreAnyLinesBrokenForRoomTag() == true) && (rt.HasLeader == true))
            {
                if ((doNotTouchRoomTags != null) && (doNotTouchRoomTags.Count > 0))
                {
                    foreach (RoomTag dnttRoomTag in doNotTouchRoomTags)
                    {
                        var dimRoomTagToCheck = RevitAPIUE.ElementTools.GetElementDimensions(dnttRoomTag);
                        // When the tag's owner view is a ViewSketch with ShowConstraints off,
                        // overlap is tested directly. Otherwise the protected tag must first pass
                        // GetVisibilityAtCoord for its UI view name.
                        if(viewSketch != null && viewSketch.ShowConstraints == false)
                        {
                           if (RevitAPIUE.ElementTools.CheckIfEleToEleBBoxOverlapped(dnttRoomTag, dimRoomTagToCheck, rt, dimToCheck, null, null, docSolve) == true) //infinity / loop prone
                            {
                                // One overlapping protected tag is enough to drop the tag, so the
                                // loop stops here.
                                ret = false;
                                break;
                            }
                        }
                        else if (RevitAPIUE.ElementTools.GetVisibilityAtCoord(dnttRoomTag.Tag.UIViewName, docSolve) == true) //infinity / loop prone
                        {
                            if (RevitAPIUE.ElementTools.CheckIfEleToEleBBoxOverlapped(dnttRoomTag, dimRoomTagToCheck, rt, dimToCheck, null, null, docSolve) == true) //infinity / loop prone
                            {
                                ret = false;
                                break;
                            }
                        }  
                    }
                }
            }
            else if ((rt.HasLeader == true))
            {
                ret = false;
            }

            return ret;
        }).ToList();

        using (Transaction t = new Transaction(docSolve, "FixRoomTagIssueAfterMirror"))
        {
            t.Start();
            foreach (RoomTag rt in rtsWithLines)
            {
                // This looks the parameter up by its built-in id, so the UI language does not
                // matter. A tag without the parameter is skipped.
                Parameter roomHasLine = rt.get_Parameter(BuiltInParameter.LEADER_LINE);
                if (roomHasLine == null) continue;
                // The value ends at 0 whatever it was before, with 1 set in between.
                roomHasLine.Set(0);
                roomHasLine.Set(1);
                roomHasLine.Set(0);
            }
            t.Commit();
        }
    }

    public static void GenerateMaterialForUnit(Document doc, Document docSolve, DirectoryInfo diSolved, string solveFilePath, bool saveAsCloudModel, ProjectSettings ps, List<string> outputFiles = null)
    {
        Logger.LogDebug($"{nameof(SolveTools)}.{nameof(GenerateMaterialForUnit)}");

        var unitUIDocument = new UIDocument(docSolve);
        FileInfo fileinfo = new FileInfo(solveFilePath);
        if (doc.IsModelInCloud && saveAsCloudModel)
        {
            // Only the directory of this path is used later; the Title-based file name itself is
            // never read.
            fileinfo = new FileInfo(diSolved.FullName + "\\" + docSolve.Title + ".rvt");
        }

        Document solveModel = unitUIDocument.Document;
        string xmlOutputFile = Path.Combine(fileinfo.DirectoryName, Path.GetFileNameWithoutExtension(solveModel.PathName) + ".xml");

        XrayCollect(solveModel, xmlOutputFile, null, ps);

        // outputFiles is optional; when given, it collects the XML path for the caller.
        if (outputFiles != null) outputFiles.Add(xmlOutputFile);
    }

    /// <summary>
    /// Uses the same folder choice as GenerateMaterialForUnit and runs FBX export before IFC
    /// export, each only when its flag is true.
    /// </summary>
    public static void ExportIFCAndFBXForUnit(Document doc, Document docSolve, DirectoryInfo diSolved, string solveFilePath, bool saveAsCloudModel, bool ExportFBX, bool ExportIFC)
    {
        Logger.LogDebug($"{nameof(SolveTools)}.{nameof(ExportIFCAndFBXForUnit)}");

        var unitUIDocument = new UIDocument(docSolve);
        FileInfo fileinfo = new FileInfo(solveFilePath);
        if (doc.IsModelInCloud && saveAsCloudModel)
        {
            fileinfo = new FileInfo(diSolved.FullName + "\\" + docSolve.Title + ".rvt");
        }

        if (ExportFBX) ExportFBXViews(unitUIDocument.Document, fileinfo);
        if (ExportIFC) ExportIFCViews(unitUIDocument.Document, fileinfo);
    }
    
    /// <summary>
    /// Runs a whole job in order: settings, folder preparation, project file preparation, optional
    /// cloud folder, the awaited per-file solve, then cleanup. The returned list is the same
    /// outputFiles instance the caller passed, or null by default.
    /// </summary>
    public static async Task<List<string>> SolveLot(UIApplication uiapp, DispatchNote ln, bool isServer = false, SolveMultipleProjectsProgress smpp = null, List<string> outputFiles = default)
    {
        Logger.LogDebug($"{nameof(SolveTools)}.{nameof(SolveLot)}");
        
        var isServerDict = new Dictionary<string, string>();
        isServerDict.Add("isServer", isServer.ToString());
        Logger.LogTrace("Is server running", isServerDict);

        var uiAppOriginal = uiapp.ActiveUIDocument.Application;
        var uiDoc = uiapp.ActiveUIDocument;
        var doc = uiDoc.Document;
        
        string garbeRenFile = ln.JobDirectory.FullName + "\\garberen.xml";
        // The XML state service is initialized with garberen.xml before any settings are read from
        // it.
        GarbeRen.Common.GarbeRenXml.garbeRenXmlStateService.InitializeGarbeRenXmlDataAccess(garbeRenFile);
        var garbeRenXmlInfo = new FileInfo(garbeRenFile);
        var solveFilePath = ln.JobFile.FullName;
        var solveLotDao = GarbeRen.Common.SolveLotFactory.Create(solveFilePath);
        var jsl = solveLotDao.GetJob(true);
        var jobname = jsl.JobName;

        var projectSettings = GarbeRen.Common.GarbeRenXml.GetProjectSettings(garbeRenFile);

        string OutputFilePath = jobname;
        string JobFolderPath = ln.JobDirectory.FullName;
        var solvedFiles = new List<string>();
        var solveHandler = new SolveHandler();

        bool ExportIFCFromSavedLot = false;
        bool ExportFBXFromSavedLot = false;
        bool CreateMaterialFromSavedLot = false;
        //Get info from the solve lot
        ParseOutputSettings(jsl, jobname, ln, ref OutputFilePath, ref JobFolderPath, ref CreateMaterialFromSavedLot, ref ExportIFCFromSavedLot, ref ExportFBXFromSavedLot);

        var emptyJobFolders = new List<DirectoryInfo>();
        var emptyJobFiles = new List<FileInfo>();

        string jobFilePath = null;
        string jobFileLdgPath = null;
        // This may redirect garbeRenFile, so the FileInfo is rebuilt afterwards to point at the
        // possibly new file.
        PrepareJobFolderAndOptions(ln, jsl, ref garbeRenFile, ref jobFilePath, ref jobFileLdgPath, ref emptyJobFolders, ref emptyJobFiles);
        garbeRenXmlInfo = new FileInfo(garbeRenFile);

        // A failure to create the job folder is only logged, and solving carries on.
        if (Directory.Exists(JobFolderPath) == false)
        {
            try
            {
                Directory.CreateDirectory(JobFolderPath);
            }
            catch (Exception eDir)
            {
                Exception ex = eDir;
                Logger.LogWarning(ex);
            }
        }

        // Built after PrepareJobFolderAndOptions so that it reads the possibly redirected
        // garbeRenFile.
        var finalOptionSelections = BuildOptionSelections(jsl, garbeRenFile);

        // Solved results go into a GarbeRenDefaults.SolvedCategory subfolder beside garberen.xml,
        // created when missing.
        var jobFolder = new DirectoryInfo(garbeRenXmlInfo.Directory.FullName + "\\" + GarbeRenDefaults.SolvedCategory);
        if (jobFolder.Exists == false)
            jobFolder.Create();

        //open each project into revit application
        var revitFilesInfo = GarbeRen.Common.GarbeRenXml.GetRevitProjectFiles(garbeRenFile);
        PrepareRevitProjectFiles(revitFilesInfo, jobFilePath, jobFolder);
        UpdateAndDetachSourceWorksharedModel(uiapp, doc, revitFilesInfo, true);
        APSFolder jobFolderCloud = null;
        // Cloud output is used only when an APS token exists and the dispatch note asks for a
        // cloud model; otherwise jobFolderCloud stays null.
        bool useApsCloudModel = AutoDesk_Platform_Services.TokenHandler.CurrentToken != null && ln.CloudModel == true;
        if (useApsCloudModel) jobFolderCloud = PrepareCloudJobFolder(garbeRenFile, jobname);
        
        await SolveEachProjectFile(uiapp, uiAppOriginal, doc, jsl, garbeRenFile, jobFolder, revitFilesInfo, finalOptionSelections, CreateMaterialFromSavedLot, ExportIFCFromSavedLot, ExportFBXFromSavedLot, OutputFilePath, JobFolderPath, isServer, smpp, outputFiles, useApsCloudModel, jobFolderCloud, ln, solvedFiles);
        
        //Cleanup the job info
        PostSolveCleanup(isServer, ln, garbeRenFile, doc, jobFilePath, solvedFiles, useApsCloudModel, jobFolderCloud, uiAppOriginal, revitFilesInfo, smpp);

        return outputFiles;
    }

    /// <summary>
    /// Appends ids that are neither in targetList yet nor unresolvable in doc, keeping order.
    /// existing grows as ids are added, so duplicates inside elementsToAdd are filtered too.
    /// Example: target [1,2] and add [2,3,3,99], where 99 is not in doc, gives [1,2,3].
    /// </summary>
    public static void AddUniqueElements(ref List<ElementId> targetList, IEnumerable<ElementId> elementsToAdd, Document doc)
    {
        Logger.LogDebug($"{nameof(SolveTools)}.{nameof(AddUniqueElements)}");
        
        var existing = new HashSet<ElementId>(targetList);

        foreach (var e in elementsToAdd)
        {
            Element elem = doc.GetElement(e);
            // Only add if it's NOT already there AND it exists in this doc
            if (!existing.Contains(e) && elem != null)
            {
                targetList.Add(e);
                existing.Add(e);
            }
        }
    }

    /// <summary>
    /// Runs batchOperation on all ids. If it throws, individualOperation is tried on each id in
    /// turn; ids that fail again are logged and reported once through the shared failure list. A
    /// batch that succeeds records nothing.
    /// </summary>
    private static void ProcessElementsSafely(Document doc, List<ElementId> elementIds, Action<Document, ICollection<ElementId>> batchOperation, Action<Document, ElementId> individualOperation, string operationName)
    {
        Logger.LogDebug($"{nameof(SolveTools)}.{nameof(ProcessElementsSafely)}");
        
        try
        {
            batchOperation(doc, elementIds);
        }
        catch (Exception ex)
        {
            var failedIds = new List<ElementId>();
            string errorMessages = "";
            
            Logger.LogWarning($"{operationName} batch failed, falling back to individual {operationName.ToLower()}.");
            
            foreach (ElementId eid in elementIds)
            {
                try
                {
                    individualOperation(doc, eid);
                }
                catch (Exception ex2)
                {
                    // errorMessages keeps the first failure's message. Every failure, including
                    // the first, then inserts its id after each "ElementId ". Example: id 5
                    // failing with "ElementId is invalid" gives "ElementId 5, is invalid". A later
                    // failure of id 7 makes it "ElementId 7, 5, is invalid".
                    if (errorMessages == "")
                        errorMessages = ex2.Message;
                    errorMessages = errorMessages.Replace("ElementId ", $"ElementId {eid.ToString()}, ");
                    failedIds.Add(eid);
                    Logger.LogWarning($"Failed to {operationName.ToLower()} ElementId {eid}");
                }
            }
            
            if (failedIds.Count > 0)
            {
                Logger.LogWarning($"Total failed {operationName.ToLower()}s: {failedIds.Count}");
                string failedIdsString = string.Join(", ", failedIds.Select(eid => eid.ToString()));
                // One FailureMessage is added per call, listing every failed id joined by commas.
                ExtApp.thisApp.sl.GarbeRenFailureMessages.Add(new GarbeRen.Common.Models.FailureMessage(errorMessages, $"Failed to {operationName.ToLower()} ElementId(s): {failedIdsString}"));
            }
        }
    }

    /// <summary>
    /// Delete variant of ProcessElementsSafely: the batch deletes the whole list, and the fallback
    /// deletes one id at a time.
    /// </summary>
    public static void DeleteElementsSafely(Document doc, List<ElementId> deletedElems)
    {
        Logger.LogDebug($"{nameof(SolveTools)}.{nameof(DeleteElementsSafely)}");
        
        ProcessElementsSafely(doc, deletedElems,
            (d, ids) => d.Delete(ids),
            (d, id) => d.Delete(id),
            "Delete");
    }

    /// <summary>
    /// Follows the same batch-then-individual pattern as ProcessElementsSafely, but written out for
    /// MoveElements with one translation vector.
    /// </summary>
    public static void MoveElementsSafely(Document doc, List<ElementId> elementIds, XYZ translation)
    {
        Logger.LogDebug($"{nameof(SolveTools)}.{nameof(MoveElementsSafely)}");
        
        try
        {
            ElementTransformUtils.MoveElements(doc, elementIds, translation);
        }
        catch (Exception ex)
        {
            var failedIds = new List<ElementId>();
            string errorMessages = "";
            
            Logger.LogWarning("Move batch failed, falling back to individual move.");
            
            foreach (ElementId eid in elementIds)
            {
                try
                {
                    ElementTransformUtils.MoveElement(doc, eid, translation);
                }
                catch (Exception ex2)
                {
                    // Here the first failure's stack trace, not its message, becomes the recorded
                    // error text. Per-id messages go only to the log.
                    if (errorMessages == "")
                        errorMessages = ex2.StackTrace;
                    failedIds.Add(eid);
                    Logger.LogWarning($"Failed to move ElementId {eid}: {ex2.Message}");
                }
            }
            
            if (failedIds.Count > 0)
            {
                Logger.LogWarning($"Total failed moves: {failedIds.Count}");
                string failedIdsString = string.Join(", ", failedIds.Select(id => id.ToString()));
                ExtApp.thisApp.sl.GarbeRenFailureMessages.Add(new GarbeRen.Common.Models.FailureMessage(errorMessages, $"Failed to move ElementId(s): {failedIdsString}"));
            }
        }
    }
} // Public module
} // Namespace
