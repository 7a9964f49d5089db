using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Linq;
using System.Threading.Tasks;
using GarbeRen.Common;
using static GarbeRen.Common.GarbeRenXml;
using GarbeRen.Common.Models;
using Autodesk.Revit.DB;
using Autodesk.Revit;
using Autodesk.Revit.UI;
using Autodesk.Revit.DB.Plumbing;
using Autodesk.Revit.DB.Architecture;
using Autodesk.Revit.DB.Electrical;
using System.IO;
using Autodesk.Revit.DB.Mechanical;
using System.Security.Principal;
using Newtonsoft.Json;
using System.Linq.Expressions;
using GarbeRen.Revit.Views;
using System.Windows.Documents;
using System.Windows.Diagnostics;
using GarbeRen.Revit.AutoDesk_Platform_Services;
using GarbeRen.Revit.AutoDesk_Platform_Services.Models;
using Duende.IdentityModel.Client;
using Duende.IdentityModel;
using Application = Autodesk.Revit.ApplicationServices.Application;
using ApplicationServices = Autodesk.Revit.ApplicationServices;
using FailureMessage = GarbeRen.Common.Models.FailureMessage;
using System.Windows.Threading;
using System.Windows;
using System.Windows.Media.Media3D;
using Newtonsoft.Json.Serialization;
using Microsoft.VisualBasic.ApplicationServices;
using System.CodeDom;

namespace GarbeRen.Revit
{
    public sealed partial class SolveTools
    {
        #region Material
        /// <summary>
        /// Leaves the leader line off on every room tag in the document except those passed in. It
        /// opens its own transaction, so it must not be called while another transaction on
        /// docSolve is open.
        /// </summary>
        public static void FixRoomTagIssueAfterMirror(Autodesk.Revit.DB.Document docSolve, List<RoomTag> doNotTouchRoomTags)
        {
            Logger.LogDebug($"{nameof(SolveTools)}.{nameof(FixRoomTagIssueAfterMirror)}");

            // Collect all the Room Tags
            FilteredElementCollector collector = new FilteredElementCollector(docSolve);
            // Tags are compared by Id below. Tags in doNotTouchRoomTags that are no longer valid
            // are dropped first, so only live ones take part in that comparison.
            var allRoomTags = collector.WhereElementIsNotElementType().OfType<RoomTag>().ToList();

            // Filter out the Element IDs from doNotTouchRoomTags which are no longer valid
            doNotTouchRoomTags = doNotTouchRoomTags.Where(rt => rt.IsValidObject).ToList();

            // Exclude Room Tags that exist in doNotTouchRoomTags
            var roomTagsToProcess = allRoomTags.Where(rt => doNotTouchRoomTags.All(x => x.Id != rt.Id)).ToList();

            // Start transaction to toggle the leader line setting for the room tags
            using (Transaction tx = new Transaction(docSolve, "FixRoomTagIssueAfterMirror"))
            {
                tx.Start();

                // Setting 0, 1, then 0 forces Revit to rewrite the leader state. A single write of
                // the current value may not change anything. Each tag that has the parameter ends
                // with the leader off, whatever it started as.
                foreach (var roomTag in roomTagsToProcess)
                {
                    // Get the Leader Line parameter
                    var leaderLineParam = roomTag.Parameters.Cast<Parameter>().FirstOrDefault(p => p.Definition.Name == "Leader Line");
                    if (leaderLineParam == null) continue;

                    // Toggle leader setting
                    leaderLineParam.Set(0);
                    leaderLineParam.Set(1);
                    leaderLineParam.Set(0);
                }

                tx.Commit();
            }
        }
        /// <summary>
        /// Writes the xray XML for the solved model. The folder comes from fi, but the file name
        /// comes from docSolve's own path. For example, PathName "Lot1.rvt" gives "&lt;export
        /// dir&gt;\Lot1.xml".
        /// </summary>
        public static void GenerateMaterialForUnit(Document doc, Autodesk.Revit.DB.Document docSolve, DirectoryInfo diSolved, string solveFilePath, bool saveAsCloudModel, ProjectSettings ps, List<string> outputFiles = null)
        {
            Logger.LogDebug($"{nameof(SolveTools)}.{nameof(GenerateMaterialForUnit)}");

            UIDocument uidoc = new UIDocument(docSolve);

            var fi = new FileInfo(solveFilePath);

            // Update fi if the source model was stored on BIM360/ACC, but the user selected to save it locally.
            if (doc.IsModelInCloud && saveAsCloudModel)
            {
                // The rest of this method uses only the directory of fi. The title only matters
                // for consistency with the export method below.
                fi = new FileInfo($"{diSolved.FullName}\\{docSolve.Title}.rvt");
            }
            var diExportDirPath = fi.DirectoryName;

            Document doc2 = uidoc.Document;
            string xrayPath = Path.Combine(diExportDirPath, $"{Path.GetFileNameWithoutExtension(doc2.PathName)}.xml");
            XrayCollect(doc2, xrayPath, null, ps);
            // The path is added only when the caller passes a list, and it is added even if the
            // XML was not written.
            if (outputFiles != null) outputFiles.Add(xrayPath);
        }

