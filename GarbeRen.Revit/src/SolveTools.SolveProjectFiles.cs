/*
 * Copies each project file of a job into the job directory as a solved copy, then opens, solves,
 * optionally mirrors, publishes, exports and saves that copy, and writes a solve log for it.
 * SolveEachProjectFile walks the file list, skips files whose rule fails or whose source is
 * missing, and passes each copied file to SolveProjectFileCore. The two methods share state
 * through ExtApp.thisApp. A fresh solve log is placed in sl for each file, and flags such as
 * RollBackFailures, IgnoreWarningsWithoutResolutions and IsPostCommandMirrorRunning are set around
 * the solve. Mirroring posts Revit's Mirror Project command and awaits a TaskCompletionSource
 * handed to ContinueAfterCommandHandler, so the core resumes only when that source gets its
 * result.
 */
using Autodesk.Revit.DB;
using Autodesk.Revit.DB.Architecture;
using Autodesk.Revit.DB.ExtensibleStorage;
using Autodesk.Revit.DB.Plumbing;
using Autodesk.Revit.UI;
using Autodesk.Revit.UI.Events;
using GarbeRen.Common;
using GarbeRen.Common.Models;
using GarbeRen.DataIsolation.DTOs;
using GarbeRen.Revit.AutoDesk_Platform_Services.Models;
using GarbeRen.Revit.Models;
using GarbeRen.Revit.Views;
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;
using Microsoft.VisualBasic.FileIO;
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.IO;
using System.Linq;
using System.Threading.Tasks;
using Microsoft.VisualBasic.Devices;
using ApplicationException = System.ApplicationException;
using Constants = Microsoft.VisualBasic.Constants;
using Path = System.IO.Path;
using FailureMessage = GarbeRen.Common.Models.FailureMessage;

namespace GarbeRen.Revit;

