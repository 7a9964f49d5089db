/*
 * Runs a preview solve limited to scope boxes the user picks in the model. First it checks on the
 * project's garberen file that a solve is available. For each picked scope box, its bounding box
 * in the active view is used to gather every scope box lying inside it, and those with option
 * conditions become the set to solve. The project solve window then opens in preview mode with its
 * settings group hidden. On confirmation the chosen option packages and option selections are
 * saved to the user garberen file, and the preview solve progress window starts with them, the
 * mirror choice and the gathered scope boxes.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows;
using Autodesk.Revit.Attributes;
using Autodesk.Revit.DB;
using Autodesk.Revit.DB.Electrical;
using Autodesk.Revit.UI;
using Autodesk.Revit.UI.Selection;
using GarbeRen.Common;
using GarbeRen.Common.Models;
using GarbeRen.PostHog;
using GarbeRen.Revit.Models;
using Microsoft.VisualBasic;
using Autodesk.Revit.DB.Visual;
using System.Windows.Interop;

namespace GarbeRen.Revit.Commands
{
	[Transaction(TransactionMode.Manual), Regeneration(RegenerationOption.Manual)]
	public class SolvePartial : IExternalCommand
	{
		public Result Execute(ExternalCommandData commandData, ref string message, Autodesk.Revit.DB.ElementSet elements)
		{
			try
			{
				var uiapp = commandData.Application;
				var app = commandData.Application.Application;
				var doc = commandData.Application.ActiveUIDocument.Document;
				var uidoc = uiapp.ActiveUIDocument;

				var lspecFile = GarbeRenDefaults.GetGarbeRenXML(doc);
				dynamic isAvailable = SettingTools.IsSolveAvailable(doc, lspecFile);
				// The first item of the returned value gates the command and the second holds the
				// message; only a boolean false stops it, and that early exit still returns
				// Succeeded.
				if (false.Equals(isAvailable[0]))
				{
					MessageBox.Show(isAvailable[1] as string, "GarbeRen", MessageBoxButton.OK, MessageBoxImage.Information);
					return Result.Succeeded;
				}

				List<ScopeBoxOpt> sboToSolve = new List<ScopeBoxOpt>();

					try
					{
						var q = new SelScopeBoxFilter();
						// If the user cancels the pick, Revit throws, the catch below logs it, and
						// the list stays empty, so the command ends without opening the solve
						// window.
						var scopeBoxRefs = uidoc.Selection.PickObjects(ObjectType.Element, q, "Select Scope Box Options (or Cancel for All)");

					List<ElementId> selectedIds = new List<ElementId>();
				// Selection exists - populate from selected elements
				// Get the individual scope box reference
				foreach (Reference scopeBoxRef in scopeBoxRefs)
				{
					var host = doc.GetElement(scopeBoxRef);
					var BB = host.get_BoundingBox(doc.ActiveView);
					var newOutline = new Outline(BB.Min, BB.Max);
					// Create a filter with this outline
					var scopeBoxFilter = new BoundingBoxIsInsideFilter(newOutline);
					// select all elements that lie inside this scopebox range
					var boundingElements = new FilteredElementCollector(doc);
					// The collector keeps scope boxes whose bounding boxes lie within the picked
					// box's outline, so one pick can bring in several nested scope boxes.
					IList<Element> elems = boundingElements.OfCategory(BuiltInCategory.OST_VolumeOfInterest).WherePasses(scopeBoxFilter).ToElements();
					foreach (Element projEl in elems)
					{
						// Ids already in the list are skipped, so a scope box reached from two
						// picks is solved once.
						var sbos = sboToSolve.Where(sboTmp => sboTmp.ScopeBox.Id.Value == projEl.Id.Value);
						if (sbos.Count() < 1)
						{
							var sbo = OptionTools.GetScopeBoxOptionForEdit(doc, projEl);
							if (sbo != null && sbo.Conditions.Count > 0) // skip if there are no conditions
							{
								selectedIds.Add(projEl.Id);
								sboToSolve.Add(sbo);
							}
						}
					}
				}
				// The Revit selection is replaced with only the scope boxes that will be solved.
				uidoc.Selection.SetElementIds(selectedIds);
				} catch (Exception selEx)
				{
					Logger.LogWarning(selEx);
				}
				// Check if we have any valid, enabled options after loading
				if (sboToSolve.Count < 1)
				{
					return Result.Succeeded;
				}

				var garbeRenFileUser = GarbeRenDefaults.GetLspecfileUser(lspecFile);

				var wndSolveProject = new GarbeRen.Revit.Views.SolveProject(doc, ProjectTools.GetOptionRuleErrorCount(doc, lspecFile));
				wndSolveProject.gbSettings.Visibility = System.Windows.Visibility.Collapsed;
				wndSolveProject.lspecFile = lspecFile;
				wndSolveProject.IsPreviewSolve = true;
				var wndHelper = new System.Windows.Interop.WindowInteropHelper(wndSolveProject);
				wndHelper.Owner = uiapp.MainWindowHandle;
				if (wndSolveProject.ShowDialog() == true)
				{
					try
					{

						//get updated OptionSets for save back in the lspxml file
						var packsUpdated = new List<OptPackage>();
						// The dialog's choices are saved to the user garberen file before the solve
						// starts. If saving throws, no solve is started.
						foreach (var optPackGroups in wndSolveProject.ucSelOpts.OptPackageGroups)
						{
							foreach (var item in optPackGroups.GetSelPacks())
							{
								packsUpdated.Add(item);
							}
						}
						var optionSelsUpdated = new List<OptSel>();
						foreach (var optGroups in wndSolveProject.ucSelOpts.OptGroups)
						{
							foreach (var item in optGroups.GetSelOpts(false))
							{
								optionSelsUpdated.Add(item);
							}
						}
						GarbeRenXml.SaveUserOptPacks(garbeRenFileUser, packsUpdated);
						GarbeRenXml.SaveUserOptSels(garbeRenFileUser, optionSelsUpdated);

						// Failures while saving or while starting the progress window are logged
						// here, and the command still returns Succeeded.
						ExtApp.thisApp.ShowPreviewSolveProgress(commandData.Application, lspecFile, optionSelsUpdated, wndSolveProject.Mirror, sboToSolve);
					} catch (Exception ex)
					{
						Logger.HandleAndLogCriticalException(string.Format("Unhandled exception in {0}", nameof(SolvePartial)), ex);
					}
				}

				//cleanup
				wndSolveProject.DataContext = null;

			} catch (Exception ex)
			{
				Logger.HandleAndLogCriticalException(string.Format("Unhandled exception in {0}", nameof(SolvePartial)), ex);
				return Result.Cancelled;
			}
			return Result.Succeeded;
		}
	}
}
