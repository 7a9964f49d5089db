using System;
using System.IO;                // Added for file path handling
using System.Linq;
using System.Windows;           // Added for MessageBox
using System.Windows.Interop;
using Autodesk.Revit.Attributes;
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;
using GarbeRen.Common.Models;
using GarbeRen.Revit.Services;   

namespace GarbeRen.Revit.Commands
{
	[Transaction(TransactionMode.Manual), Regeneration(RegenerationOption.Manual)]
	public class SolveOptionSets : IExternalCommand
	{
		/// <summary>
		/// Runs the option-set solve: check the garberen file, show the prepared dialog, then let
		/// the service finish and start the solve.
		/// </summary>
		public Result Execute(ExternalCommandData commandData, ref string message, ElementSet elements)
		{
			try
			{
				Logger.LogEvent("Solve - Option Sets");
				// 1) Obtain Revit objects
				var uiapp = commandData.Application;
				var app = commandData.Application.Application;
				var doc = commandData.Application.ActiveUIDocument.Document;

				// 2) Verify the GarbeRen file
				var lspecFile = GarbeRenDefaults.GetGarbeRenXML(doc);
				// A missing file ends with Succeeded after the message; only unexpected errors
				// return Cancelled.
				if (!File.Exists(lspecFile))
				{
					MessageBox.Show("Unable to locate garberen.xml file.", "GarbeRen", MessageBoxButton.OK, MessageBoxImage.Information);
					return Result.Succeeded;
				}

				// 3) Create and prepare the view (pre‑selecting radio buttons, filling dropdowns, etc.)
				var wndPreviewSolve = SolveOptionSetsService.PrepareSolveOptionSetsView(doc, app);
				// A null view ends the command quietly, with no message.
				if (wndPreviewSolve == null)
				{
					// Likely no scopeboxes found or some error
					return Result.Succeeded;
				}

				// Set the owner so the window is modal to Revit
				var wndHelper = new WindowInteropHelper(wndPreviewSolve);
				// The owner must be set before ShowDialog so the dialog stays above the Revit main
				// window.
				wndHelper.Owner = uiapp.MainWindowHandle;

				// 4) Show the dialog
				if (wndPreviewSolve.ShowDialog() == true)
				{
					// 5) Apply the user's final solutions, build view packs, and do the solve from the service
					SolveOptionSetsService.FinalizeAndPrepareSolve(wndPreviewSolve, doc, app, commandData);
				}

				// 6) Cleanup
				wndPreviewSolve.DataContext = null;
			}
			catch (Exception ex)
			{
				Logger.HandleAndLogCriticalException(string.Format("Unhandled exception In {0}", nameof(SolveOptionSets)), ex);
				return Result.Cancelled;
			}
			return Result.Succeeded;
		}
	}
}
