/*
 * Solves a batch of Revit project files for one lot job. For each listed file it checks the file's
 * option rule and copies the source into the solved folder. It then opens that copy and processes,
 * solves and optionally mirrors it, publishes and exports it, saves and closes it, and writes a
 * journal entry. ExtApp.thisApp.sl is replaced for every file and is shared by the loop, the core
 * routine and their error handlers. The mirror step posts a native Revit command and awaits a
 * TaskCompletionSource, so solving resumes only after that command finishes. The copy must happen
 * before SolveProjectFileCore, which opens the copied path rather than the source.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.IO;
using System.Linq;
using System.Threading.Tasks;
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;
using Autodesk.Revit.UI.Events;
using GarbeRen.Common;
using GarbeRen.Common.Models;
using GarbeRen.Revit.Models;
using Microsoft.VisualBasic;
using System.Runtime.CompilerServices;

namespace GarbeRen.Revit
{
    public static partial class SolveTools
    {

        /// <summary>
        /// Processes RevitProjectFiles in order; one file failing to copy or solve does not stop
        /// the rest, and each file advances the progress counter exactly once whether it is
        /// skipped, fails or completes.
        /// </summary>
        private static async Task SolveEachProjectFile(
        UIApplication app
        , UIApplication uiapp
        , Autodesk.Revit.DB.Document doc
        , DataIsolation.DTOs.SolveLotDto solveLotJob
        , string lspecfile
        , DirectoryInfo diSolved
        , List<Common.Models.RevitProjectFile> RevitProjectFiles
        , List<OptSel> OptSels
        , bool PublishDWF
        , bool PublishDWFx
        , bool PublishPDF
        , string OutputName
        , string OutputLocation
        , bool isServer
        , Views.SolveMultipleProjectsProgress SolveMultipleProjectsProgress
        , List<string> EmailAttachments
        , bool saveAsCloudModel
        , AutoDesk_Platform_Services.Models.APSFolder? jobFolder
        , Common.Models.DispatchNote dn
        , List<string>? listOfPublishedFiles)
        {
            Logger.LogDebug($"{nameof(SolveTools)}.{nameof(SolveEachProjectFile)}");

            // Only its Directory is used, as the folder that receives each file's journal entry
            // through WriteSolveLog.
            FileInfo fi = new FileInfo(lspecfile);

            // set up solution for analysis files.
            //
            Autodesk.Revit.DB.Document master_coordination_document = null;
            ObservableCollection<DataIsolation.DTOs.ProjectDetailsFileDto> project_details_files = solveLotJob.ProjectDetailsFiles;
            bool collectProjectDetails = solveLotJob.CollectDetails;
            // The master coordination model is opened only when details are collected; it is
            // shared by every file in the loop and closed once after the loop ends.
            if (collectProjectDetails) master_coordination_document = DetailSettingTools.GetMasterCoordinationModel(app, lspecfile);

            foreach (RevitProjectFile rpf in RevitProjectFiles)
            {
                // Passed on as is_upload_deferred, so it is true only for a cloud model that is
                // not being saved back as a cloud model.
                bool is_cloud_model = rpf.IsCloudModel && !saveAsCloudModel;
                // A fresh solve log for each file; SolveProjectFileCore and the catch below record
                // failures into this instance.
                ExtApp.thisApp.sl = new Models.SolveLog(SolveRequest.SolveMultipleProjects);

                // An empty or null rule never skips a file; a non-empty rule skips it when
                // OptionRule.SolveRule returns false for the current option selections.
                bool does_not_satisfy_rule_to_solve = !string.IsNullOrEmpty(rpf.Rule) && !OptionRule.SolveRule(OptSels, rpf.Rule);

                // Runs before the existence check below, and only for cloud models whose rule
                // allows solving.
                if (rpf.IsCloudModel && !does_not_satisfy_rule_to_solve)
                    ProjectTools.SetCloudModelLocalCacheFilepath(uiapp, rpf, doc);

                // check file exists
                //
                if (!File.Exists(rpf.SourceFilePath) || does_not_satisfy_rule_to_solve)
                {
                    // Skipped files still count toward progress in interactive mode, so the
                    // counter can reach the total.
                    if (!isServer)
                    {
                        SolveMultipleProjectsProgress.ElapsedTime = DateAndTime.Now.Subtract(SolveMultipleProjectsProgress.StartTime);
                        SolveMultipleProjectsProgress.CurrentValue += 1;
                        SolveMultipleProjectsProgress.WakeUp();
                    }

                    continue;
                }

                // copy file to destination
                //
                FileInfo fiSolved = new FileInfo(diSolved.FullName + $"\\{rpf.SolvedFileName}{GarbeRenDefaults.SolvedExtension}" + ".rvt");
                try
                {
                    FileInfo fi2 = new FileInfo(rpf.SourceFilePath);
                    // Overwrites any earlier solved copy. The name is SolvedFileName followed by
                    // the solved extension and ".rvt" inside diSolved; SolveProjectFileCore
                    // rebuilds the same path to open it.
                    fi2.CopyTo(fiSolved.FullName, true);

                    // remove read-only flag
                    FileTools.ClearReadOnlyAttribute(fiSolved.FullName);
                }
                catch (Exception ce)
                {
                    if (!isServer)
                    {
                        // In server mode a copy failure is not reported here; the file is simply
                        // skipped.
                        SolveHandler.HandleExceptionWhenCreatingSolvedFile(ce, nameof(SolveEachProjectFile));
                        SolveMultipleProjectsProgress.ElapsedTime = DateAndTime.Now.Subtract(SolveMultipleProjectsProgress.StartTime);
                        SolveMultipleProjectsProgress.CurrentValue += 1;
                        SolveMultipleProjectsProgress.WakeUp();
                    }

                    continue;
                }

                // progress
                if (!isServer)
                {
                    SolveMultipleProjectsProgress.Message = fiSolved.Name;
                    SolveMultipleProjectsProgress.WakeUp();
                }

                try
                {
                    // Any exception from the core solve is caught so the batch continues, and the
                    // journal entry below is still written for this file.
                    await SolveProjectFileCore(
                                app
                                , uiapp
                                , doc
                                , solveLotJob
                                , lspecfile
                                , diSolved
                                , rpf
                                , OptSels
                                , PublishDWF
                                , PublishDWFx
                                , PublishPDF
                                , OutputName
                                , OutputLocation
                                , isServer
                                , EmailAttachments
                                , saveAsCloudModel
                                , jobFolder
                                , dn
                                , master_coordination_document
                                , collectProjectDetails
                                , is_cloud_model
                                , listOfPublishedFiles);
                }
                catch (Exception ex)
                {
                    // Marks this file's solve log as failed and stores the exception message.
                    ExtApp.thisApp.sl.Failed = true;
                    ExtApp.thisApp.sl.GarbeRenFailureMessages.Add(new Common.Models.FailureMessage(ex.Message, "Unexpected failure."));
                    Logger.LogError("SolveLot", ex);
                }

                // write journal
                DirectoryInfo di = fi.Directory;
                RevitProjectFile rpf2 = rpf;
                FileInfo fiSolved2 = fiSolved;
                bool exportFBX = dn. ExportFBX;
                bool exportIFC = dn. ExportIFC;
                bool exportXray = dn. ExportXray;
                List<OptSel> OptSels3 = OptSels;
                // The mirror flag for the journal is taken from the option codes alone, without
                // reading rpf.DontMirror.
                bool flag = OptSels3.Any(o => o.Code == "MIRROR");
                // Runs for every file whose copy succeeded, including files whose solve threw.
                SolveTools.WriteSolveLog(di, null, rpf2, fiSolved2, OptSels, exportFBX, exportIFC, exportXray, flag, true, collectProjectDetails, true, false);

                // progress
                if (!isServer)
                {
                    // Elapsed time is measured from the progress window's start time, so it is
                    // cumulative for the whole batch.
                    SolveMultipleProjectsProgress.ElapsedTime = DateAndTime.Now.Subtract(SolveMultipleProjectsProgress.StartTime);
                    SolveMultipleProjectsProgress.CurrentValue += 1;
                    SolveMultipleProjectsProgress.WakeUp();
                }
            }

            // close master coordination document
            //
            if (master_coordination_document is not null)
                CloseCurrentDocument(
                    app,
                    doc,
                    master_coordination_document,
                    false);
        }

        // SOLVE A PROJECT FILE : BODY ----------------------------------------------------------
        //
        private static async Task SolveProjectFileCore(
          UIApplication app
          , UIApplication uiapp
          , Autodesk.Revit.DB.Document doc
          , DataIsolation.DTOs.SolveLotDto solveLotJob
          , string lspecfile
          , DirectoryInfo diSolved
          , RevitProjectFile rpf
          , List<OptSel> OptSels
          , bool PublishDWF
          , bool PublishDWFx
          , bool PublishPDF
          , string OutputName
          , string OutputLocation
          , bool isServer
          , List<string> EmailAttachments
          , bool saveAsCloudModel
          , AutoDesk_Platform_Services.Models.APSFolder? jobFolder
          , Common.Models.DispatchNote dn
          , Autodesk.Revit.DB.Document master_coordination_document
          , bool collect_project_details
          , bool is_upload_deferred
          , List<string>? listOfPublishedFiles)
        {
            // Opens the solved copy, solves it, then publishes, exports, saves and closes it.
            // Optional outputs are skipped when the model is saved back as a cloud model, and
            // failures in Pipeline Connect export or saving are recorded without stopping the
            // remaining steps.
            Logger.LogDebug($"{nameof(SolveTools)}.{nameof(SolveProjectFileCore)}");

            // open solved file
            List<SolveItems> siList = new List<SolveItems>();
            // Opens the copy that SolveEachProjectFile created, using the same path formula, and
            // detaches it when it is workshared.
            Autodesk.Revit.DB.Document doc2 = OpenAndDetachIfWorkshared(app, diSolved.FullName + $"\\{rpf.SolvedFileName}{GarbeRenDefaults.SolvedExtension}" + ".rvt", rpf.IsCloudModel);

            // process the project file elements
            //
            SolveHandler Handler = new SolveHandler();
            // A null result clears the shared solve log and returns at once, so no later step runs
            // for this file.
            if (Handler.TryProcessProjectFile(null, doc2, app, ref siList) == null) {
                ExtApp.thisApp.sl = null;
                return;
            }

            SetProjectInfoFromJobFile(doc2, solveLotJob, rpf);
            // Links are relinked using the full project file list read again from the lspec file.
            RelinkRevitLinks(doc2, diSolved, rpf, GarbeRenXml.GetRevitProjectFiles(lspecfile));

            // The Primary Solve View is stored as a project setting; without a valid element id
            // the file is marked failed and processing stops before solving.
            ElementId pss_elem_id = SettingTools.GetElemIdProjectSetting(doc2, SchemaProvider.PrimarySolveViewSchema());
            if (pss_elem_id == null || pss_elem_id == ElementId.InvalidElementId)
            {
                ExtApp.thisApp.sl.Failed = true;
                ExtApp.thisApp.sl.GarbeRenFailureMessages.Add(new Common.Models.FailureMessage("", $"Primary Solve View not found."));
                return;
            }

            // The solve view becomes the active view of the active UI document before solving
            // begins.
            uiapp.ActiveUIDocument.ActiveView = (Autodesk.Revit.DB.View)doc2.GetElement(pss_elem_id);

            ExtApp.thisApp.RollBackFailures = false;

            // omit warning and error handling for re-solve later on
            ExtApp.thisApp.IgnoreWarningsWithoutResolutions = true;

            SolveItems SI = siList.FirstOrDefault();
            // When no master coordination model was loaded, the solved document serves as its own
            // coordination model.
            if (master_coordination_document == null) master_coordination_document = doc2;
            // Mirroring needs the "MIRROR" option code and the file not being flagged DontMirror.
            bool mirror_project = OptSels.Any(o => o.Code == "MIRROR") && !rpf.DontMirror;
            SolveProject(doc2, lspecfile, OptSels, mirror_project, true, null, null, null, false, collect_project_details, master_coordination_document, app, SI);

            // The mirror is awaited before the post-mirror phase, because that phase works on the
            // already mirrored model.
            if (mirror_project)
            {
                await Exec_MirrorProcess(doc2, uiapp, lspecfile);
                Exec_SolveRoutinePhase_PostSolve_PostMirror(lspecfile, doc2, OptSels);
            }
            ExtApp.thisApp.IgnoreWarningsWithoutResolutions = false;

            // True only when a cloud model is saved back to the cloud; publishing and the FBX and
            // IFC exports are then skipped.
            var save_to_cloud_member = rpf.IsCloudModel && saveAsCloudModel;

            // publish
            if (!save_to_cloud_member && (PublishDWF || PublishDWFx || PublishPDF))
                PublishFormat_DWF_DWFx_PDF(
                    OutputLocation,
                    OutputName,
                    OptSels,
                    doc2,
                    doc2,
                    rpf,
                    PublishDWF,
                    PublishDWFx,
                    PublishPDF,
                    isServer,
                    EmailAttachments,
                    false,
                    listOfPublishedFiles,
                    null);

            // export Pipeline Connect
            try
            {

                // Export happens only when the dispatch note asks for it and the Xray component is
                // installed; errors are logged to the solve log without marking the file failed.
                if (dn.ExportXray && SettingTools.IsXrayInstalled())
                {
                    FileInfo fi_solved_file = new FileInfo(diSolved.FullName + $"\\{rpf.SolvedFileName}{GarbeRenDefaults.SolvedExtension}" + ".rvt");
                    XrayCollect(doc2, fi_solved_file.DirectoryName + $"\\" + Path.GetFileNameWithoutExtension(fi_solved_file.FullName) + ".xml", null, GarbeRenXml.GetProjectSettings(lspecfile));
                    // The attachment path is built under the job directory's solved category
                    // folder, not under diSolved, using the solved file's base name with ".xml".
                    if (isServer && EmailAttachments != null) EmailAttachments.Add(dn.JobDirectory.FullName + $"\\{GarbeRenDefaults.SolvedCategory}\\" + Path.GetFileNameWithoutExtension(fi_solved_file.FullName) + ".xml");
                }
            }
            catch (Exception xe)
            {
                ExtApp.thisApp.sl.GarbeRenFailureMessages.Add(new Common.Models.FailureMessage(xe.StackTrace, "Error exporting Pipeline Connect : " + xe.Message));
                Logger.LogError("SolveLot", xe);
            }

            // export fbx and ifc
            //
            if (!save_to_cloud_member)
            {
                if (dn.ExportFBX)
                    ExportFBXViews(doc2, new FileInfo(diSolved.FullName + $"\\{rpf.SolvedFileName}{GarbeRenDefaults.SolvedExtension}" + ".rvt"));

                if (dn.ExportIFC)
                    ExportIFCViews(doc2, new FileInfo(diSolved.FullName + $"\\{rpf.SolvedFileName}{GarbeRenDefaults.SolvedExtension}" + ".rvt"));
            }

            // save and close
            try
            {
                // A save failure adds a message but does not set Failed, and the queueing and
                // closing steps below still run.
                doc2.Save();
            }
            catch (Exception ex)
            {
                ExtApp.thisApp.sl.GarbeRenFailureMessages.Add(new Common.Models.FailureMessage(ex.StackTrace, $"An error occurred while saving the solved model"));
                Logger.LogDebug($"Failed to save document. Exception: {ex.Message}");
                Logger.LogWarning(ex);
            }

            // enqueue APS model for continual publishing
            //
            if (is_upload_deferred
                || (saveAsCloudModel && jobFolder is not null))
            {
                // The solved file serves as both file arguments, and the mirror and export flags
                // match what was just done to this model.
                SolveRevitItem newJob = new SolveRevitItem(SolveRequest.SolveLot
                                                         , lspecfile
                                                         , new FileInfo(diSolved.FullName + $"\\{rpf.SolvedFileName}{GarbeRenDefaults.SolvedExtension}" + ".rvt")
                                                         , new FileInfo(diSolved.FullName + $"\\{rpf.SolvedFileName}{GarbeRenDefaults.SolvedExtension}" + ".rvt")
                                                         , mirror_project
                                                         , dn. ExportFBX
                                                         , dn. ExportIFC);
                newJob.OutputLocation = OutputLocation;
                newJob.OutputName = OutputName;
                newJob.OptSels = OptSels;
                newJob.ProjectFile = rpf;
                newJob.PublishDWF = PublishDWF;
                newJob.PublishDWFx = PublishDWFx;
                newJob.PublishPDF = PublishPDF;
                APSTools.CloudModelUploadList.Enqueue(newJob);

                if (is_upload_deferred)
                {
                    // For a deferred upload, the head of the queue is taken back off and
                    // serialized to a file instead of staying queued.
                    SolveRevitItem srv = APSTools.CloudModelUploadList.Dequeue();
                    srv.SerializeObjectToFile();
                }
            }

            // close file, it was opened separately
            //
            CloseCurrentDocument(app, doc, doc2, false);
        }

        #region  Mirror Helpers

        /// <summary>
        /// Runs the mirror and then repairs what it disturbs. Room tags with leaders are collected
        /// before mirroring so their leader ends can be fixed afterwards, and levels are mirrored
        /// back last. IsPostCommandMirrorRunning is set only while the posted command is awaited.
        /// </summary>
        public async static Task Exec_MirrorProcess(Autodesk.Revit.DB.Document docSolve ,UIApplication uiapp, string lspecfile)
        {
            Logger.LogDebug($"{nameof(SolveTools)}.{nameof(Exec_MirrorProcess)}");

            // may encounter room tag bug https://knowledge.autodesk.com/zh-hans/support/revit/troubleshooting/caas/sfdcarticles/sfdcarticles/Seedcollateral-wont-display-after-mirroring-room-tags-mirror-remains-in-its-original-location.html

            // step 0: collect information
            List<Autodesk.Revit.DB.Architecture.RoomTag> rtags_leader = ProjectTools.GetRoomTagsHaveLeaderOn(docSolve);

            // step 1: set mirror flag
            ExtApp.thisApp.IsPostCommandMirrorRunning = true;

            // step 2: execute mirror
            await MirrorProjectWithPostCommand(uiapp, lspecfile);

            // step 3: set mirror flag
            ExtApp.thisApp.IsPostCommandMirrorRunning = false;

            // step 4: fix leader end issue.
            FixRoomTagIssueAfterMirror(docSolve, rtags_leader);

            // step 5: mirror levels
            MirrorLevelsBack(docSolve);

        }
            
        /// <summary>
        /// Starts the native Mirror Pick Axis command and returns a task that completes only when
        /// idle_handler is completed. That completion is left to ContinueAfterCommandHandler,
        /// raised through _continueAfterCommandEvent, and to the OnIdling subscription. The static
        /// _continueAfterCommandEvent is replaced on each call, and IsRotatedPlanForMirror is set
        /// from the lot's project settings first.
        /// </summary>
        public async static Task MirrorProjectWithPostCommand(UIApplication uiapp, string lspecfile)
        {
            Logger.LogDebug($"{nameof(SolveTools)}.{nameof(MirrorProjectWithPostCommand)}");

            ProjectSettings ps = GarbeRenXml.GetProjectSettings(lspecfile);
            ExtApp.thisApp.IsRotatedPlanForMirror = ps.IsRotatedPlan;
            var idle_handler = new TaskCompletionSource<bool>();

            // create a custom IExternalEventHandler that will be used to resume the lifecycle of the implicit task.
            _continueAfterCommandEvent = ExternalEvent.Create(new ContinueAfterCommandHandler(idle_handler));

            // The Idling subscription is added before the command is posted; this method never
            // removes it.
            uiapp.Idling += OnIdling;
            // post command
            uiapp.PostCommand(RevitCommandId.LookupPostableCommandId(PostableCommand.MirrorPickAxis));
            // PostCommand only queues the command, so this await is what keeps the caller from
            // continuing before the mirror has run.
            await idle_handler.Task;
        }
        #endregion

    }
}