public sealed partial class SolveTools
{
	/// <summary>
	/// Files are processed in list order. While suppressBackgroundSolve is false, progress rises by
	/// one per file whatever its outcome (rule skip, missing source, failed copy or solved), so
	/// three files move CurrentValue up by three.
	/// </summary>
	public static async Task SolveEachProjectFile(UIApplication pUIApp, UIApplication pUIAppSource, Document doc, SolveLotDto dto, string jobFileName, DirectoryInfo jobDir, List<RevitProjectFile> projectFiles, List<OptSel> optSels, bool printPlanRoom, bool printSheetRoom, bool printLegend, string outputName, string outputLocation, bool suppressBackgroundSolve, SolveMultipleProjectsProgress progress, List<string> additionalXrayFiles, bool mirrorExec, APSFolder folder, DispatchNote note, List<string> Proc4Errors)
	{
        Logger.LogDebug($"{"SolveTools"}.{"SolveEachProjectFile"}");

        FileInfo fileInfo = new FileInfo(jobFileName);
		// Stays null unless details are collected. When set, it is passed to every file's core
		// solve and closed once after the loop ends.
		Document masterCoordinationModel = null;
		ObservableCollection<ProjectDetailsFileDto> details = dto.ProjectDetailsFiles;
		bool collectDetails = dto.CollectDetails;
		if (collectDetails)
		{
			masterCoordinationModel = DetailSettingTools.GetMasterCoordinationModel(pUIApp, jobFileName);
		}
		IEnumerator<RevitProjectFile> enumerator = projectFiles.GetEnumerator();
		while (enumerator.MoveNext())
		{
			RevitProjectFile current = enumerator.Current;
			// A cloud model run outside mirror execution counts as a local mirror. The core then
			// queues its upload item and at once dequeues and serializes it to a file.
			bool isLocalMirror = current.IsCloudModel && !mirrorExec;
			// The new log is created before the rule check, so a skipped file still replaces the
			// previous file's log object.
			ExtApp.thisApp.sl = new SolveLog(SolveRequest.SolveMultipleProjects);
			// A null or empty rule means the file is always solved. Otherwise OptionRule.SolveRule
			// decides from the selected options.
			if (!string.IsNullOrEmpty(current.Rule) && !OptionRule.SolveRule(optSels, current.Rule))
			{
				if (!suppressBackgroundSolve)
				{
					progress.ElapsedTime = DateAndTime.Now.Subtract(progress.StartTime);
					progress.CurrentValue = checked(progress.CurrentValue + 1);
					progress.WakeUp();
				}
			}
			else
			{
				// This runs before the existence check below, which reads current.SourceFilePath.
				if (current.IsCloudModel) ProjectTools.SetCloudModelLocalCacheFilepath(pUIAppSource, current, doc);

				if (!File.Exists(current.SourceFilePath))
				{
					if (!suppressBackgroundSolve)
					{
						progress.ElapsedTime = DateAndTime.Now.Subtract(progress.StartTime);
						progress.CurrentValue = checked(progress.CurrentValue + 1);
						progress.WakeUp();
					}
				}
				else
				{
                    // The target is jobDir\SolvedFileName + SolvedExtension + ".rvt".
                    // SolveProjectFileCore rebuilds and opens this same path.
                    FileInfo end = new FileInfo($@"{jobDir.FullName}\{current.SolvedFileName}{GarbeRenDefaults.SolvedExtension}.rvt");
					try
					{
						FileInfo fileInfo2 = new FileInfo(current.SourceFilePath);
						// Overwrites any earlier solved copy, then clears the copy's read-only
						// attribute before the core opens and saves it.
						fileInfo2.CopyTo(end.FullName, true);
						FileTools.ClearReadOnlyAttribute(end.FullName);
					}
					catch (Exception ex)
					{
						ProjectData.SetProjectError(ex);
						Exception ex3 = ex;
						if (!suppressBackgroundSolve)
						{
							SolveHandler.HandleExceptionWhenCreatingSolvedFile(ex3, "SolveEachProjectFile");
							progress.ElapsedTime = DateAndTime.Now.Subtract(progress.StartTime);
							progress.CurrentValue = checked(progress.CurrentValue + 1);
							progress.WakeUp();
						}
						ProjectData.ClearProjectError();
						// A failed copy skips both the core solve and the solve log for this file.
						continue;
					}
					if (!suppressBackgroundSolve)
					{
						progress.Message = end.Name;
						progress.WakeUp();
					}
					try
					{
						// Exceptions from the core are caught here, so one failing file marks its
						// log as failed and the loop moves on to the next file.
						await SolveProjectFileCore(pUIApp, pUIAppSource, doc, dto, jobFileName, jobDir, current, optSels, printPlanRoom, printSheetRoom, printLegend, outputName, outputLocation, suppressBackgroundSolve, additionalXrayFiles, mirrorExec, folder, note, masterCoordinationModel, collectDetails, isLocalMirror, Proc4Errors);
					}
					catch (Exception ex4)
					{
						ProjectData.SetProjectError(ex4);
						Exception ex6 = ex4;
						ExtApp.thisApp.sl.Failed = true;
						ExtApp.thisApp.sl.GarbeRenFailureMessages.Add(new FailureMessage(ex6.Message, "Unexpected failure."));
						Logger.LogError("SolveLot", ex6);
						ProjectData.ClearProjectError();
					}
					DirectoryInfo directory = fileInfo.Directory;
					RevitProjectFile projItem = current;
					FileInfo fsolved = end;
					List<OptSel> optSels2 = optSels;
					bool exportFBX = note.ExportFBX;
					bool exportIFC = note.ExportIFC;
					bool exportXray = note.ExportXray;
					List<OptSel> optSels3 = optSels;
					// The log's mirror flag checks only whether MIRROR was selected. It does not
					// look at projItem.DontMirror the way the core does.
					bool mirror = Enumerable.Any(optSels3, (OptSel o) => o.Code == "MIRROR");
					// Runs whether or not the core threw, so each file that was copied gets a log.
					WriteSolveLog(directory, null, projItem, fsolved, optSels2, exportFBX, exportIFC, exportXray, mirror, true, collectDetails, true, false);
					if (!suppressBackgroundSolve)
					{
						progress.ElapsedTime = DateAndTime.Now.Subtract(progress.StartTime);
						progress.CurrentValue = checked(progress.CurrentValue + 1);
						progress.WakeUp();
					}
				}
			}
		}
        
        enumerator = null;
		if (masterCoordinationModel != null)
		{
			CloseCurrentDocument(pUIApp, doc, masterCoordinationModel, false);
		}
	}

