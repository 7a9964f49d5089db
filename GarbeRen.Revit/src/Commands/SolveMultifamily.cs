/*
 * Provides two commands that drive the multifamily solve dialog: one starts a new solve and one
 * edits the solve data stored in a project. Both build the same dialog and hand its view model
 * three delegates made by a shared helper class: one closes the dialog with a result, one resizes
 * and recenters it, and one opens a template to learn its unit system. After the dialog closes,
 * each command asks the view selector to close, resets view markers if it stays open, and acts
 * only when DialogResult is true. A new solve either writes a dispatch note for the remote queue
 * or starts the local progress window; an edit always starts the local edit progress window with
 * the stored data.
 */
using System;
using System.Windows;
using Autodesk.Revit.Attributes;
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;
using GarbeRen.Common.ViewModels;
using GarbeRen.Common.Views;
using GarbeRen.Revit.AutoDesk_Platform_Services;
using GarbeRen.Revit.Models;
using GarbeRen.PostHog;
using GarbeRen.Common;
using GarbeRen.Common.Models;
using GarbeRen.Revit.Services;
using static GarbeRen.Common.Tools;
using GarbeRen.Common.Helpers;

namespace GarbeRen.Revit.Commands
{
	/// <summary>
	/// Common helper methods shared between SolveMultifamily and EditMultifamily commands
	/// </summary>
	internal static class MultifamilyCommandHelpers
	{
		/// <summary>
		/// Builds the close/dialog action that handles DialogResult and keeps X-button behavior consistent
		/// </summary>
		internal static System.Action<bool> BuildCloseAction(MultifamilySolveDialog dialog)
		{
			return result =>
			{
				// The flag is cleared first because assigning DialogResult to a window shown with
				// ShowDialog already begins closing it.
				dialog.CloseWindowByXButton = false;
				dialog.DialogResult = result;
				dialog.Close();
			};
		}

		/// <summary>
		/// Builds the window resize action that applies Height/Width/MinWidth and centers on primary screen
		/// </summary>
		internal static System.Action<GarbeRen.Common.ViewModels.WindowSize> BuildResizeAction(MultifamilySolveDialog dialog)
		{
			return size =>
			{
				dialog.Height = size.Height;
				dialog.Width = size.Width;
				dialog.MinWidth = size.MinWidth;

				// Center the window on the screen with new size
				double screenWidthMedia = System.Windows.SystemParameters.PrimaryScreenWidth;
				double screenHeightMedia = System.Windows.SystemParameters.PrimaryScreenHeight;
				// For example, a 1920 by 1080 primary screen and an 800 by 600 dialog give Left
				// 560 and Top 240; a dialog larger than the screen gets negative offsets.
				dialog.Left = (screenWidthMedia - dialog.Width) / 2;
				dialog.Top = (screenHeightMedia - dialog.Height) / 2;
			};
		}

		/// <summary>
		/// Builds the unit system detection delegate that opens a project template to check metric vs imperial
		/// </summary>
		internal static System.Func<string, bool> BuildCheckIsMetricDelegate(UIApplication uiapp)
		{
			return templatePath =>
			{
				// open the template file to check what system of units it uses
				var app = uiapp.Application;
				// Exceptions from opening the template are not caught here and reach whoever calls
				// the delegate.
				var doc = app.OpenDocumentFile(templatePath);
				bool isMetric = doc.DisplayUnitSystem == DisplayUnit.METRIC;
				// close the template document without saving if it was opened by us
				try
				{
					Document currentDoc = null;
					if (uiapp.ActiveUIDocument != null)
						currentDoc = uiapp.ActiveUIDocument.Document;

					bool isSameAsCurrent = false;
					if (currentDoc != null)
					{
						try
						{
							// When the template path matches the active document's path, ignoring
							// case, the document is left open, because Revit does not allow the
							// active document to be closed through the API.
							if (string.Equals(currentDoc.PathName, doc.PathName, System.StringComparison.OrdinalIgnoreCase))
								isSameAsCurrent = true;
						}
						catch
						{
							// ignore name comparison issues
						}
					}

					if (!isSameAsCurrent)
						doc.Close(false);
				}
				catch (Exception ex)
				{
					// A failure while closing is only logged, so the unit result read before it is
					// still returned.
					Logger.LogWarning(ex);
				}
				return isMetric;
			};
		}
	}

