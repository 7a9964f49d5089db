/*
 * Runs the lot solve from Revit. It locates the active project's garberen XML file, loads it into
 * the lot solve window and shows that window as a dialog owned by Revit. A missing or unreadable
 * file stops the command with a warning before the window opens. When the user confirms and the
 * window has produced a job file, the job is either written as a dispatch note for the server
 * queue or packed into a DispatchNote and handed to the add-in's progress window to solve locally.
 */
using System;
using System.IO;
using System.Windows;
using System.Windows.Interop;
using Autodesk.Revit.Attributes;
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;
using GarbeRen.Common;
using GarbeRen.Common.Helpers;
using GarbeRen.Common.Models;
using static GarbeRen.Common.Tools;
using GarbeRen.Common.Views;
using GarbeRen.PostHog;
using GarbeRen.Revit.AutoDesk_Platform_Services;
using GarbeRen.Revit.Models;
using Path = System.IO.Path;

namespace GarbeRen.Revit.Commands
{
	[Transaction(TransactionMode.Manual), Regeneration(RegenerationOption.Manual)]
	public class SolveLot : IExternalCommand
	{
		public Result Execute(ExternalCommandData commandData, ref string message, Autodesk.Revit.DB.ElementSet elements)
		{

			try
			{
				Logger.LogEvent("Solve - Lot Job");
				var uiapp = commandData.Application;
				var app = commandData.Application.Application;
				var doc = commandData.Application.ActiveUIDocument.Document;

				var lspecFile = GarbeRenDefaults.GetGarbeRenXML(doc);

				var wndSolveProject = new GarbeRen.Common.Views.SolveLot(_IsDispatch: false, _IsRevitProject: true);
				wndSolveProject.IsAuthorized = TokenHandler.CurrentToken != null;
				wndSolveProject.DispatchQueue = SettingTools.GetAppSetting("DispatchQueueFolder");

				// A null or empty path and a path that does not exist on disk both fall to the
				// else branch, which reports the path (possibly blank) and cancels.
				if (!String.IsNullOrEmpty(lspecFile) && File.Exists(lspecFile))
				{
					// Only IOException and UnauthorizedAccessException raised while loading are
					// handled here with a dialog; any other exception reaches the outer catch,
					// which logs it and also cancels.
					try
					{
						wndSolveProject.GarbeRenFile = lspecFile;
						wndSolveProject.ReloadGarbeRenFile();
					}
					catch (IOException ex)
					{
						Logger.LogWarning($"Failed to load GarbeRen XML file '{lspecFile}': {ex.GetType().Name} - {ex.Message}");
						string userMessage = $"Unable to open the GarbeRen XML file: {lspecFile}" + "\r\n\r\n" +
											 $"Reason: {ex.Message}" + "\r\n\r\n" +
											 "The file may be locked by another process, unavailable on the network, or inaccessible. Please close any programs that may have the file open and try again.";
						MessageBox.Show(userMessage, "GarbeRen", MessageBoxButton.OK, MessageBoxImage.Warning);
						return Result.Cancelled;
					}
					catch (UnauthorizedAccessException ex)
					{
						Logger.LogWarning($"Access denied to GarbeRen XML file '{lspecFile}': {ex.Message}");
						string userMessage = $"Access denied to the GarbeRen XML file: {lspecFile}" +
											 "\r\n\r\n" +
											 "Please check that you have read permissions for this file and try again.";
						MessageBox.Show(userMessage, "GarbeRen", MessageBoxButton.OK, MessageBoxImage.Warning);
						return Result.Cancelled;
					}
				}
				else
				{
					MessageBox.Show($"GarbeRen XML file not found: {lspecFile}", "GarbeRen", MessageBoxButton.OK, MessageBoxImage.Warning);
					return Result.Cancelled;
				}

				wndSolveProject.JobLocation = SettingTools.GetAppSetting("DefaultJobLocation");
				wndSolveProject.NotifyEmailAddress = SettingTools.GetAppSetting("DefaultNotifyEmailAddress");
				// Making Revit's main window the Win32 owner keeps the modal dialog above Revit
				// while it is open.
				var wndHelper = new WindowInteropHelper(wndSolveProject);
				wndHelper.Owner = uiapp.MainWindowHandle;
				wndSolveProject.JobPriority = JobPriority.Normal;

				if (wndSolveProject.ShowDialog() == true)
				{
					WindowEvents.RaiseViewSelectorCloseWindow();
					// View markers are reset only when the view selector still reports itself open
					// after the close request.
					if (WindowEvents.isOpen)
					{
						SolveTools.ResetViewMarkersFromViewSelector(doc);
					}
					// A confirmed dialog with no job file does nothing further, and the command
					// still returns Succeeded.
					if (wndSolveProject.fiJob != null)
					{
						// Only an explicit true sends the job to the server; every other value
						// runs the solve locally.
						if (wndSolveProject.SolveOnServer == true)
						{
							// Dispatch to the GarbeRen Server
							DispatchTools.CreateLotDispatchNote(wndSolveProject, wndSolveProject.JobPriority);
						}
						else
						{
							// Run solve locally
							var dn = new DispatchNote();
							dn.JobDirectory = wndSolveProject.fiJob.Directory;
							dn.JobFile = wndSolveProject.fiJob;
							dn.ExportFBX = wndSolveProject.ExportFBX;
							dn.ExportIFC = wndSolveProject.ExportIFC;
							dn.ExportXray = wndSolveProject.ExportXray;
							dn.CloudModel = wndSolveProject.CloudModel;
							// Strips the file name to get its folder, for example
							// C:\Jobs\A\garberen.xml gives C:\Jobs\A. Replace is case-sensitive, so
							// a name cased differently is left unchanged.
							dn.PullLocation = wndSolveProject.GarbeRenFile.Replace("\\garberen.xml", "");
							ExtApp.thisApp.ShowSolveLotProgress(commandData.Application, dn);
						}
					}
				}
			}
			catch (Exception ex)
			{
				Logger.HandleAndLogCriticalException(string.Format("Unhandled exception In {0}", nameof(SolveLot)), ex);
				return Result.Cancelled;
			}
			return Result.Succeeded;
		}
	}
}