	public static async Task SolveProjectFileCore(UIApplication pUIApp, UIApplication pUIAppSource, Document doc, SolveLotDto dto, string jobFileName, DirectoryInfo jobDir, RevitProjectFile projItem, List<OptSel> optSels, bool printPlanRoom, bool printSheetRoom, bool printLegend, string outputName, string outputLocation, bool suppressBackgroundSolve, List<string> additionalXrayFiles, bool mirrorExec, APSFolder folder, DispatchNote note, Document master, bool collectDetails, bool isLocalMirror, List<string> Proc4Errors)
	{
		Logger.LogDebug($"{"SolveTools"}.{"SolveProjectFileCore"}");
		List<SolveItems> solveItems = new List<SolveItems>();
		// Opens the copy made by SolveEachProjectFile, detaching it when it is workshared.
		Document doc2 = OpenAndDetachIfWorkshared(pUIApp, jobDir.FullName + "\\" + projItem.SolvedFileName + GarbeRenDefaults.SolvedExtension + ".rvt", projItem.IsCloudModel);
		SolveHandler solveHandler = new SolveHandler();
		// If TryProcessProjectFile returns null, the shared solve log is cleared and nothing else
		// in this method runs.
		if (solveHandler.TryProcessProjectFile(null, doc2, pUIApp, ref solveItems) == null)
		{
			ExtApp.thisApp.sl = null;
        }
		else
		{
			SetProjectInfoFromJobFile(doc2, dto, projItem);
			RelinkRevitLinks(doc2, jobDir, projItem, GarbeRenXml.GetRevitProjectFiles(jobFileName));
			// The project setting holds the view to activate. A missing or invalid id fails the
			// log and the project is not solved.
			ElementId elemIdProjectSetting = SettingTools.GetElemIdProjectSetting(doc2, SchemaProvider.PrimarySolveViewSchema());
			if (elemIdProjectSetting == null || elemIdProjectSetting == ElementId.InvalidElementId)
			{
				ExtApp.thisApp.sl.Failed = true;
				ExtApp.thisApp.sl.GarbeRenFailureMessages.Add(new FailureMessage("", "Primary Solve View not found."));
			}
			else
			{
				// The view is set on pUIAppSource's active UI document, not on pUIApp's.
				pUIAppSource.ActiveUIDocument.ActiveView = (View)doc2.GetElement(elemIdProjectSetting);
				ExtApp.thisApp.RollBackFailures = false;
				// Stays on through the solve and any mirror, and is reset after both.
				ExtApp.thisApp.IgnoreWarningsWithoutResolutions = true;
				SolveItems first = Enumerable.FirstOrDefault(solveItems);
				// With no master coordination model, the solved document acts as its own master.
				if (master is null) master = doc2;
                // Mirroring needs MIRROR among the selections and DontMirror off. For example,
                // MIRROR selected with DontMirror true gives no mirror.
                bool mirror = Enumerable.Any(optSels, (OptSel o) => o.Code == "MIRROR") && !projItem.DontMirror;
				SolveProject(doc2, jobFileName, optSels, mirror, true, null, null, null, false, collectDetails, master, pUIApp, first);
				if (mirror)
				{
					await Exec_MirrorProcess(doc2, pUIAppSource, jobFileName);

                    Exec_SolveRoutinePhase_PostSolve_PostMirror(jobFileName, doc2, optSels);
                }

				ExtApp.thisApp.IgnoreWarningsWithoutResolutions = false;
				bool flag;

				// True for cloud models during mirror execution. It skips publishing and FBX/IFC
				// export, but Xray collection still runs.
				flag = projItem.IsCloudModel && mirrorExec;
				
				if (!flag && (printPlanRoom || printSheetRoom || printLegend))
				{
					PublishFormat_DWF_DWFx_PDF(outputLocation, outputName, optSels, doc2, doc2, projItem, printPlanRoom, printSheetRoom, printLegend, suppressBackgroundSolve, additionalXrayFiles, isSolveMultiFamily: false, Proc4Errors, null);
				}
				try
				{
					if (note.ExportXray && SettingTools.IsXrayInstalled())
					{
						FileInfo fileInfo = new FileInfo($@"{jobDir.FullName}\{projItem.SolvedFileName}{GarbeRenDefaults.SolvedExtension}.rvt");
						// The XML is written next to the solved model and takes its name, e.g.
						// X.rvt gives X.xml.
						XrayCollect(doc2, fileInfo.DirectoryName + "\\" + Path.GetFileNameWithoutExtension(fileInfo.FullName) + ".xml", null, GarbeRenXml.GetProjectSettings(jobFileName));
						// Only when background solving is suppressed, the caller's list gets the
						// XML path under the job directory's solved category folder.
						if (suppressBackgroundSolve && additionalXrayFiles != null)
						{
							additionalXrayFiles.Add(note.JobDirectory.FullName + "\\" + GarbeRenDefaults.SolvedCategory + "\\" + Path.GetFileNameWithoutExtension(fileInfo.FullName) + ".xml");
						}
					}
				}
				catch (Exception ex)
				{
					ProjectData.SetProjectError(ex);
                    // An Xray failure adds a message but, unlike a save or core failure, does not
                    // mark the log as failed.
                    ExtApp.thisApp.sl.GarbeRenFailureMessages.Add(new FailureMessage(ex.StackTrace, "Error exporting Pipeline Connect : " + ex.Message));
					Logger.LogError("SolveLot", ex);
					ProjectData.ClearProjectError();
				}
				if (!flag)
				{
					if (note.ExportFBX)
					{
						ExportFBXViews(doc2, new FileInfo($@"{jobDir.FullName}\{projItem.SolvedFileName}{GarbeRenDefaults.SolvedExtension}.rvt"));
					}
					if (note.ExportIFC)
					{
						ExportIFCViews(doc2, new FileInfo($@"{jobDir.FullName}\{projItem.SolvedFileName}{GarbeRenDefaults.SolvedExtension}.rvt"));
					}
				}
				try
				{
					// A save failure is logged, and queueing and closing still go ahead.
					doc2.Save();
				}
				catch (Exception ex2)
				{
					ProjectData.SetProjectError(ex2);
					Exception ex4 = ex2;
					ExtApp.thisApp.sl.GarbeRenFailureMessages.Add(new FailureMessage(ex4.StackTrace, "An error occurred while saving the solved model"));
					Logger.LogDebug("Failed to save document. Exception: " + ex4.Message);
					Logger.LogWarning(ex4);
					ProjectData.ClearProjectError();
				}
				if (isLocalMirror || (mirrorExec && folder != null))
				{
					// The item carries the same solved file path as both of its FileInfo
					// arguments, along with the output and publish settings of this run.
					SolveRevitItem item = new SolveRevitItem(SolveRequest.SolveLot, jobFileName, new FileInfo($@"{jobDir.FullName}\{projItem.SolvedFileName}{GarbeRenDefaults.SolvedExtension}.rvt"), new FileInfo($@"{jobDir.FullName}\{projItem.SolvedFileName}{GarbeRenDefaults.SolvedExtension}.rvt"), mirror, note.ExportFBX, note.ExportIFC)
					{
						OutputLocation = outputLocation,
						OutputName = outputName,
						OptSels = optSels,
						ProjectFile = projItem,
						PublishDWF = printPlanRoom,
						PublishDWFx = printSheetRoom,
						PublishPDF = printLegend
					};
					APSTools.CloudModelUploadList.Enqueue(item);

					if (isLocalMirror)
					{
						// Takes the head of the shared upload queue and writes it to a file, so
						// for a local mirror the item is persisted rather than left queued.
						SolveRevitItem solveRevitItem = APSTools.CloudModelUploadList.Dequeue();
						solveRevitItem.SerializeObjectToFile();
					}
				}
				// Closes the solved copy and passes the original doc as the first document.
				CloseCurrentDocument(pUIApp, doc, doc2, false);
			}
		}
	}