	[Transaction(TransactionMode.Manual), Regeneration(RegenerationOption.Manual)]
	public class SolveMultifamily : IExternalCommand
	{
		public Result Execute(ExternalCommandData commandData, ref string message, Autodesk.Revit.DB.ElementSet elements)
		{
			try
			{
				var doc = commandData.Application.ActiveUIDocument.Document;
				Logger.LogEvent("Solve - Multifamily");

				var solveWindowRef = new MultifamilySolveDialog();
				var closeAction = MultifamilyCommandHelpers.BuildCloseAction(solveWindowRef);
				var resizeAction = MultifamilyCommandHelpers.BuildResizeAction(solveWindowRef);
				var checkIsMetricDelegate = MultifamilyCommandHelpers.BuildCheckIsMetricDelegate(commandData.Application);
				var viewModel = new MultifamilySolveViewModel(checkIsMetricDelegate, closeAction, resizeAction, null);
				viewModel.IsDispatch = false;
				viewModel.DispatchQueue = SettingTools.GetAppSetting("DispatchQueueFolder");
				solveWindowRef.DataContext = viewModel;
				// ShowDialog's return value is not used; DialogResult is read below, after the
				// view selector cleanup that runs whatever the user chose.
				solveWindowRef.ShowDialog();

				// Smooth the selection out when the user leaves the Multi-Family solve process.
				WindowEvents.RaiseViewSelectorCloseWindow();
				if (WindowEvents.isOpen)
				{
					SolveTools.ResetViewMarkersFromViewSelector(doc);
				}

				if (solveWindowRef.DialogResult == true)
				{
					if (viewModel != null)
					{
						var uiapp = commandData.Application;
						var app = commandData.Application.Application;
						// The cast throws if the view model's first tab is not a
						// GeneralTabViewModel; the outer catch then logs and cancels.
						var firstTabVm = (GeneralTabViewModel)viewModel.obj;
						var outputDir = firstTabVm.OutputLocation;
						var unitVms = viewModel.Units.ToList();
						if (firstTabVm.IsSolveOnLspRemote)
						{
							// Remote jobs are queued as High only when the high-priority option is
							// ticked, otherwise as Normal.
							var dispatchPriority = firstTabVm.IsJobPriorityHigh ? JobPriority.High : JobPriority.Normal;
							DispatchTools.CreateMultifamilyDispatchNote(viewModel, viewModel.DispatchQueue, dispatchPriority);
							MessageBox.Show($"The Multifamily Solve job has been dispatched to the GarbeRen Remote queue.", "GarbeRen", MessageBoxButton.OK, MessageBoxImage.Information);
						}
						else
						{
							ExtApp.thisApp.ShowMultiFamilyProgress(commandData.Application, unitVms, firstTabVm);
						}
					}
				}
			}
			catch (Exception ex)
			{
				Logger.HandleAndLogCriticalException(string.Format("Unhandled exception In {0}", nameof(SolveMultifamily)), ex);
				return Result.Cancelled;
			}
			return Result.Succeeded;
		}
	}

	[Transaction(TransactionMode.Manual), Regeneration(RegenerationOption.Manual)]
	public class EditMultifamily : IExternalCommand
	{
		public Result Execute(ExternalCommandData commandData, ref string message, Autodesk.Revit.DB.ElementSet elements)
		{
			try
			{
				var doc = commandData.Application.ActiveUIDocument.Document;
				Logger.LogEvent("Solve - Edit Multifamily");

				var batchData = MultiFamilyTools.GetMultiFamilySolveData(doc);
				// A project without stored batch data, or with data holding no units, is rejected
				// before any dialog is built.
				if (batchData == null || batchData.Units == null || batchData.Units.Count == 0)
				{
					TaskDialog.Show(
						"Edit Multifamily",
						"No multi-family solve data found in this project.\r\nThis command is only available for strip drawings created by the Multifamily Solve process.");
					return Result.Cancelled;
				}

				var solveWindowRef = new MultifamilySolveDialog();
				var closeAction = MultifamilyCommandHelpers.BuildCloseAction(solveWindowRef);
				var resizeAction = MultifamilyCommandHelpers.BuildResizeAction(solveWindowRef);
				EditMultifamilySolveViewModel viewModel;
				// Stored data that the view model cannot read ends the command with a message
				// instead of reaching the outer critical-error handler.
				try
				{
					viewModel = new GarbeRen.Common.ViewModels.EditMultifamilySolveViewModel(
						MultifamilyCommandHelpers.BuildCheckIsMetricDelegate(commandData.Application), closeAction, resizeAction, batchData, null);
				}
				catch (Exception ex)
				{
					Logger.LogWarning(ex);
					TaskDialog.Show(
						"Edit Multifamily",
						"The stored multi-family solve data could not be read.\r\nThis strip drawing cannot be edited.");
					return Result.Cancelled;
				}
				viewModel.IsDispatch = false;
				solveWindowRef.DataContext = viewModel;
				solveWindowRef.ShowDialog();

				// Smooth the selection out when the user leaves the Edit-Multifamily process.
				WindowEvents.RaiseViewSelectorCloseWindow();
				if (WindowEvents.isOpen)
				{
					SolveTools.ResetViewMarkersFromViewSelector(doc);
				}

				if (solveWindowRef.DialogResult == true)
				{
					var firstTabVm = (GeneralTabViewModel)viewModel.obj;
					var unitVms = viewModel.Units.ToList();
					// The edit path has no remote option: a confirmed dialog always starts the
					// local edit progress window, which also receives the original batch data.
					ExtApp.thisApp.ShowEditMultiFamilyProgress(commandData.Application, unitVms, firstTabVm, batchData);
				}
			}
			catch (Exception ex)
			{
				Logger.HandleAndLogCriticalException(string.Format("Unhandled exception In {0}", nameof(EditMultifamily)), ex);
				return Result.Cancelled;
			}
			return Result.Succeeded;
		}
	}
}
