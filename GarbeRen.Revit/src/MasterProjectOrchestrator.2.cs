/*
 * Runs the interactive Master Project command in Revit, which gathers model elements inside a
 * user-defined polygon and hands them to MasterProjectService.PlaceQuadrant. Run moves through
 * fixed stages in order: setup dialog and optional parent scope box, origin reference planes,
 * boundary capture, element collection with preview, then target resolution and placement. Each
 * stage returns a Result, and anything other than Succeeded stops the chain and becomes the
 * command's result. The stages share data through ref and list parameters rather than fields, so
 * boundary points, temporary line ids and collected ids pass from one stage to the next. Temporary
 * detail lines drawn as visual feedback are deleted before the preview.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq;
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;
using Autodesk.Revit.UI.Selection;
using GarbeRen.Common;
using GarbeRen.Common.Models;
using GarbeRen.Revit.Models;

namespace GarbeRen.Revit
{
	internal class MasterProjectOrchestrator
	{
		private const string DialogTitle = "Master Project";

		/// <summary>
		/// Only Run reads this, taking ActiveUIDocument at call time, so the document that is
		/// active when Run starts is the one used.
		/// </summary>
		private readonly Autodesk.Revit.UI.UIApplication _uiapp;

		/// <summary>
		/// Result of one point pick. Added keeps the draw loop going, Closed means the user clicked
		/// near the first point, and Cancelled means the pick was escaped.
		/// </summary>
		private enum PointCaptureOutcome
		{
			Added = 0,
			Closed = 1,
			Cancelled = 2
		}

		/// <summary>
		/// Sets both ref planes to the X and Y planes that define the common origin. Stored planes
		/// are reused when LoadToPlanes finds them; otherwise the user picks two planes and they
		/// are saved for later runs. Escaping either pick returns Cancelled.
		/// </summary>
		private Result ResolveToPlanes(Autodesk.Revit.UI.UIDocument uidoc, Autodesk.Revit.DB.Document doc, ref ReferencePlane xToPlane, ref ReferencePlane yToPlane)
		{
			Logger.LogDebug($"{ "MasterProjectOrchestrator" }.{ "ResolveToPlanes"}", null);
			// Reset first so that a failed load or cancelled pick never leaves a caller's earlier
			// planes in place.
			xToPlane = null;
			yToPlane = null;
			Result result;
			if (RdoReferencePlaneManager.LoadToPlanes(doc, ref xToPlane, ref yToPlane))
			{
				result = Result.Succeeded;
			}
			else
			{
				try
				{
					TaskDialog.Show("Master Project", "Please select two intersecting reference planes that define the common content origin (one X-direction, one Y-direction).");
					Reference reference = uidoc.Selection.PickObject(ObjectType.Element, new SelReferencePlaneFilter(), "Select first reference plane (X-direction)");
					Reference reference2 = uidoc.Selection.PickObject(ObjectType.Element, new SelReferencePlaneFilter(), "Select second reference plane (Y-direction)");
					xToPlane = (doc.GetElement(reference.ElementId) as ReferencePlane);
					yToPlane = (doc.GetElement(reference2.ElementId) as ReferencePlane);
					if (xToPlane == null || yToPlane == null)
					{
						TaskDialog.Show("Master Project", "Could not resolve the selected reference planes.");
						return Result.Cancelled;
					}
					// The plane whose normal is mostly along X is treated as the X plane. For
					// example, if the first pick has normal (0,1,0), then |X|=0 < |Y|=1 and the
					// two planes swap. Planes restored by LoadToPlanes skip this check.
					XYZ normal = xToPlane.GetPlane().Normal;
					if (Math.Abs(normal.X) < Math.Abs(normal.Y))
					{
						ReferencePlane referencePlane = xToPlane;
						xToPlane = yToPlane;
						yToPlane = referencePlane;
					}
					// Saving changes the document, so it needs its own transaction; picking itself
					// happens outside any transaction.
					using (Transaction transaction = new Transaction(doc, "Master Project: Save To planes"))
					{
						transaction.Start();
						RdoReferencePlaneManager.SaveToPlanes(doc, xToPlane, yToPlane);
						transaction.Commit();
					}
					result = Result.Succeeded;
				}
				catch (Autodesk.Revit.Exceptions.OperationCanceledException)
				{
					result = Result.Cancelled;
				}
			}
			return result;
		}

		/// <summary>
		/// Replaces all three ref lists with new empty ones, then fills either boundaryPoints and
		/// selectedBoundaryIds (when existing lines are selected) or boundaryPoints and
		/// boundaryLineIds (when drawing). The two id lists are later kept apart: drawn lines are
		/// always deleted, while selected lines are deleted only after a successful placement.
		/// </summary>
		private Result CaptureBoundary(Autodesk.Revit.UI.UIDocument uidoc, Autodesk.Revit.DB.Document doc, ref List<XYZ> boundaryPoints, ref List<ElementId> boundaryLineIds, ref List<ElementId> selectedBoundaryIds)
		{
			Logger.LogDebug($"{ "MasterProjectOrchestrator" }.{ "CaptureBoundary"}", null);
			boundaryPoints = new List<XYZ>();
			boundaryLineIds = new List<ElementId>();
			selectedBoundaryIds = new List<ElementId>();
			TaskDialogResult taskDialogResult = MasterProjectOrchestrator.PromptBoundarySource();
			Result result;
			if (taskDialogResult == TaskDialogResult.Cancel)
			{
				result = Result.Cancelled;
			}
			else if (taskDialogResult == TaskDialogResult.CommandLink2)
			{
				result = MasterProjectOrchestrator.SelectExistingBoundaryLoop(uidoc, doc, ref boundaryPoints, selectedBoundaryIds);
			}
			else
			{
				result = MasterProjectOrchestrator.DrawBoundaryPolygon(uidoc, doc, boundaryPoints, boundaryLineIds);
			}
			return result;
		}

		private static TaskDialogResult PromptBoundarySource()
		{
			Logger.LogDebug($"{ "MasterProjectOrchestrator" }.{ "PromptBoundarySource"}", null);
			TaskDialog taskDialog = new TaskDialog("Master Project — Boundary");
			taskDialog.MainInstruction = "How do you want to define the boundary?";
			taskDialog.AddCommandLink(TaskDialogCommandLinkId.CommandLink1, "Draw the boundary polygon");
			taskDialog.AddCommandLink(TaskDialogCommandLinkId.CommandLink2, "Select an existing closed polygon (detail/model lines)");
			taskDialog.CommonButtons = TaskDialogCommonButtons.Cancel;
			taskDialog.DefaultButton = TaskDialogResult.CommandLink1;
			return taskDialog.Show();
		}

		/// <summary>
		/// Lets the user pick existing line elements and chains their curves into an ordered closed
		/// polygon through PolygonHelper.TryChainClosedLoop, which writes the vertices into
		/// boundaryPoints. The ids of the picked lines are recorded so they are excluded from the
		/// collected elements and removed after placement.
		/// </summary>
		private static Result SelectExistingBoundaryLoop(Autodesk.Revit.UI.UIDocument uidoc, Autodesk.Revit.DB.Document doc, ref List<XYZ> boundaryPoints, List<ElementId> selectedBoundaryIds)
		{
			Logger.LogDebug($"{ "MasterProjectOrchestrator" }.{ "SelectExistingBoundaryLoop"}", null);
			Result result;
			try
			{
				IList<Reference> references = uidoc.Selection.PickObjects(ObjectType.Element, new SelBoundaryLineFilter(), "Select the detail/model lines forming a closed boundary loop, then click Finish");
				List<Curve> curves = new List<Curve>();
				if (references != null)
				{
					foreach (Reference current in references)
					{
						CurveElement curveElement = doc.GetElement(current.ElementId) as CurveElement;
						// Picks that are not CurveElements are skipped silently; the chaining
						// check below is what rejects an unusable set.
						if (!(curveElement == null))
						{
							curves.Add(curveElement.GeometryCurve);
							selectedBoundaryIds.Add(curveElement.Id);
						}
					}
				}
				// An empty selection gives an empty curve list here and is reported as not forming
				// a closed loop.
				if (!PolygonHelper.TryChainClosedLoop(curves, ref boundaryPoints))
				{
					TaskDialog.Show("Master Project", "The selected lines do not form a single closed loop of straight segments.\r\nPlease try again, or use Draw mode.");
					result = Result.Cancelled;
				}
				else
				{
					result = Result.Succeeded;
				}
			}
			catch (Autodesk.Revit.Exceptions.OperationCanceledException)
			{
				result = Result.Cancelled;
			}
			return result;
		}

		/// <summary>
		/// Repeats single point picks until the polygon is closed or the pick is escaped. Escaping
		/// with three or more points still returns Succeeded, and the polygon is then used without
		/// the closing feedback line. With fewer than three points the feedback lines already drawn
		/// are deleted and the command is cancelled.
		/// </summary>
		private static Result DrawBoundaryPolygon(Autodesk.Revit.UI.UIDocument uidoc, Autodesk.Revit.DB.Document doc, List<XYZ> boundaryPoints, List<ElementId> boundaryLineIds)
		{
			Logger.LogDebug($"{ "MasterProjectOrchestrator" }.{ "DrawBoundaryPolygon"}", null);
			View activeView = doc.ActiveView;
			TaskDialog.Show("Master Project", "Pick points to define the boundary polygon around the geometry to move.\r\nA line will be drawn between each point so you can see the boundary.\r\nClick near the first point to close the polygon (minimum 3 points).\r\n\r\nNOTE: Walls crossing the boundary must be manually cut before running this command.");
			try
			{
				PointCaptureOutcome pointCaptureOutcome;
				do
				{
					pointCaptureOutcome = MasterProjectOrchestrator.CaptureNextBoundaryPoint(uidoc, doc, activeView, boundaryPoints, boundaryLineIds);
				}
				while (pointCaptureOutcome == PointCaptureOutcome.Added);
			}
			catch (Exception ex)
			{
				Logger.LogWarning($"{"MasterProjectOrchestrator"}.{"DrawBoundaryPolygon"}: Point picking failed — {ex.Message}");
			}
			Result result;
			if (MasterProjectOrchestrator.PointCount(boundaryPoints) < 3)
			{
				MasterProjectOrchestrator.CleanupBoundaryLines(doc, boundaryLineIds);
				TaskDialog.Show("Master Project", "At least 3 boundary points are required.");
				result = Result.Cancelled;
			}
			else
			{
				result = Result.Succeeded;
			}
			return result;
		}

		/// <summary>
		/// Handles one pick. A click within the close tolerance of the first point, once three
		/// points exist, draws the closing segment and adds no vertex. Any other click is passed
		/// through PolygonHelper.SnapToAngle relative to the previous vertex, appended, and joined
		/// to the previous vertex by a feedback line. For example, with points A, B and C already
		/// captured, a click near A closes the polygon as A-B-C, and a click elsewhere becomes D
		/// with a line drawn from C to D.
		/// </summary>
		private static PointCaptureOutcome CaptureNextBoundaryPoint(Autodesk.Revit.UI.UIDocument uidoc, Autodesk.Revit.DB.Document doc, View activeView, List<XYZ> boundaryPoints, List<ElementId> boundaryLineIds)
		{
			Logger.LogDebug($"{ "MasterProjectOrchestrator" }.{ "CaptureNextBoundaryPoint"}", null);
			PointCaptureOutcome result;
			try
			{
				XYZ pickedPoint = uidoc.Selection.PickPoint(MasterProjectOrchestrator.BuildBoundaryPrompt(MasterProjectOrchestrator.PointCount(boundaryPoints)));
				// The close test needs at least three vertices, so the second or third click near
				// the first point is taken as a normal vertex rather than closing a degenerate
				// shape.
				if (MasterProjectOrchestrator.PointCount(boundaryPoints) >= 3 && MasterProjectOrchestrator.IsNearFirstPoint(pickedPoint, boundaryPoints[0]))
				{
					MasterProjectOrchestrator.DrawFeedbackLine(uidoc, doc, activeView, boundaryPoints[checked(MasterProjectOrchestrator.PointCount(boundaryPoints) - 1)], boundaryPoints[0], boundaryLineIds);
					result = PointCaptureOutcome.Closed;
				}
				else
				{
					if (MasterProjectOrchestrator.PointCount(boundaryPoints) >= 1)
					{
						pickedPoint = PolygonHelper.SnapToAngle(boundaryPoints[checked(MasterProjectOrchestrator.PointCount(boundaryPoints) - 1)], pickedPoint);
					}
					// The snapped point, not the raw click, is stored and used for the feedback
					// line.
					boundaryPoints.Add(pickedPoint);
					if (MasterProjectOrchestrator.PointCount(boundaryPoints) >= 2)
					{
						MasterProjectOrchestrator.DrawFeedbackLine(uidoc, doc, activeView, boundaryPoints[checked(MasterProjectOrchestrator.PointCount(boundaryPoints) - 2)], pickedPoint, boundaryLineIds);
					}
					result = PointCaptureOutcome.Added;
				}
			}
			catch (Autodesk.Revit.Exceptions.OperationCanceledException)
			{
				result = PointCaptureOutcome.Cancelled;
			}
			return result;
		}

		/// <summary>
		/// Compares in plan only, ignoring Z, against a fixed radius of 0.5 model units (feet in
		/// Revit's internal units). For example, a click offset by (0.3, 0.4) lies at exactly 0.5
		/// and closes the polygon.
		/// </summary>
		private static bool IsNearFirstPoint(XYZ pt, XYZ firstPt)
		{
			double num = pt.X - firstPt.X;
			double num2 = pt.Y - firstPt.Y;
			return Math.Sqrt(num * num + num2 * num2) <= 0.5;
		}

		/// <summary>
		/// Draws one temporary detail line in the active view so the user can see the boundary
		/// between picks. Its id is added to boundaryLineIds only when the transaction commits, so
		/// the cleanup code deletes only lines that actually exist.
		/// </summary>
		private static void DrawFeedbackLine(Autodesk.Revit.UI.UIDocument uidoc, Autodesk.Revit.DB.Document doc, View activeView, XYZ fromPt, XYZ toPt, List<ElementId> boundaryLineIds)
		{
			Logger.LogDebug($"{ "MasterProjectOrchestrator" }.{ "DrawFeedbackLine"}", null);
			// Both ends are flattened to Z=0 so the segment lies flat in plan regardless of the
			// picked points' elevations.
			XYZ p = new XYZ(fromPt.X, fromPt.Y, 0.0);
			XYZ p2 = new XYZ(toPt.X, toPt.Y, 0.0);
			// Near-zero segments, such as a repeated click on the same spot, are skipped because
			// Line.CreateBound rejects lines shorter than Revit's short-curve tolerance.
			if (p.DistanceTo(p2) > 0.001)
			{
				using (Transaction transaction = new Transaction(doc, "Master Project: Draw boundary line"))
				{
					transaction.Start();
					try
					{
						Line line = Line.CreateBound(p, p2);
						DetailCurve item = doc.Create.NewDetailCurve(activeView, line);
						boundaryLineIds.Add(item.Id);
						transaction.Commit();
					}
					catch (Exception ex)
					{
						transaction.RollBack();
						Logger.LogWarning($"{"MasterProjectOrchestrator"}.{"DrawFeedbackLine"}: Could not draw boundary line — {ex.Message}");
					}
				}
				// The refresh makes the new line visible while the next PickPoint prompt is
				// active.
				uidoc.RefreshActiveView();
			}
		}

		/// <summary>
		/// Deletes the drawn feedback lines in one transaction; with an empty list no transaction
		/// is opened.
		/// </summary>
		private static void CleanupBoundaryLines(Autodesk.Revit.DB.Document doc, List<ElementId> boundaryLineIds)
		{
			Logger.LogDebug($"{ "MasterProjectOrchestrator" }.{ "CleanupBoundaryLines"}", null);
			if (boundaryLineIds.Count > 0)
			{
				using (Transaction transaction = new Transaction(doc, "Master Project: Clean up boundary lines"))
				{
					transaction.Start();
					doc.Delete(boundaryLineIds);
					transaction.Commit();
				}
			}
		}

		/// <summary>
		/// Builds the status-bar prompt for the next pick from the number of vertices already
		/// captured. The close hint appears from pointCount 3 onward, matching the threshold in
		/// CaptureNextBoundaryPoint. For example, 3 gives "Pick boundary point #4 (or click near
		/// first point to close)".
		/// </summary>
		private static string BuildBoundaryPrompt(int pointCount)
		{
			Logger.LogDebug($"{ "MasterProjectOrchestrator" }.{ "BuildBoundaryPrompt"}", null);
			checked
			{
				string result;
				if (pointCount == 0)
				{
					result = "Pick first boundary point";
				}
				else if (pointCount < 3)
				{
					result = $"Pick boundary point #{(pointCount + 1).ToString()}";
				}
				else
				{
					result = $"Pick boundary point #{(pointCount + 1).ToString()} (or click near first point to close)";
				}
				return result;
			}
		}

		private static int PointCount(List<XYZ> points)
		{
			return points.Count;
		}

		/// <summary>
		/// Collects the ids of elements inside the polygon in the active view, removes the boundary
		/// lines themselves from that set, deletes the drawn feedback lines, and then starts the
		/// preview loop. collectedIds is replaced by the collected list and may be replaced again
		/// during the preview.
		/// </summary>
		private Result CollectAndPreview(Autodesk.Revit.UI.UIDocument uidoc, Autodesk.Revit.DB.Document doc, List<XYZ> boundaryPoints, List<ElementId> boundaryLineIds, List<ElementId> selectedBoundaryIds, ref List<ElementId> collectedIds)
		{
			Logger.LogDebug($"{ "MasterProjectOrchestrator" }.{ "CollectAndPreview"}", null);
			collectedIds = PolygonHelper.CollectElementsInPolygon(doc, boundaryPoints, doc.ActiveView);
			// Feedback lines and selected boundary lines lie on the polygon edge and would
			// otherwise be collected and moved with the content.
			foreach (ElementId item in boundaryLineIds)
			{
				collectedIds.Remove(item);
			}
			foreach (ElementId item2 in selectedBoundaryIds)
			{
				collectedIds.Remove(item2);
			}
			// The feedback lines are deleted here on every path after collection, so they do not
			// stay in the model whether or not the preview is accepted.
			if (boundaryLineIds.Count > 0)
			{
				using (Transaction transaction = new Transaction(doc, "Master Project: Clean up boundary lines"))
				{
					transaction.Start();
					doc.Delete(boundaryLineIds);
					transaction.Commit();
				}
			}
			Result result;
			if (collectedIds.Count == 0)
			{
				TaskDialog.Show("Master Project", "No elements found inside the boundary polygon.");
				result = Result.Cancelled;
			}
			else
			{
				result = this.PreviewUntilAccepted(uidoc, doc, boundaryPoints, ref collectedIds);
			}
			return result;
		}

		/// <summary>
		/// Alternates between the selection preview and the crossing-wall warning. Answering No to
		/// the wall warning goes back to the preview so the selection can be changed; Yes accepts
		/// it, and any other dialog result cancels. A cancel from the preview itself ends the loop
		/// at once.
		/// </summary>
		private Result PreviewUntilAccepted(Autodesk.Revit.UI.UIDocument uidoc, Autodesk.Revit.DB.Document doc, List<XYZ> boundaryPoints, ref List<ElementId> collectedIds)
		{
			Logger.LogDebug($"{ "MasterProjectOrchestrator" }.{ "PreviewUntilAccepted"}", null);
			TaskDialogResult taskDialogResult;
			do
			{
				Result previewResult = MasterProjectOrchestrator.PreviewAndMaybeModifySelection(uidoc, doc, ref collectedIds);
				if (previewResult != Result.Succeeded)
				{
					return previewResult;
				}
				taskDialogResult = MasterProjectOrchestrator.WarnAboutCrossingWalls(uidoc, doc, boundaryPoints);
			}
			while (taskDialogResult == TaskDialogResult.No);
			Result result;
			if (taskDialogResult == TaskDialogResult.Yes)
			{
				result = Result.Succeeded;
			}
			else
			{
				result = Result.Cancelled;
			}
			return result;
		}

		/// <summary>
		/// Highlights the collected elements and offers continue, modify or cancel. Choosing modify
		/// makes the user's new selection replace collectedIds completely, so it becomes the full
		/// set rather than a change to the old one. Every exit clears the UI selection so the
		/// highlight does not remain.
		/// </summary>
		private static Result PreviewAndMaybeModifySelection(Autodesk.Revit.UI.UIDocument uidoc, Autodesk.Revit.DB.Document doc, ref List<ElementId> collectedIds)
		{
			Logger.LogDebug($"{ "MasterProjectOrchestrator" }.{ "PreviewAndMaybeModifySelection"}", null);
			uidoc.Selection.SetElementIds(collectedIds);
			uidoc.RefreshActiveView();
			TaskDialog taskDialog = new TaskDialog("Master Project — Selection Preview");
			taskDialog.MainInstruction = $"{collectedIds.Count.ToString()} elements selected inside the boundary polygon.";
			taskDialog.MainContent = MasterProjectOrchestrator.BuildCategorySummary(doc, collectedIds) + "\r\n\r\nThe selected elements are highlighted in the view.\r\nChoose an action:";
			taskDialog.AddCommandLink(TaskDialogCommandLinkId.CommandLink1, "Continue with this selection");
			taskDialog.AddCommandLink(TaskDialogCommandLinkId.CommandLink2, "Modify selection (add/remove elements)");
			taskDialog.CommonButtons = TaskDialogCommonButtons.Cancel;
			taskDialog.DefaultButton = TaskDialogResult.CommandLink1;
			TaskDialogResult taskDialogResult = taskDialog.Show();
			Result result;
			if (taskDialogResult == TaskDialogResult.Cancel)
			{
				uidoc.Selection.SetElementIds(new List<ElementId>());
				result = Result.Cancelled;
			}
			else
			{
				if (taskDialogResult == TaskDialogResult.CommandLink2)
				{
					try
					{
						// An empty result is treated as a cancel rather than an empty placement,
						// which keeps the later stages from running with no elements.
						List<Element> list = UserInput.SelectElems(uidoc, new SelObjectOptionFilter(), "Add or remove elements (Finish to confirm)", true);
						if (list == null || list.Count == 0)
						{
							TaskDialog.Show("Master Project", "Selection cancelled — no elements selected.");
							return Result.Cancelled;
						}
						collectedIds = list.Select((Element e) => e.Id).ToList<ElementId>();
					}
					catch (Autodesk.Revit.Exceptions.OperationCanceledException)
					{
						return Result.Cancelled;
					}
				}
				uidoc.Selection.SetElementIds(new List<ElementId>());
				result = Result.Succeeded;
			}
			return result;
		}

		/// <summary>
		/// Counts the collected elements per category name for the preview text, largest count
		/// first. Elements that are missing or have no category are not counted, so the listed
		/// totals can be smaller than the element count shown above them. For example, three walls
		/// and one door give "  Walls: 3" followed by "  Doors: 1".
		/// </summary>
		private static string BuildCategorySummary(Autodesk.Revit.DB.Document doc, List<ElementId> collectedIds)
		{
			Logger.LogDebug($"{ "MasterProjectOrchestrator" }.{ "BuildCategorySummary"}", null);
			checked
			{
				Dictionary<string, int> dictionary = new Dictionary<string, int>();
				foreach (ElementId elementId in collectedIds)
				{
					Element element = doc.GetElement(elementId);
					if (!(element == null) && !(element.Category == null))
					{
						string name = element.Category.Name;
						if (dictionary.ContainsKey(name))
						{
							dictionary[name] = dictionary[name] + 1;
						}
						else
						{
							dictionary[name] = 1;
						}
					}
				}
				return string.Join("\r\n", from kv in dictionary
				orderby kv.Value descending
				select string.Format("  {0}: {1}", kv.Key, kv.Value));
			}
		}

		/// <summary>
		/// Returns Yes without a dialog when PolygonHelper finds no walls crossing the boundary.
		/// Otherwise the walls are highlighted and the user's Yes or No answer is returned.
		/// </summary>
		private static TaskDialogResult WarnAboutCrossingWalls(Autodesk.Revit.UI.UIDocument uidoc, Autodesk.Revit.DB.Document doc, List<XYZ> boundaryPoints)
		{
			Logger.LogDebug($"{ "MasterProjectOrchestrator" }.{ "WarnAboutCrossingWalls"}", null);
			List<ElementId> list = PolygonHelper.FindWallsCrossingBoundary(doc, boundaryPoints, doc.ActiveView);
			TaskDialogResult result;
			if (list.Count == 0)
			{
				result = TaskDialogResult.Yes;
			}
			else
			{
				uidoc.Selection.SetElementIds(list);
				uidoc.RefreshActiveView();
				try
				{
					string mainInstruction = string.Format("{0} wall(s) cross the boundary polygon and are highlighted in the view. ", list.Count) + "These walls should be manually cut before proceeding.\r\n\r\nContinue anyway?";
					result = TaskDialog.Show("Master Project", mainInstruction, TaskDialogCommonButtons.Yes | TaskDialogCommonButtons.No);
				}
				finally
				{
					uidoc.Selection.SetElementIds(new List<ElementId>());
				}
			}
			return result;
		}

		/// <summary>
		/// Copies the request into a new MasterProjectContext, fills in the mode-specific target,
		/// and runs the placement. The selected boundary loop is deleted only when placement
		/// reports success, so a failed placement leaves the user's lines in place for a retry.
		/// </summary>
		private Result DetermineTargetAndPlace(MasterProjectPlacementRequest req)
		{
			Logger.LogDebug($"{ "MasterProjectOrchestrator" }.{ "DetermineTargetAndPlace"}", null);
			MasterProjectContext masterProjectContext = new MasterProjectContext();
			masterProjectContext.Doc = req.Doc;
			masterProjectContext.Mode = req.Mode;
			masterProjectContext.ExistingScopeBoxId = req.ExistingScopeBoxId;
			masterProjectContext.RuleCode = req.RuleCode;
			masterProjectContext.DisplayName = req.DisplayName;
			masterProjectContext.BoundaryPoints = req.BoundaryPoints;
			masterProjectContext.CollectedElemIds = req.CollectedIds;
			masterProjectContext.ToPlaneX = req.XToPlane;
			masterProjectContext.ToPlaneY = req.YToPlane;
			Result result = this.ResolvePlacementTarget(req, masterProjectContext);
			Result result2;
			if (result != Result.Succeeded)
			{
				result2 = result;
			}
			else
			{
				bool flag = MasterProjectService.PlaceQuadrant(masterProjectContext);
				if (flag && req.SelectedBoundaryIds.Count > 0)
				{
					MasterProjectOrchestrator.DeleteSelectedBoundaryLoop(req.Doc, req.SelectedBoundaryIds);
				}
				MasterProjectOrchestrator.ReportPlacementOutcome(req.Mode, req.RuleCode, masterProjectContext, flag);
				result2 = (flag ? Result.Succeeded : Result.Failed);
			}
			return result2;
		}

		/// <summary>
		/// Fills the mode-specific fields of ctx. The origin is the intersection of the lines taken
		/// from the two reference planes, falling back to XYZ.Zero when there is none. Modes not
		/// listed here pass through unchanged and succeed.
		/// </summary>
		private Result ResolvePlacementTarget(MasterProjectPlacementRequest req, MasterProjectContext ctx)
		{
			Logger.LogDebug($"{ "MasterProjectOrchestrator" }.{ "ResolvePlacementTarget"}", null);
			XYZ xyz = ProjectTools.GetIntersect(ProjectTools.GetLineFromRefPlane(req.XToPlane), ProjectTools.GetLineFromRefPlane(req.YToPlane));
			if (xyz == null)
			{
				xyz = XYZ.Zero;
			}
			if (req.Mode == MasterProjectPlacementMode.NewQuadrant)
			{
				VillageGridSettings villageGridSettings = VillageGridManager.LoadGridSettings(req.Doc);
				List<VillageQuadrant> quadrants = VillageGridManager.LoadQuadrants(req.Doc);
				List<VillageQuadrant> gridQuadrants = VillageGridManager.BuildAllQuadrants(villageGridSettings, xyz, quadrants);
				VillageGridPickerDialog villageGridPickerDialog = new VillageGridPickerDialog(gridQuadrants, req.Doc, req.OptSelCodes);
				// Only an explicit false cancels; a null dialog result continues to the
				// selected-quadrant check.
				bool? flag = villageGridPickerDialog.ShowDialog();
				if (flag == false)
				{
					return Result.Cancelled;
				}
				VillageQuadrant selectedQuadrant = villageGridPickerDialog.SelectedQuadrant;
				if (selectedQuadrant == null)
				{
					TaskDialog.Show("Master Project", "No quadrant selected.");
					return Result.Cancelled;
				}
				// A centre of exactly (0,0) is treated as not yet computed and is derived from the
				// grid settings, the origin and the quadrant position. A quadrant whose real
				// centre is the origin therefore has it recomputed the same way.
				if (selectedQuadrant.CenterX == 0.0 && selectedQuadrant.CenterY == 0.0)
				{
					XYZ xyz2 = VillageGridManager.ComputeQuadrantCentre(villageGridSettings, xyz, selectedQuadrant.Position);
					selectedQuadrant.CenterX = xyz2.X;
					selectedQuadrant.CenterY = xyz2.Y;
				}
				ctx.TargetQuadrant = selectedQuadrant;
				ctx.CopyCount = villageGridPickerDialog.NumberOfCopies;
				ctx.CopyGapFeet = villageGridPickerDialog.CopyGapFeet;
				ctx.CopyRuleCodes = villageGridPickerDialog.CopyRuleCodes;
				ctx.StackDirection = villageGridPickerDialog.StackDirection;
			}
			else if (req.Mode == MasterProjectPlacementMode.AddToExistingScopeBox)
			{
				Element element = req.Doc.GetElement(req.ExistingScopeBoxId);
				if (element == null)
				{
					TaskDialog.Show("Master Project", "Could not find the selected scope box.");
					return Result.Cancelled;
				}
				// Only the existence of the scope box is checked here; the context receives an
				// empty quadrant and keeps the box id copied in DetermineTargetAndPlace.
				ctx.TargetQuadrant = new VillageQuadrant();
			}
			else if (req.Mode == MasterProjectPlacementMode.AddChildOption)
			{
				ctx.ChildCount = req.SetupDialog.ChildCount;
				ctx.ChildGapFeet = req.SetupDialog.ChildGapFeet;
				ctx.ChildDirection = req.SetupDialog.ChildDirection;
				ctx.ChildRuleCodes = req.SetupDialog.ChildRuleCodes;
			}
			return Result.Succeeded;
		}

		/// <summary>
		/// Checks that the picked parent scope box carries the option code chosen in the setup
		/// dialog. Returning Cancelled makes PromptSetupAndParent reopen the setup dialog with the
		/// previous choices. Null and invalid ids are both treated as a missing box.
		/// </summary>
		private static Result ValidateParentScopeBoxMatchesOption(Autodesk.Revit.DB.Document doc, ElementId parentScopeBoxId, string expectedOptionCode)
		{
			Logger.LogDebug($"{ "MasterProjectOrchestrator" }.{ "ValidateParentScopeBoxMatchesOption"}", null);
			Element element;
			if (parentScopeBoxId != null && !(parentScopeBoxId == ElementId.InvalidElementId))
			{
				element = doc.GetElement(parentScopeBoxId);
			}
			else
			{
				element = null;
			}
			Result result;
			if (element == null)
			{
				TaskDialog.Show("Master Project", "Could not find the selected parent scope box.");
				result = Result.Cancelled;
			}
			else
			{
				// The entered code is trimmed and null becomes empty; matching is done on its
				// lowercase form, while the original trimmed text appears in messages.
				string text = (expectedOptionCode ?? "").Trim();
				var (text2, hasOptionData, flag) = MasterProjectOrchestrator.EvaluateParentOption(doc, element, text.ToLowerInvariant());
				if (flag)
				{
					result = Result.Succeeded;
				}
				else
				{
					Logger.LogInfo($"{ "MasterProjectOrchestrator" }.{ "ValidateParentScopeBoxMatchesOption"}: " + string.Format("Parent scope box mismatch — selected box option(s)='{0}', entered='{1}'", text2, text));
					string text3;
					// The message depends on whether the box has any option rules at all, so the
					// user can tell a plain scope box from one that carries a different option.
					if (!hasOptionData)
					{
						text3 = "The scope box you selected is not a Master Project option (it has no option data), " + string.Format("but you chose to add child options to '{0}'.", text) + "\r\n\r\n" + string.Format("Close this message to return to the setup, then select the parent scope box for '{0}'.", text);
					}
					else
					{
						text3 = string.Format("The scope box you selected is the option '{0}', ", text2) + string.Format("but you chose to add child options to '{0}'.", text) + "\r\n\r\n" + string.Format("Close this message to return to the setup, then select the parent scope box for '{0}'.", text);
					}
					TaskDialog.Show("Master Project", text3);
					result = Result.Cancelled;
				}
			}
			return result;
		}

		/// <summary>
		/// Reads the option conditions of the scope box and returns all non-blank rules joined for
		/// display, whether any such rule exists, and whether one equals the expected code. Both
		/// sides are trimmed and lowercased before an exact comparison. For example, rules " A1 "
		/// and "b2" with expected "a1" give ("A1, b2", true, true). With no rules the display is
		/// "(none)".
		/// </summary>
		private static (string optionCodesDisplay, bool hasOptionData, bool matches) EvaluateParentOption(Autodesk.Revit.DB.Document doc, Element scopeBox, string expectedLower)
		{
			Logger.LogDebug($"{ "MasterProjectOrchestrator" }.{ "EvaluateParentOption"}", null);
			List<string> list = new List<string>();
			bool flag = false;
			bool item = false;
			ScopeBoxOpt scopeBoxOptionForEdit = OptionTools.GetScopeBoxOptionForEdit(doc, scopeBox);
			if (scopeBoxOptionForEdit != null && scopeBoxOptionForEdit.Conditions != null)
			{
				foreach (ScopeBoxOptCond current in scopeBoxOptionForEdit.Conditions)
				{
					if (!string.IsNullOrWhiteSpace(current.Rule))
					{
						string text = current.Rule.Trim();
						list.Add(text);
						flag = true;
						if (Microsoft.VisualBasic.CompilerServices.Operators.CompareString(text.ToLowerInvariant(), expectedLower, false) == 0)
						{
							item = true;
						}
					}
				}
			}
			return (flag ? string.Join(", ", list) : "(none)", flag, item);
		}

		/// <summary>
		/// A delete failure is rolled back and only logged, so placement still counts as successful
		/// and the lines stay in the model.
		/// </summary>
		private static void DeleteSelectedBoundaryLoop(Autodesk.Revit.DB.Document doc, List<ElementId> selectedBoundaryIds)
		{
			Logger.LogDebug($"{ "MasterProjectOrchestrator" }.{ "DeleteSelectedBoundaryLoop"}", null);
			using (Transaction transaction = new Transaction(doc, "Master Project: Remove selected boundary loop"))
			{
				transaction.Start();
				try
				{
					doc.Delete(selectedBoundaryIds);
					transaction.Commit();
				}
				catch (Exception ex)
				{
					transaction.RollBack();
					Logger.LogWarning($"{"MasterProjectOrchestrator"}.{"DeleteSelectedBoundaryLoop"}: Could not delete selected boundary loop — {ex.Message}");
				}
			}
		}

		/// <summary>
		/// Shows either the context's error message or a summary with the rule code, moved element
		/// count and total placements. Any mode other than the two named ones is reported as a new
		/// quadrant.
		/// </summary>
		private static void ReportPlacementOutcome(MasterProjectPlacementMode placementMode, string ruleCode, MasterProjectContext ctx, bool success)
		{
			Logger.LogDebug($"{ "MasterProjectOrchestrator" }.{ "ReportPlacementOutcome"}", null);
			if (!success)
			{
				TaskDialog.Show("Master Project", string.Format("Placement failed: {0}", ctx.ErrorMessage));
			}
			else
			{
				string text;
				if (placementMode == MasterProjectPlacementMode.AddToExistingScopeBox)
				{
					text = "Added to existing scope box";
				}
				else if (placementMode == MasterProjectPlacementMode.AddChildOption)
				{
					text = "Child option created";
				}
				else
				{
					text = "New quadrant placed";
				}
				TaskDialog.Show("Master Project", string.Format("{0} successfully!", text) + "\r\n" + string.Format("  Rule: {0}", ruleCode) + "\r\n" + string.Format("  Elements moved: {0}", ctx.MovedElementCount) + "\r\n" + string.Format("  Total placements: {0}", ctx.TotalPlacementsCreated));
			}
		}

		internal MasterProjectOrchestrator(Autodesk.Revit.UI.UIApplication uiapp)
		{
			Logger.LogDebug($"{ "MasterProjectOrchestrator" }.{ "MasterProjectOrchestrator"}", null);
			this._uiapp = uiapp;
		}

		/// <summary>
		/// Drives the full command. Option codes are loaded once and passed both to the setup
		/// dialog and to the quadrant picker. The setup dialog's rule code, name and mode are read
		/// once, after PromptSetupAndParent has validated them, and the boundary, preview and
		/// placement stages run in that order.
		/// </summary>
		internal Result Run(Autodesk.Revit.DB.Document doc)
		{
			Logger.LogDebug($"{ "MasterProjectOrchestrator" }.{ "Run"}", null);
			Autodesk.Revit.UI.UIDocument activeUIDocument = this._uiapp.ActiveUIDocument;
			List<string> list = this.LoadOptionCodes(doc);
			ElementId scopeBoxId = ElementId.InvalidElementId;
			MasterProjectSetupDialog masterProjectSetupDialog = this.PromptSetupAndParent(activeUIDocument, doc, list, ref scopeBoxId);
			Result result;
			if (masterProjectSetupDialog == null)
			{
				result = Result.Cancelled;
			}
			else
			{
				string selectedRuleCode = masterProjectSetupDialog.SelectedRuleCode;
				string displayName = masterProjectSetupDialog.DisplayName;
				MasterProjectPlacementMode selectedMode = masterProjectSetupDialog.SelectedMode;
				ReferencePlane xPlane = null;
				ReferencePlane yPlane = null;
				Result result2 = this.ResolveToPlanes(activeUIDocument, doc, ref xPlane, ref yPlane);
				if (result2 != Result.Succeeded)
				{
					result = result2;
				}
				else
				{
					List<XYZ> boundaryPoints = new List<XYZ>();
					List<ElementId> boundaryLineIds = new List<ElementId>();
					List<ElementId> selectedBoundaryIds = new List<ElementId>();
					Result result3 = this.CaptureBoundary(activeUIDocument, doc, ref boundaryPoints, ref boundaryLineIds, ref selectedBoundaryIds);
					if (result3 != Result.Succeeded)
					{
						result = result3;
					}
					else
					{
						List<ElementId> collectedIds = null;
						Result result4 = this.CollectAndPreview(activeUIDocument, doc, boundaryPoints, boundaryLineIds, selectedBoundaryIds, ref collectedIds);
						if (result4 != Result.Succeeded)
						{
							result = result4;
						}
						else
						{
							MasterProjectPlacementRequest req = new MasterProjectPlacementRequest
							{
								Doc = doc,
								SetupDialog = masterProjectSetupDialog,
								Mode = selectedMode,
								RuleCode = selectedRuleCode,
								DisplayName = displayName,
								ExistingScopeBoxId = scopeBoxId,
								XToPlane = xPlane,
								YToPlane = yPlane,
								BoundaryPoints = boundaryPoints,
								SelectedBoundaryIds = selectedBoundaryIds,
								CollectedIds = collectedIds,
								OptSelCodes = list
							};
							result = this.DetermineTargetAndPlace(req);
						}
					}
				}
			}
			return result;
		}

		/// <summary>
		/// Shows the setup dialog until its choices agree with the picked scope box. Each pass
		/// creates a new dialog restored from the previous one so earlier inputs are kept. Only an
		/// explicit false from the dialog, or a cancelled scope box pick, returns null. In
		/// AddChildOption mode a parent box whose option does not match sends the user back to the
		/// dialog.
		/// </summary>
		private MasterProjectSetupDialog PromptSetupAndParent(Autodesk.Revit.UI.UIDocument uidoc, Autodesk.Revit.DB.Document doc, List<string> optSelCodes, ref ElementId existingScopeBoxId)
		{
			Logger.LogDebug($"{ "MasterProjectOrchestrator" }.{ "PromptSetupAndParent"}", null);
			MasterProjectSetupDialog masterProjectSetupDialog = null;
			bool flag;
			do
			{
				MasterProjectSetupDialog previousState = masterProjectSetupDialog;
				masterProjectSetupDialog = new MasterProjectSetupDialog(optSelCodes, doc);
				masterProjectSetupDialog.RestoreFrom(previousState);
				bool? flag2 = masterProjectSetupDialog.ShowDialog();
				if (flag2 == false)
				{
					return null;
				}
				MasterProjectPlacementMode selectedMode = masterProjectSetupDialog.SelectedMode;
				// Reset before each pick so a box from an earlier pass is never carried into a
				// mode that does not pick one.
				existingScopeBoxId = ElementId.InvalidElementId;
				Result result = this.PickExistingScopeBox(uidoc, selectedMode, ref existingScopeBoxId);
				if (result != Result.Succeeded)
				{
					return null;
				}
				flag = (selectedMode != MasterProjectPlacementMode.AddChildOption || MasterProjectOrchestrator.ValidateParentScopeBoxMatchesOption(doc, existingScopeBoxId, masterProjectSetupDialog.SelectedRuleCode) == Result.Succeeded);
			}
			while (!flag);
			return masterProjectSetupDialog;
		}

		/// <summary>
		/// Reads option codes from the GarbeRen XML file found for the document, skipping empty
		/// codes. A missing file, a null result or any read error gives an empty list; errors are
		/// only logged, so the command goes on without codes.
		/// </summary>
		private List<string> LoadOptionCodes(Autodesk.Revit.DB.Document doc)
		{
			Logger.LogDebug($"{ "MasterProjectOrchestrator" }.{ "LoadOptionCodes"}", null);
			List<string> list = new List<string>();
			try
			{
				string garbeRenXML = GarbeRenDefaults.GetGarbeRenXML(doc);
				if (!string.IsNullOrEmpty(garbeRenXML) && System.IO.File.Exists(garbeRenXML))
				{
					ObservableCollection<OptSel> optSels = GarbeRenXml.GetOptSels(garbeRenXML, true);
					if (optSels != null)
					{
						foreach (OptSel current in optSels)
						{
							if (!string.IsNullOrEmpty(current.Code))
							{
								list.Add(current.Code);
							}
						}
					}
				}
			}
			catch (Exception ex)
			{
				Logger.LogWarning($"{"MasterProjectOrchestrator"}.{"LoadOptionCodes"}: Could not load option selections — {ex.Message}");
			}
			return list;
		}

		/// <summary>
		/// Only the AddToExistingScopeBox and AddChildOption modes ask for a box; every other mode
		/// succeeds at once with InvalidElementId. Both modes use the same scope box filter and
		/// differ only in the prompt text.
		/// </summary>
		private Result PickExistingScopeBox(Autodesk.Revit.UI.UIDocument uidoc, MasterProjectPlacementMode placementMode, ref ElementId existingScopeBoxId)
		{
			Logger.LogDebug($"{ "MasterProjectOrchestrator" }.{ "PickExistingScopeBox"}", null);
			existingScopeBoxId = ElementId.InvalidElementId;
			Result result;
			if (placementMode != MasterProjectPlacementMode.AddToExistingScopeBox && placementMode != MasterProjectPlacementMode.AddChildOption)
			{
				result = Result.Succeeded;
			}
			else
			{
				try
				{
					string text;
					if (placementMode == MasterProjectPlacementMode.AddToExistingScopeBox)
					{
						text = "Select the existing scope box to add geometry into";
					}
					else
					{
						text = "Select the parent scope box for the child option";
					}
					Reference reference = uidoc.Selection.PickObject(ObjectType.Element, new SelScopeBoxFilter(), text);
					existingScopeBoxId = reference.ElementId;
					result = Result.Succeeded;
				}
				catch (Autodesk.Revit.Exceptions.OperationCanceledException)
				{
					result = Result.Cancelled;
				}
			}
			return result;
		}
	}
}