	public static async Task Exec_MirrorProcess(Document doc, UIApplication uiapp, string jobFileName)
	{
		Logger.LogDebug($"{"SolveTools"}.{"Exec_MirrorProcess"}");
		// Room tags with leaders are captured before mirroring so FixRoomTagIssueAfterMirror can
		// correct them afterwards.
		List<RoomTag> hasLeaderRoomTags = ProjectTools.GetRoomTagsHaveLeaderOn(doc);
		// Stays true for the whole awaited mirror command and is reset once it completes.
		ExtApp.thisApp.IsPostCommandMirrorRunning = true;
		await MirrorProjectWithPostCommand(uiapp, jobFileName);
		ExtApp.thisApp.IsPostCommandMirrorRunning = false;
		FixRoomTagIssueAfterMirror(doc, hasLeaderRoomTags);
		// Run last, after the room tags are repaired, so levels return from their mirrored state.
		MirrorLevelsBack(doc);
	}

	public static async Task MirrorProjectWithPostCommand(UIApplication uiapp, string jobFileName)
	{
		Logger.LogDebug($"{"SolveTools"}.{"MirrorProjectWithPostCommand"}");
		ProjectSettings projectSettings = GarbeRenXml.GetProjectSettings(jobFileName);
		// The rotated-plan setting is stored globally so code running during the posted mirror can
		// read it.
		ExtApp.thisApp.IsRotatedPlanForMirror = projectSettings.IsRotatedPlan;
		TaskCompletionSource<bool> tcs = new TaskCompletionSource<bool>();
		// Replaces any earlier event in the shared static field. The handler gets tcs, whose
		// result lets this method continue.
		_continueAfterCommandEvent = ExternalEvent.Create(new ContinueAfterCommandHandler(tcs));
		// OnIdling is subscribed before the command is posted. PostCommand only queues the
		// command, which Revit runs after the current API call returns.
		uiapp.Idling += OnIdling;
		uiapp.PostCommand(RevitCommandId.LookupPostableCommandId(PostableCommand.MirrorProject));
		// No timeout: the method waits until tcs receives a result.
		await tcs.Task;
	}
}