        /// <summary>
        /// The FBX and IFC exports are independent. FBX runs first when both are set, and neither
        /// runs when both flags are false.
        /// </summary>
        public static void ExportIFCAndFBXForUnit(Document doc, Autodesk.Revit.DB.Document docSolve, DirectoryInfo diSolved, string solveFilePath, bool saveAsCloudModel, Boolean ExportFBX, Boolean ExportIFC)
        {
            Logger.LogDebug($"{nameof(SolveTools)}.{nameof(ExportIFCAndFBXForUnit)}");

            UIDocument uidoc = new UIDocument(docSolve);

            var fi = new FileInfo(solveFilePath);

            // Update fi if the source model was stored on BIM360/ACC, but the user selected to save it locally.
            if (doc.IsModelInCloud && saveAsCloudModel)
            {
                fi = new FileInfo($"{diSolved.FullName}\\{docSolve.Title}.rvt");
            }

            if (ExportFBX) { ExportFBXViews(uidoc.Document, fi); }

            if (ExportIFC) { ExportIFCViews(uidoc.Document, fi); }
        }
        #endregion

        /// <summary>
        /// Ids that do not resolve to an element in doc are skipped. Ids already in the list are
        /// skipped, and so are repeats within elementsToAdd, because the set grows as ids are
        /// added. The existing order of targetList is kept.
        /// </summary>
        public static void AddUniqueElements(ref List<ElementId> targetList, IEnumerable<ElementId> elementsToAdd, Document doc)
        {
            Logger.LogDebug($"{nameof(SolveTools)}.{nameof(AddUniqueElements)}");

            // Create a HashSet for fast existence checking
            var existingSet = targetList.ToHashSet();

            // Iterate through elements to add
            foreach (ElementId elementId in elementsToAdd)
            {
                // Get the element once and check both conditions
                Element element = doc.GetElement(elementId);
                if (!existingSet.Contains(elementId) && element != null)
                {
                    targetList.Add(elementId);
                    existingSet.Add(elementId); // Add to HashSet for future checks
                }
            }
        }

        // Helper method for safe batch operations with individual element fallback
        private static void ProcessElementsSafely(Document doc, 
                                                List<ElementId> elementIds, 
                                                Action<Document, ICollection<ElementId>> batchOperation,
                                                Action<Document, ElementId> individualOperation,
                                                string operationName)
        {
            // When the batch fails, each id is retried on its own. Ids that succeed on their own
            // stay applied, and only the ids that fail are reported.
            Logger.LogDebug($"{nameof(SolveTools)}.{nameof(ProcessElementsSafely)}");

            try
            {
                // Try batch operation first
                batchOperation(doc, elementIds);
            }
            catch (Exception ex)
            {
                var badElems = new List<ElementId>();
                string exceptionMessage = "";

                Logger.LogWarning($"{operationName} batch failed, falling back to individual {operationName.ToLower()}.");

                // Process elements individually to identify problematic ones
                foreach (ElementId elementId in elementIds)
                {
                    try
                    {
                        individualOperation(doc, elementId);
                    }
                    catch (Exception ex1)
                    {
                        // Only the first failure's text is kept. Each later failure puts its id
                        // after "ElementId ". For example, "ElementId is invalid" becomes
                        // "ElementId 5, is invalid", and then "ElementId 9, 5, is invalid", with
                        // the newest id first.
                        if (exceptionMessage == "") exceptionMessage = ex1.Message;
                        exceptionMessage = exceptionMessage.Replace("ElementId ", $"ElementId {elementId.ToString()}, ");
                        badElems.Add(elementId);
                        Logger.LogWarning($"Failed to {operationName.ToLower()} ElementId {elementId}");
                    }
                }

                // Report problematic elements
                if (badElems.Count > 0)
                {
                    Logger.LogWarning($"Total failed {operationName.ToLower()}s: {badElems.Count}");
                    string badElemsString = string.Join(", ", badElems.Select(eid => eid.ToString()));
                    // One message covers all failed ids in this call. It joins the failure list
                    // that ExtApp.thisApp.sl holds.
                    ExtApp.thisApp.sl.GarbeRenFailureMessages.Add(new FailureMessage(exceptionMessage, $"Failed to {operationName.ToLower()} ElementId(s): {badElemsString}"));
                }
            }
        }

        // Helper method for safe deletion with individual element fallback
        public static void DeleteElementsSafely(Document doc, List<ElementId> deletedElems)
        {
            Logger.LogDebug($"{nameof(SolveTools)}.{nameof(DeleteElementsSafely)}");

            ProcessElementsSafely(doc, 
                                deletedElems, 
                                (d, ids) => d.Delete(ids), 
                                (d, id) => d.Delete(id), 
                                "Delete");
        }

        // Helper method for safe move operations with individual element fallback
        public static void MoveElementsSafely(Document doc, List<ElementId> elementIds, XYZ translation)
        {
            Logger.LogDebug($"{nameof(SolveTools)}.{nameof(MoveElementsSafely)}");

            try
            {
                // Try to move all elements at once
                ElementTransformUtils.MoveElements(doc, elementIds, translation);
            }
            catch (Exception ex)
            {
                var badElems = new List<ElementId>();
                
                string exceptionMessage = "";

                Logger.LogWarning("Move batch failed, falling back to individual move.");

                // If bulk move fails, attempt to move each element separately
                foreach (ElementId elementId in elementIds)
                {
                    try
                    {
                        ElementTransformUtils.MoveElement(doc, elementId, translation);
                    }
                    catch (Exception ex1)
                    {
                        // Unlike the generic helper, this keeps the first stack trace rather than
                        // a message. Each element's own message goes only to the log.
                        if (exceptionMessage == "") exceptionMessage = ex1.StackTrace;
                        badElems.Add(elementId);
                        Logger.LogWarning($"Failed to move ElementId {elementId}: {ex1.Message}");
                    }
                }

                // Log problematic elements
                if (badElems.Count > 0)
                {
                    Logger.LogWarning($"Total failed moves: {badElems.Count}");
                    string badElemsString = string.Join(", ", badElems.Select(id => id.ToString()));
                    // One message covers all elements that could not be moved on their own.
                    ExtApp.thisApp.sl.GarbeRenFailureMessages.Add(new FailureMessage(exceptionMessage, $"Failed to move ElementId(s): {badElemsString}"));
                }
            }
        }

        #region "Static Solve"

        /// <summary>
        /// Returns the same EmailAttachments list that was passed in. Steps run in order, and
        /// cleanup only starts after every project file has been awaited.
        /// </summary>
        public static async Task<List<string>> SolveLot(UIApplication app, DispatchNote dn, Boolean isServer, SolveMultipleProjectsProgress SolveMultipleProjectsProgress, List<string> EmailAttachments)
        {
            Logger.LogDebug($"{nameof(SolveTools)}.{nameof(SolveLot)}");

            Logger.LogTrace("Is server running", new Dictionary<string, string> { { "isServer", isServer.ToString() } });

            #region "Step 1: Dispatch Note & GarbeRenXml File Processing"
            // This needs an active document in Revit; ActiveUIDocument is null when none is open.
            UIApplication uiapp = app.ActiveUIDocument.Application;
            UIDocument uidoc = app.ActiveUIDocument;
            Document doc = uidoc.Document;

            var xmlPath = $"{dn.JobDirectory.FullName}\\garberen.xml";

            // Initialize the data access layer with the configured connection string
            GarbeRen.Common.GarbeRenXml.garbeRenXmlStateService.InitializeGarbeRenXmlDataAccess(xmlPath);

            FileInfo jobFile = new FileInfo(xmlPath);
            var dbFile = dn.JobFile.FullName;
            var dao = SolveLotFactory.Create(dbFile);
            var jobDto = dao.GetJob(true);
            var jobName = jobDto.JobName;

            // Project settings are read from the xml path before PrepareJobFolderAndOptions can
            // replace it.
            var ps = GarbeRenXml.GetProjectSettings(xmlPath);

            #endregion

            #region Variable Setup

            // Parse options from dispatch note, with defaults from project settings

            var FilePrefix = jobName;

            // These stay false unless ParseOutputSettings turns them on from the job or the
            // dispatch note.
            var ExportFBX = false;
            var ExportIFC = false;
            var ExportXray = false;

            string solveFolderPath = dn.JobDirectory.FullName;

            List<string> failedFiles = new List<string>();

            var solveHandler = new SolveHandler();

            string solveFolderName = null;
            string solveFileName = null;

            ParseOutputSettings(jobDto, jobName, dn, ref FilePrefix, ref solveFolderPath, ref ExportFBX, ref ExportIFC, ref ExportXray);

            List<DirectoryInfo> outputFolderCreated = new List<DirectoryInfo>();
            List<FileInfo> outputFilesCreated = new List<FileInfo>();

            #endregion

            PrepareJobFolderAndOptions(dn, jobDto, ref xmlPath, ref solveFolderName, ref solveFileName, ref outputFolderCreated, ref outputFilesCreated);
            // PrepareJobFolderAndOptions can change xmlPath, so the job file is rebuilt. The
            // solved folder below is taken from this new location.
            jobFile = new FileInfo(xmlPath);

            #region "Step 2: Output path prep w/ var initialization"

            //Get specified dispatch note solve path without leftover leadin slash
            if (!Directory.Exists(solveFolderPath))
            {
                try
                {
                    Directory.CreateDirectory(solveFolderPath);
                }
                catch (Exception ex)
                {
                    // A failed create is only logged. Solving goes on, and later writes to this
                    // folder may fail instead.
                    Logger.LogWarning(ex);
                }
            }

            var options = BuildOptionSelections(jobDto, xmlPath);

            #endregion

            #region "Step 3: Revit Project file dataprep"

            // Define a subdirectory within the job folder for storing solved project files.
            // This ensures that the solved files are organized and easily accessible for further processing.
            var solveFolder = new DirectoryInfo(jobFile.Directory.FullName + $"\\{GarbeRenDefaults.SolvedCategory}");

            // Check if the solve folder exists; if not, create it to store solved files.
            if (!solveFolder.Exists)
            {
                solveFolder.Create();
            }


            //Dispatch Note Revit Project file work here
            var projectFiles = GarbeRenXml.GetRevitProjectFiles(xmlPath);

            // This runs before detaching, so the copies in the solved folder exist before the open
            // models are changed.
            PrepareRevitProjectFiles(projectFiles, solveFolderName, solveFolder);

            // Check open project files and update any models stored on ACC/BIM360 and detach from central.
            UpdateAndDetachSourceWorksharedModel(app, doc, projectFiles, true);

            #endregion

            // Add support for server side APS cloud based solving using the Autodesk Desktop Connector installed on this computer
            // For now just check TokenHandler.CurrentToken for user status.
            APSFolder cloudFolder = null;
            // Cloud solving needs both a signed-in token and a dispatch note that asks for it.
            // Otherwise cloudFolder stays null.
            bool solvedCloud = TokenHandler.CurrentToken != null && dn.CloudModel;

            // Prepare cloud job folder if needed
            if (solvedCloud)
            {
                cloudFolder = PrepareCloudJobFolder(xmlPath, jobName);
            }

            #region "Step 4: Solve Each Project File"
                            
            // Solve each project file
            await SolveEachProjectFile(app, uiapp, doc, jobDto, xmlPath, solveFolder, projectFiles, options, ExportFBX, ExportIFC, ExportXray, FilePrefix, solveFolderPath, isServer, SolveMultipleProjectsProgress, EmailAttachments, solvedCloud, cloudFolder, dn, failedFiles);

            // Update cloud state and cleanup temp files if needed
            PostSolveCleanup(isServer, dn, xmlPath, doc, solveFolderName, failedFiles, solvedCloud, cloudFolder, uiapp, projectFiles, SolveMultipleProjectsProgress);

            return EmailAttachments;

            #endregion
        }

        #endregion
    }
}
