/*
 * Runs an interactive Revit command that gathers the elements inside a user-defined polygon and
 * hands them to MasterProjectService for a Master Project placement. Run calls the steps in a
 * fixed order: the setup dialog with an optional scope box pick, resolving the two To-Planes,
 * capturing the boundary, collecting and previewing the elements, and finally placement. Each step
 * returns a Result, and Run stops with the first value that is not Succeeded. The steps pass data
 * to each other through ref lists and then through a request object and a context object; the
 * instance itself keeps only the UIApplication. Temporary feedback lines drawn during the boundary
 * capture are tracked by id and deleted once collection is done. Boundary lines the user selected
 * are deleted only after placement succeeds.
 */
using Autodesk.Revit.UI;
using Autodesk.Revit.UI.Selection;
using Microsoft.VisualBasic.CompilerServices;
using System;
using System.Collections.Generic;
using System.Linq;

namespace GarbeRen.Revit
{
	internal class MasterProjectOrchestrator
	{
		/// <summary>
		/// Caption for the plain message dialogs. The boundary and preview dialogs set their own
		/// titles.
		/// </summary>
		private const string DialogTitle = "Master Project";

		/// <summary>
		/// Run reads the active UIDocument from this field on each call. Nothing else is stored on
		/// the instance.
		/// </summary>
		private readonly UIApplication _uiapp;

		private Result ResolveToPlanes(UIDocument uidoc, Autodesk.Revit.DB.Document doc, ref Autodesk.Revit.DB.ReferencePlane xToPlane, ref Autodesk.Revit.DB.ReferencePlane yToPlane)
		{
			// Tries the saved planes first through RdoReferencePlaneManager.LoadToPlanes. The user
			// is asked to pick only when that returns false. Picked planes are saved in a
			// transaction of their own, so the next run can load them instead of prompting again.
			Logger.LogDebug($"{nameof(MasterProjectOrchestrator)}.{nameof(ResolveToPlanes)}");
			// Resolve To-Planes: load saved, else prompt user
			xToPlane = null;
			yToPlane = null;
			if (RdoReferencePlaneManager.LoadToPlanes(doc, ref xToPlane, ref yToPlane) == false)
			{
				try
				{
					TaskDialog.Show(DialogTitle, "Please select two intersecting reference planes that define the common content origin (one X-direction, one Y-direction).");
					// Each PickObject throws OperationCanceledException on Escape. The catch below
					// turns that into Cancelled.
					Autodesk.Revit.DB.Reference planeXRef = uidoc.Selection.PickObject(ObjectType.Element, new SelReferencePlaneFilter(), "Select first reference plane (X-direction)");
					Autodesk.Revit.DB.Reference planeYRef = uidoc.Selection.PickObject(ObjectType.Element, new SelReferencePlaneFilter(), "Select second reference plane (Y-direction)");
					// The `as` cast yields null if the picked element is not a ReferencePlane, and
					// the null check below catches that case.
					xToPlane = doc.GetElement(planeXRef.ElementId) as Autodesk.Revit.DB.ReferencePlane;
					yToPlane = doc.GetElement(planeYRef.ElementId) as Autodesk.Revit.DB.ReferencePlane;
					if (xToPlane is null || yToPlane is null)
					{
						TaskDialog.Show(DialogTitle, "Could not resolve the selected reference planes.");
						return Result.Cancelled;
					}
					// Ensure correct orientation: X-plane should have X-directed normal, Y-plane Y-directed
					Autodesk.Revit.DB.XYZ xNormal = xToPlane.GetPlane().Normal;
					// Only the first plane's normal decides the swap. For example, a normal of
					// (0,1,0) gives |0| < |1|, so the two planes change places and xToPlane ends
					// up holding the plane whose normal points along X.
					if (System.Math.Abs(xNormal.X) < System.Math.Abs(xNormal.Y))
					{
						Autodesk.Revit.DB.ReferencePlane temp = xToPlane;
						xToPlane = yToPlane;
						yToPlane = temp;
					}
					// SaveToPlanes changes the document, so it needs an open transaction. The
					// transaction is committed here, inside the using block.
					using (Autodesk.Revit.DB.Transaction tx = new Autodesk.Revit.DB.Transaction(doc, "Master Project: Save To planes"))
					{
						tx.Start();
						RdoReferencePlaneManager.SaveToPlanes(doc, xToPlane, yToPlane);
						tx.Commit();
					}
				}
				catch (Autodesk.Revit.Exceptions.OperationCanceledException _ex)
				{
					// Escaping either pick or the first dialog's follow-up ends the whole command
					// as Cancelled, not as a failure.
					ProjectData.SetProjectError(_ex);
					Autodesk.Revit.Exceptions.OperationCanceledException ex = _ex;
					ProjectData.ClearProjectError();
					return Result.Cancelled;
				}
			}
			return Result.Succeeded;
		}

		private Result CaptureBoundary(UIDocument uidoc, Autodesk.Revit.DB.Document doc, ref List<Autodesk.Revit.DB.XYZ> boundaryPoints, ref List<Autodesk.Revit.DB.ElementId> boundaryLineIds, ref List<Autodesk.Revit.DB.ElementId> selectedBoundaryIds)
		{
			// Replaces all three lists with new instances, so the caller gets fresh empty lists
			// whichever mode is chosen. Draw mode fills boundaryPoints and boundaryLineIds. Select
			// mode fills boundaryPoints and selectedBoundaryIds. The list a mode does not use
			// stays empty, and later Count checks rely on that.
			Logger.LogDebug($"{nameof(MasterProjectOrchestrator)}.{nameof(CaptureBoundary)}");
			boundaryPoints = new List<Autodesk.Revit.DB.XYZ>();
			boundaryLineIds = new List<Autodesk.Revit.DB.ElementId>();
			selectedBoundaryIds = new List<Autodesk.Revit.DB.ElementId>();
			TaskDialogResult boundarySource = PromptBoundarySource();
			if (boundarySource == TaskDialogResult.Cancel)
				return Result.Cancelled;
			// TaskDialogResult and TaskDialogCommandLinkId are separate enums, so their underlying
			// integer values are compared. Any result that is neither Cancel nor the second link,
			// including the default first link, leads to draw mode.
			if ((int)boundarySource == (int)TaskDialogCommandLinkId.CommandLink2)
				return SelectExistingBoundaryLoop(uidoc, doc, ref boundaryPoints, selectedBoundaryIds);
			return DrawBoundaryPolygon(uidoc, doc, boundaryPoints, boundaryLineIds);
		}

		private static TaskDialogResult PromptBoundarySource()
		{
			// The dialog offers two command links plus Cancel. CommandLink1 is the default.
			Logger.LogDebug($"{nameof(MasterProjectOrchestrator)}.{nameof(PromptBoundarySource)}");
			TaskDialog sourceDlg = new TaskDialog("Master Project — Boundary");
			sourceDlg.MainInstruction = "How do you want to define the boundary?";
			sourceDlg.AddCommandLink(TaskDialogCommandLinkId.CommandLink1, "Draw the boundary polygon");
			sourceDlg.AddCommandLink(TaskDialogCommandLinkId.CommandLink2, "Select an existing closed polygon (detail/model lines)");
			sourceDlg.CommonButtons = TaskDialogCommonButtons.Cancel;
			sourceDlg.DefaultButton = TaskDialogResult.CommandLink1;
			return sourceDlg.Show();
		}

		private static Result SelectExistingBoundaryLoop(UIDocument uidoc, Autodesk.Revit.DB.Document doc, ref List<Autodesk.Revit.DB.XYZ> boundaryPoints, List<Autodesk.Revit.DB.ElementId> selectedBoundaryIds)
		{
			// boundaryPoints is passed by ref because TryChainClosedLoop may hand back a different
			// list. The chosen element ids are appended in place to the caller's list.
			Logger.LogDebug($"{nameof(MasterProjectOrchestrator)}.{nameof(SelectExistingBoundaryLoop)}");
			try
			{
				IList<Autodesk.Revit.DB.Reference> picked = uidoc.Selection.PickObjects(ObjectType.Element, new SelBoundaryLineFilter(), "Select the detail/model lines forming a closed boundary loop, then click Finish");
				var curves = new List<Autodesk.Revit.DB.Curve>();
				// Guards against a null result before iterating.
				if (picked is not null)
				{
					foreach (Autodesk.Revit.DB.Reference pickRef in picked)
					{
						Autodesk.Revit.DB.CurveElement cEl = doc.GetElement(pickRef.ElementId) as Autodesk.Revit.DB.CurveElement;
						// Picked elements that are not CurveElements are skipped, so they add
						// neither a curve nor an id.
						if (cEl is null)
							continue;
						curves.Add(cEl.GeometryCurve);
						selectedBoundaryIds.Add(cEl.Id);
					}
				}
				// A failed chain shows a message and returns Cancelled. There is no retry inside
				// this method; the user has to run the command again.
				if (!PolygonHelper.TryChainClosedLoop(curves, ref boundaryPoints))
				{
					TaskDialog.Show(DialogTitle, "The selected lines do not form a single closed loop of straight segments.\r\nPlease try again, or use Draw mode.");
					return Result.Cancelled;
				}
			}
			catch (Autodesk.Revit.Exceptions.OperationCanceledException _ex)
			{
				ProjectData.SetProjectError(_ex);
				Autodesk.Revit.Exceptions.OperationCanceledException ex = _ex;
				ProjectData.ClearProjectError();
				return Result.Cancelled;
			}
			return Result.Succeeded;
		}

		private static Result DrawBoundaryPolygon(UIDocument uidoc, Autodesk.Revit.DB.Document doc, List<Autodesk.Revit.DB.XYZ> boundaryPoints, List<Autodesk.Revit.DB.ElementId> boundaryLineIds)
		{
			// Calls CaptureNextBoundaryPoint repeatedly until it reports Closed or Cancelled.
			// Pressing Escape after three or more points still returns Succeeded, but no closing
			// feedback line is drawn in that case.
			Logger.LogDebug($"{nameof(MasterProjectOrchestrator)}.{nameof(DrawBoundaryPolygon)}");
			// Capture (and preview-draw) the boundary polygon outline
			Autodesk.Revit.DB.View activeView = doc.ActiveView;
			TaskDialog.Show(DialogTitle, "Pick points to define the boundary polygon around the geometry to move.\r\nA line will be drawn between each point so you can see the boundary.\r\nClick near the first point to close the polygon (minimum 3 points).\r\n\r\nNOTE: Walls crossing the boundary must be manually cut before running this command.");
			try
			{
				while (true)
				{
					PointCaptureOutcome outcome = CaptureNextBoundaryPoint(uidoc, doc, activeView, boundaryPoints, boundaryLineIds);
					if (outcome != PointCaptureOutcome.Added)
						break;
				}
			}
			catch (Exception _ex)
			{
				// Any other exception thrown while picking is logged and ends the loop. The
				// point-count check below then decides the result.
				ProjectData.SetProjectError(_ex);
				Exception ex = _ex;
				Logger.LogWarning($"{nameof(MasterProjectOrchestrator)}.{nameof(DrawBoundaryPolygon)}: Point picking failed — {ex.Message}");
				ProjectData.ClearProjectError();
			}
			// With fewer than three points, every feedback line drawn so far is deleted before
			// cancelling. For example, two clicks and then Escape leave one feedback line, and
			// that line is removed.
			if (PointCount(boundaryPoints) < 3)
			{
				CleanupBoundaryLines(doc, boundaryLineIds);
				TaskDialog.Show(DialogTitle, "At least 3 boundary points are required.");
				return Result.Cancelled;
			}
			return Result.Succeeded;
		}

		/// <summary>
		/// Added keeps the capture loop running. Closed and Cancelled both end it.
		/// </summary>
		private enum PointCaptureOutcome
		{
			Added,
			Closed,
			Cancelled
		}

		private static PointCaptureOutcome CaptureNextBoundaryPoint(UIDocument uidoc, Autodesk.Revit.DB.Document doc, Autodesk.Revit.DB.View activeView, List<Autodesk.Revit.DB.XYZ> boundaryPoints, List<Autodesk.Revit.DB.ElementId> boundaryLineIds)
		{
			// The closure test runs before snapping, so a click near the first vertex closes the
			// polygon instead of adding a new snapped vertex. Escape during the pick becomes
			// Cancelled.
			Logger.LogDebug($"{nameof(MasterProjectOrchestrator)}.{nameof(CaptureNextBoundaryPoint)}");
			try
			{
				Autodesk.Revit.DB.XYZ pt = uidoc.Selection.PickPoint(BuildBoundaryPrompt(boundaryPoints.Count));
				// Closing needs at least three existing vertices. With only two, a click near the
				// first point is added as the third vertex.
				if (PointCount(boundaryPoints) >= 3 && IsNearFirstPoint(pt, boundaryPoints[0]))
				{
					// Draws the closing segment from the last vertex back to the first. The
					// clicked point itself is not added to the list.
					DrawFeedbackLine(uidoc, doc, activeView, boundaryPoints[checked(boundaryPoints.Count - 1)], boundaryPoints[0], boundaryLineIds);
					return PointCaptureOutcome.Closed;
				}
				// Snap each new vertex relative to the previous one.
				if (PointCount(boundaryPoints) >= 1)
					pt = PolygonHelper.SnapToAngle(boundaryPoints[checked(boundaryPoints.Count - 1)], pt);
				boundaryPoints.Add(pt);
				// The feedback segment joins the two most recent vertices, starting with the
				// second point.
				if (PointCount(boundaryPoints) >= 2)
					DrawFeedbackLine(uidoc, doc, activeView, boundaryPoints[checked(boundaryPoints.Count - 2)], pt, boundaryLineIds);
				return PointCaptureOutcome.Added;
			}
			catch (Autodesk.Revit.Exceptions.OperationCanceledException _ex)
			{
				ProjectData.SetProjectError(_ex);
				Autodesk.Revit.Exceptions.OperationCanceledException ex = _ex;
				ProjectData.ClearProjectError();
				return PointCaptureOutcome.Cancelled;
			}
		}

		private static bool IsNearFirstPoint(Autodesk.Revit.DB.XYZ pt, Autodesk.Revit.DB.XYZ firstPt)
		{
			// Measures distance in plan only and ignores Z. The 0.5 threshold is in Revit internal
			// units (feet) and the comparison is inclusive. For example, dx 0.3 and dy 0.4 give a
			// distance of exactly 0.5, which counts as near.
			double dx = pt.X - firstPt.X;
			double dy = pt.Y - firstPt.Y;
			return System.Math.Sqrt(dx * dx + dy * dy) <= 0.5;
		}

		private static void DrawFeedbackLine(UIDocument uidoc, Autodesk.Revit.DB.Document doc, Autodesk.Revit.DB.View activeView, Autodesk.Revit.DB.XYZ fromPt, Autodesk.Revit.DB.XYZ toPt, List<Autodesk.Revit.DB.ElementId> boundaryLineIds)
		{
			Logger.LogDebug($"{nameof(MasterProjectOrchestrator)}.{nameof(DrawFeedbackLine)}");
			// Guard: never create a Line from coincident (zero-length) endpoints.
			Autodesk.Revit.DB.XYZ from2D = new Autodesk.Revit.DB.XYZ(fromPt.X, fromPt.Y, 0d);
			Autodesk.Revit.DB.XYZ to2D = new Autodesk.Revit.DB.XYZ(toPt.X, toPt.Y, 0d);
			if (from2D.DistanceTo(to2D) <= 0.001)
				return;
			// Each segment gets its own transaction, so it is committed and visible before the
			// next pick. The new curve's id is recorded so the line can be removed later.
			using (Autodesk.Revit.DB.Transaction feedbackTx = new Autodesk.Revit.DB.Transaction(doc, "Master Project: Draw boundary line"))
			{
				feedbackTx.Start();
				try
				{
					Autodesk.Revit.DB.Line feedbackLine = Autodesk.Revit.DB.Line.CreateBound(from2D, to2D);
					Autodesk.Revit.DB.DetailCurve dc = doc.Create.NewDetailCurve(activeView, feedbackLine);
					boundaryLineIds.Add(dc.Id);
					feedbackTx.Commit();
				}
				catch (Exception _ex)
				{
					// A failed segment is rolled back and logged. No id is added for it, and point
					// capture carries on.
					ProjectData.SetProjectError(_ex);
					Exception ex = _ex;
					feedbackTx.RollBack();
					Logger.LogWarning($"{nameof(MasterProjectOrchestrator)}.{nameof(DrawFeedbackLine)}: Could not draw boundary line — {ex.Message}");
					ProjectData.ClearProjectError();
				}
			}
			// The view is refreshed after the transaction has closed, so the new line shows while
			// the user makes the next pick.
			uidoc.RefreshActiveView();
		}

		private static void CleanupBoundaryLines(Autodesk.Revit.DB.Document doc, List<Autodesk.Revit.DB.ElementId> boundaryLineIds)
		{
			// Deletes every tracked feedback line in one transaction. It is skipped when the list
			// is empty, and the list itself is not cleared afterwards.
			Logger.LogDebug($"{nameof(MasterProjectOrchestrator)}.{nameof(CleanupBoundaryLines)}");
			if (boundaryLineIds.Count > 0)
			{
				using (Autodesk.Revit.DB.Transaction cleanupTx = new Autodesk.Revit.DB.Transaction(doc, "Master Project: Clean up boundary lines"))
				{
					cleanupTx.Start();
					doc.Delete(boundaryLineIds);
					cleanupTx.Commit();
				}
			}
		}

		private static string BuildBoundaryPrompt(int pointCount)
		{
			Logger.LogDebug($"{nameof(MasterProjectOrchestrator)}.{nameof(BuildBoundaryPrompt)}");
			// pointCount is the number of points already placed, so the next point is numbered
			// pointCount + 1. For example, with 3 placed the prompt reads "#4 (or click near first
			// point to close)", which matches the three-point closure rule.
			if (pointCount == 0)
				return "Pick first boundary point";
			if (pointCount < 3)
				return string.Format("Pick boundary point #{0}", checked(pointCount + 1));
			return string.Format("Pick boundary point #{0} (or click near first point to close)", checked(pointCount + 1));
		}

		private static int PointCount(List<Autodesk.Revit.DB.XYZ> points)
		{
			// Simply returns the list's Count.
			return points.Count;
		}

		// -----------------------------------------------------------------
		//  Collect & Preview
		// -----------------------------------------------------------------

		private Result CollectAndPreview(UIDocument uidoc, Autodesk.Revit.DB.Document doc, List<Autodesk.Revit.DB.XYZ> boundaryPoints, List<Autodesk.Revit.DB.ElementId> boundaryLineIds, List<Autodesk.Revit.DB.ElementId> selectedBoundaryIds, ref List<Autodesk.Revit.DB.ElementId> collectedIds)
		{
			// Collects the element ids inside the polygon in the active view, removes the helper
			// and selected boundary lines from that set, and deletes the feedback lines. It then
			// previews the set. collectedIds is passed by ref because the preview step can replace
			// the list.
			Logger.LogDebug($"{nameof(MasterProjectOrchestrator)}.{nameof(CollectAndPreview)}");
			// Collect elements inside boundary
			collectedIds = PolygonHelper.CollectElementsInPolygon(doc, boundaryPoints, doc.ActiveView);
			// Exclude boundary drawing lines from collection
			foreach (Autodesk.Revit.DB.ElementId bId in boundaryLineIds)
				collectedIds.Remove(bId);
			// Selected loop lines are taken out of the collection so they are not moved. They are
			// deleted separately, after a successful placement.
			foreach (Autodesk.Revit.DB.ElementId sId in selectedBoundaryIds)
				collectedIds.Remove(sId);
			// Now clean up boundary lines
			if (boundaryLineIds.Count > 0)
			{
				// Feedback lines are deleted only after collection and before the empty check, so
				// they are gone even if the command is cancelled here.
				using (Autodesk.Revit.DB.Transaction tx = new Autodesk.Revit.DB.Transaction(doc, "Master Project: Clean up boundary lines"))
				{
					tx.Start();
					doc.Delete(boundaryLineIds);
					tx.Commit();
				}
			}
			// An empty collection stops the command before any preview dialog appears.
			if (collectedIds.Count == 0)
			{
				TaskDialog.Show(DialogTitle, "No elements found inside the boundary polygon.");
				return Result.Cancelled;
			}

			return PreviewUntilAccepted(uidoc, doc, boundaryPoints, ref collectedIds);
		}

		private Result PreviewUntilAccepted(UIDocument uidoc, Autodesk.Revit.DB.Document doc, List<Autodesk.Revit.DB.XYZ> boundaryPoints, ref List<Autodesk.Revit.DB.ElementId> collectedIds)
		{
			// Returns Succeeded only when no walls cross the boundary or the user answers Yes to
			// the warning. Any other answer returns Cancelled.
			Logger.LogDebug($"{nameof(MasterProjectOrchestrator)}.{nameof(PreviewUntilAccepted)}");
			TaskDialogResult crossingChoice;
			do
			{
				Result previewResult = PreviewAndMaybeModifySelection(uidoc, doc, ref collectedIds);
				if (previewResult != Result.Succeeded)
					return previewResult;
				// ----- Wall-boundary crossing check --------------------
				// Even after the user has reviewed the selection, warn
				// them about walls that cross the boundary polygon.
				// These walls should be manually cut first to produce a
				// clean content scope.
				//
				// If the user picks No, we loop back to the preview so
				// they can decide whether the current selection is
				// still right — the selection isn't recomputed from the
				// geometry, so the warning is informational.
				crossingChoice = WarnAboutCrossingWalls(uidoc, doc, boundaryPoints);
			}
			while (crossingChoice == TaskDialogResult.No);
			// Yes comes either from the no-crossing shortcut or from the user's explicit answer.
			if (crossingChoice == TaskDialogResult.Yes)
				return Result.Succeeded;
			return Result.Cancelled;
		}

		/// <summary>
		/// Highlights the collected elements, optionally lets the user modify
		/// the selection via picks, then either accepts or cancels. Returns
		/// <see cref="Result.Succeeded"/> only when the user has confirmed a
		/// non-empty selection that the surrounding placement code should move.
		/// </summary>
		private static Result PreviewAndMaybeModifySelection(UIDocument uidoc, Autodesk.Revit.DB.Document doc, ref List<Autodesk.Revit.DB.ElementId> collectedIds)
		{
			// Highlights the collected elements by making them the current selection, then
			// refreshes so the highlight is visible while the dialog is open.
			Logger.LogDebug($"{nameof(MasterProjectOrchestrator)}.{nameof(PreviewAndMaybeModifySelection)}");
			uidoc.Selection.SetElementIds(collectedIds);
			uidoc.RefreshActiveView();
			// Build category breakdown for the preview dialog
			TaskDialog previewDlg = new TaskDialog("Master Project — Selection Preview");
			previewDlg.MainInstruction = string.Format("{0} elements selected inside the boundary polygon.", collectedIds.Count);
			previewDlg.MainContent = BuildCategorySummary(doc, collectedIds) + "\r\n\r\nThe selected elements are highlighted in the view.\r\nChoose an action:";
			previewDlg.AddCommandLink(TaskDialogCommandLinkId.CommandLink1, "Continue with this selection");
			previewDlg.AddCommandLink(TaskDialogCommandLinkId.CommandLink2, "Modify selection (add/remove elements)");
			previewDlg.CommonButtons = TaskDialogCommonButtons.Cancel;
			previewDlg.DefaultButton = TaskDialogResult.CommandLink1;
			TaskDialogResult previewChoice = previewDlg.Show();
			if (previewChoice == TaskDialogResult.Cancel)
			{
				// Clear highlight so the cancelled flow leaves the view clean
				uidoc.Selection.SetElementIds(new List<Autodesk.Revit.DB.ElementId>());
				return Result.Cancelled;
			}
			// The modify path replaces the list completely with whatever the user finishes with.
			// It is not merged with the earlier collection.
			if ((int)previewChoice == (int)TaskDialogCommandLinkId.CommandLink2)
			{
				try
				{
					var modified = UserInput.SelectElems(uidoc, new SelObjectOptionFilter(), "Add or remove elements (Finish to confirm)", true);
					// A null or empty pick result cancels the whole command. It does not go back
					// to the previous selection.
					if (modified is null || modified.Count == 0)
					{
						TaskDialog.Show(DialogTitle, "Selection cancelled — no elements selected.");
						return Result.Cancelled;
					}
					collectedIds = modified.Select(e => e.Id).ToList();
				}
				catch (Autodesk.Revit.Exceptions.OperationCanceledException _ex)
				{
					ProjectData.SetProjectError(_ex);
					Autodesk.Revit.Exceptions.OperationCanceledException ex = _ex;
					ProjectData.ClearProjectError();
					return Result.Cancelled;
				}
			}
			// Clear highlight after the user's confirmed choice.
			uidoc.Selection.SetElementIds(new List<Autodesk.Revit.DB.ElementId>());
			return Result.Succeeded;
		}

		private static string BuildCategorySummary(Autodesk.Revit.DB.Document doc, List<Autodesk.Revit.DB.ElementId> collectedIds)
		{
			// Counts elements per category name and skips ids whose element or category is
			// missing. The lines are sorted by count, highest first. For example, 5 walls and 2
			// doors give "  Walls: 5" followed by "  Doors: 2". The result is an empty string when
			// no element has a category.
			Logger.LogDebug($"{nameof(MasterProjectOrchestrator)}.{nameof(BuildCategorySummary)}");
			string summary = default;
			var catCounts = new System.Collections.Generic.Dictionary<string, int>();
			foreach (var eid in collectedIds)
			{
				Autodesk.Revit.DB.Element el = doc.GetElement(eid);
				if (el is null || el.Category is null)
					continue;
				string catName = el.Category.Name;
				if (catCounts.ContainsKey(catName))
					catCounts[catName] = checked(catCounts[catName] + 1);
				else
					catCounts[catName] = 1;
			}
			var lines = catCounts.OrderByDescending(kv => kv.Value).Select(kv => string.Format("  {0}: {1}", kv.Key, kv.Value));
			summary = string.Join("\r\n", lines);
			return summary;
		}

		private static TaskDialogResult WarnAboutCrossingWalls(UIDocument uidoc, Autodesk.Revit.DB.Document doc, List<Autodesk.Revit.DB.XYZ> boundaryPoints)
		{
			// Returns Yes without asking when no wall crosses the boundary. Otherwise it
			// highlights the crossing walls and asks a Yes/No question.
			Logger.LogDebug($"{nameof(MasterProjectOrchestrator)}.{nameof(WarnAboutCrossingWalls)}");
			var crossingWalls = PolygonHelper.FindWallsCrossingBoundary(doc, boundaryPoints, doc.ActiveView);
			if (crossingWalls.Count == 0)
				return TaskDialogResult.Yes;
			// Highlight the offending walls so the user can see exactly
			// which ones need cutting. We clear the highlight after the
			// prompt closes so the view is left clean for the next step.
			uidoc.Selection.SetElementIds(crossingWalls);
			uidoc.RefreshActiveView();
			try
			{
				return TaskDialog.Show(DialogTitle, string.Format("{0} wall(s) cross the boundary polygon and are highlighted in the view. ", crossingWalls.Count) + "These walls should be manually cut before proceeding.\r\n\r\nContinue anyway?", TaskDialogCommonButtons.Yes | TaskDialogCommonButtons.No);
			}
			finally
			{
				// The finally block clears the highlight even if showing the dialog throws.
				uidoc.Selection.SetElementIds(new List<Autodesk.Revit.DB.ElementId>());
			}
		}

		/// <summary>
		/// Routes the picked placement mode into the appropriate Master Project
		/// flow (new village quadrant, add to existing scope box, or child option).
		/// </summary>
		private Result DetermineTargetAndPlace(MasterProjectPlacementRequest req)
		{
			// Copies the request into a MasterProjectContext, fills in the mode-specific target,
			// and calls PlaceQuadrant. Selected boundary lines are deleted only when placement
			// succeeds. A failed placement returns Failed after showing the context's error
			// message.
			Logger.LogDebug($"{nameof(MasterProjectOrchestrator)}.{nameof(DetermineTargetAndPlace)}");
			var ctx = new MasterProjectContext
			{
				Doc = req.Doc,
				Mode = req.Mode,
				ExistingScopeBoxId = req.ExistingScopeBoxId,
				RuleCode = req.RuleCode,
				DisplayName = req.DisplayName,
				BoundaryPoints = req.BoundaryPoints,
				CollectedElemIds = req.CollectedIds,
				ToPlaneX = req.XToPlane,
				ToPlaneY = req.YToPlane
			};
			Result targetResult = ResolvePlacementTarget(req, ctx);
			if (targetResult != Result.Succeeded)
				return targetResult;
			bool success = MasterProjectService.PlaceQuadrant(ctx);
			// Draw mode leaves this list empty, so the deletion step applies only to a selected
			// loop.
			if (success && req.SelectedBoundaryIds.Count > 0)
				DeleteSelectedBoundaryLoop(req.Doc, req.SelectedBoundaryIds);
			ReportPlacementOutcome(req.Mode, req.RuleCode, ctx, success);
			return success ? Result.Succeeded : Result.Failed;
		}

		/// <summary>
		/// Populates the per-mode target state on
		/// <see cref="MasterProjectContext"/> — quadrant choice for new placement,
		/// scope box validation for add-to-existing, or child option params.
		/// </summary>
		private Result ResolvePlacementTarget(MasterProjectPlacementRequest req, MasterProjectContext ctx)
		{
			// The placement origin is where the two To-Planes' lines intersect. XYZ.Zero is used
			// when no intersection is returned.
			Logger.LogDebug($"{nameof(MasterProjectOrchestrator)}.{nameof(ResolvePlacementTarget)}");
			var setupDlg = req.SetupDialog;
			var intersect = ProjectTools.GetIntersect(ProjectTools.GetLineFromRefPlane(req.XToPlane), ProjectTools.GetLineFromRefPlane(req.YToPlane));
			if (intersect is null)
				intersect = Autodesk.Revit.DB.XYZ.Zero;
			if (req.Mode == MasterProjectPlacementMode.NewQuadrant)
			{
				var gridSettings = VillageGridManager.LoadGridSettings(req.Doc);
				var existingQuads = VillageGridManager.LoadQuadrants(req.Doc);
				var allQuads = VillageGridManager.BuildAllQuadrants(gridSettings, intersect, existingQuads);
				var gridDlg = new VillageGridPickerDialog(allQuads, req.Doc, req.OptSelCodes);
				// ShowDialog returns a nullable bool. The check is true only for an explicit
				// false, so a null result carries on to the quadrant check below.
				if (gridDlg.ShowDialog() == false)
					return Result.Cancelled;
				var selectedQuad = gridDlg.SelectedQuadrant;
				if (selectedQuad is null)
				{
					TaskDialog.Show(DialogTitle, "No quadrant selected.");
					return Result.Cancelled;
				}
				// Compute the actual world centre when the cached XY is 0,0
				if (selectedQuad.CenterX == 0.0 && selectedQuad.CenterY == 0.0)
				{
					var worldCentre = VillageGridManager.ComputeQuadrantCentre(gridSettings, intersect, selectedQuad.Position);
					selectedQuad.CenterX = worldCentre.X;
					selectedQuad.CenterY = worldCentre.Y;
				}
				ctx.TargetQuadrant = selectedQuad;
				ctx.CopyCount = gridDlg.NumberOfCopies;
				ctx.CopyGapFeet = gridDlg.CopyGapFeet;
				ctx.CopyRuleCodes = gridDlg.CopyRuleCodes;
				ctx.StackDirection = gridDlg.StackDirection;
			}
			else if (req.Mode == MasterProjectPlacementMode.AddToExistingScopeBox)
			{
				// The id was set by PickExistingScopeBox for this mode. A missing element cancels
				// the command.
				var scopeBox = req.Doc.GetElement(req.ExistingScopeBoxId);
				if (scopeBox is null)
				{
					TaskDialog.Show(DialogTitle, "Could not find the selected scope box.");
					return Result.Cancelled;
				}
				// Mark as a target-quadrant placeholder so downstream code paths
				// (which all expect a non-null TargetQuadrant) still run their
				// validation and empty-quadrant checks.
				ctx.TargetQuadrant = new VillageQuadrant();
			}
			else if (req.Mode == MasterProjectPlacementMode.AddChildOption)
			{
				// Child-option mode only copies the setup dialog's values and leaves
				// TargetQuadrant unset. The parent scope box was already checked in
				// PromptSetupAndParent.
				ctx.ChildCount = setupDlg.ChildCount;
				ctx.ChildGapFeet = setupDlg.ChildGapFeet;
				ctx.ChildDirection = setupDlg.ChildDirection;
				ctx.ChildRuleCodes = setupDlg.ChildRuleCodes;
			}
			return Result.Succeeded;
		}

		/// <summary>
		/// Verifies the user-selected parent scope box is a Master Project option
		/// whose option rule matches the entered child-option code. If not,
		/// shows an explanation dialog so the caller can return to setup.
		/// </summary>
		private static Result ValidateParentScopeBoxMatchesOption(Autodesk.Revit.DB.Document doc, Autodesk.Revit.DB.ElementId parentScopeBoxId, string expectedOptionCode)
		{
			// A null or invalid id is treated the same as an element that cannot be found. The
			// entered code is trimmed and compared case-insensitively with each rule on the scope
			// box's option. For example, " OptA " becomes "opta" and matches a rule of "OptA".
			Logger.LogDebug($"{nameof(MasterProjectOrchestrator)}.{nameof(ValidateParentScopeBoxMatchesOption)}");
			var scopeBoxEl = parentScopeBoxId is null || parentScopeBoxId == Autodesk.Revit.DB.ElementId.InvalidElementId ? null : doc.GetElement(parentScopeBoxId);
			if (scopeBoxEl is null)
			{
				TaskDialog.Show(DialogTitle, "Could not find the selected parent scope box.");
				return Result.Cancelled;
			}
			string expected = (expectedOptionCode ?? "").Trim();
			var (parentOptDesc, parentOptionsLookup, isMatch) = EvaluateParentOption(doc, scopeBoxEl, expected.ToLowerInvariant());
			if (isMatch)
				return Result.Succeeded;
			// Mismatches are logged at info level before the user sees the explanation dialog.
			Logger.LogInfo($"{nameof(MasterProjectOrchestrator)}.{nameof(ValidateParentScopeBoxMatchesOption)}: " + string.Format("Parent scope box mismatch — selected box option(s)='{0}', entered='{1}'", parentOptDesc, expected));
			string mismatchMsg;
			// The message depends on whether the box has no option data at all or belongs to a
			// different option.
			if (!parentOptionsLookup)
			{
				mismatchMsg = "The scope box you selected is not a Master Project option (it has no option data), " + string.Format("but you chose to add child options to '{0}'.", expected) + "\r\n\r\n" + string.Format("Close this message to return to the setup, then select the parent scope box for '{0}'.", expected);
			}
			else
			{
				mismatchMsg = string.Format("The scope box you selected is the option '{0}', ", parentOptDesc) + string.Format("but you chose to add child options to '{0}'.", expected) + "\r\n\r\n" + string.Format("Close this message to return to the setup, then select the parent scope box for '{0}'.", expected);
			}
			TaskDialog.Show(DialogTitle, mismatchMsg);
			return Result.Cancelled;
		}

		private static (string parentOptDesc, bool parentOptionsLookup, bool isMatch) EvaluateParentOption(Autodesk.Revit.DB.Document doc, Autodesk.Revit.DB.Element scopeBox, string expectedLower)
		{
			// Collects every non-blank rule, trimmed, so the description lists all of them. The
			// match flag is set if any single rule matches. The description becomes "(none)" when
			// no rule is found, and the second tuple value reports whether any rule was found.
			Logger.LogDebug($"{nameof(MasterProjectOrchestrator)}.{nameof(EvaluateParentOption)}");
			var optionParams = new System.Collections.Generic.List<string>();
			bool hasOptionData = false;
			bool isMatch = false;
			var opt = OptionTools.GetScopeBoxOptionForEdit(doc, scopeBox);
			if (opt is not null && opt.Conditions is not null)
			{
				foreach (var cond in opt.Conditions)
				{
					if (cond.Rule is null || string.IsNullOrWhiteSpace(cond.Rule))
						continue;
					string val = cond.Rule.Trim();
					optionParams.Add(val);
					hasOptionData = true;
					if (string.Equals(val.ToLowerInvariant(), expectedLower))
						isMatch = true;
				}
			}
			string parentOptDesc = hasOptionData ? string.Join(", ", optionParams) : "(none)";
			return (parentOptDesc, hasOptionData, isMatch);
		}

		/// <summary>
		/// Removes the picked boundary-loop detail/model lines once placement has
		/// succeeded so they do not clutter the moved content.
		/// </summary>
		private static void DeleteSelectedBoundaryLoop(Autodesk.Revit.DB.Document doc, List<Autodesk.Revit.DB.ElementId> selectedBoundaryIds)
		{
			// A failed delete is rolled back and logged. The placement, which has already
			// succeeded, is still reported as successful.
			Logger.LogDebug($"{nameof(MasterProjectOrchestrator)}.{nameof(DeleteSelectedBoundaryLoop)}");
			using (var cleanupTx = new Autodesk.Revit.DB.Transaction(doc, "Master Project: Remove selected boundary loop"))
			{
				cleanupTx.Start();
				try
				{
					doc.Delete(selectedBoundaryIds);
					cleanupTx.Commit();
				}
				catch (Exception _ex)
				{
					ProjectData.SetProjectError(_ex);
					Exception ex = _ex;
					cleanupTx.RollBack();
					Logger.LogWarning($"{nameof(MasterProjectOrchestrator)}.{nameof(DeleteSelectedBoundaryLoop)}: Could not delete selected boundary loop — {ex.Message}");
					ProjectData.ClearProjectError();
				}
			}
		}

		private static void ReportPlacementOutcome(MasterProjectPlacementMode placementMode, string ruleCode, MasterProjectContext ctx, bool success)
		{
			// Failure shows only the context's error message. Success reports the rule code, the
			// number of moved elements and the number of placements from the context.
			Logger.LogDebug($"{nameof(MasterProjectOrchestrator)}.{nameof(ReportPlacementOutcome)}");
			if (!success)
			{
				TaskDialog.Show(DialogTitle, string.Format("Placement failed: {0}", ctx.ErrorMessage));
				return;
			}
			string verb;
			// NewQuadrant and any other mode fall through to the default wording.
			switch (placementMode)
			{
				case MasterProjectPlacementMode.AddToExistingScopeBox:
					{
						verb = "Added to existing scope box";
						break;
					}

				case MasterProjectPlacementMode.AddChildOption:
					{
						verb = "Child option created";
						break;
					}

				default:
					{
						verb = "New quadrant placed";
						break;
					}
			}

			TaskDialog.Show(DialogTitle, string.Format("{0} successfully!", verb) + "\r\n" +
				string.Format("  Rule: {0}", ruleCode) + "\r\n" +
				string.Format("  Elements moved: {0}", ctx.MovedElementCount) + "\r\n" +
				string.Format("  Total placements: {0}", ctx.TotalPlacementsCreated));
		}

		// ===========================================================
		//  Run
		// ===========================================================

		internal MasterProjectOrchestrator(UIApplication uiapp)
		{
			// Stores the application. The UIDocument is read later, in Run.
			Logger.LogDebug($"{nameof(MasterProjectOrchestrator)}.{nameof(MasterProjectOrchestrator)}");
			_uiapp = uiapp;
		}

		internal Result Run(Autodesk.Revit.DB.Document doc)
		{
			Logger.LogDebug($"{nameof(MasterProjectOrchestrator)}.{nameof(Run)}");
			// All picks and selection changes go through this UIDocument. doc is passed in
			// separately and used for element access and transactions.
			UIDocument uidoc = _uiapp.ActiveUIDocument;
			// Step 1 — Load option selection codes from the default GarbeRen XML.
			List<string> optSelCodes = LoadOptionCodes(doc);
			// Stays InvalidElementId unless the chosen mode requires picking a scope box.
			Autodesk.Revit.DB.ElementId existingScopeBoxId = Autodesk.Revit.DB.ElementId.InvalidElementId;
			MasterProjectSetupDialog setupDlg = PromptSetupAndParent(uidoc, doc, optSelCodes, ref existingScopeBoxId);
			if (setupDlg is null)
				return Result.Cancelled;
			var ruleCode = setupDlg.SelectedRuleCode;
			var displayName = setupDlg.DisplayName;
			var placementMode = setupDlg.SelectedMode;
			// Step 2 — Resolve the project site model's two To-Planes
			Autodesk.Revit.DB.ReferencePlane xToPlane = null;
			Autodesk.Revit.DB.ReferencePlane yToPlane = null;
			Result resolvePlaneResult = ResolveToPlanes(uidoc, doc, ref xToPlane, ref yToPlane);
			if (resolvePlaneResult != Result.Succeeded)
				return resolvePlaneResult;
			// Step 3 — Capture boundary polygon
			var boundaryPoints = new List<Autodesk.Revit.DB.XYZ>();
			var boundaryLineIds = new List<Autodesk.Revit.DB.ElementId>();
			var selectedBoundaryIds = new List<Autodesk.Revit.DB.ElementId>();
			Result captureResult = CaptureBoundary(uidoc, doc, ref boundaryPoints, ref boundaryLineIds, ref selectedBoundaryIds);
			if (captureResult != Result.Succeeded)
				return captureResult;
			// Step 4 — Collect elements inside the polygon and confirm selection.
			// The user can keep the collected selection, add/remove elements,
			// or cancel.
			List<Autodesk.Revit.DB.ElementId> collectedIds = null;
			Result previewResult = CollectAndPreview(uidoc, doc, boundaryPoints, boundaryLineIds, selectedBoundaryIds, ref collectedIds);
			if (previewResult != Result.Succeeded)
				return previewResult;
			// Bundles everything gathered so far for the placement step. SetupDialog is included
			// so child-option settings can be read from it.
			var placementRequest = new MasterProjectPlacementRequest
			{
				Doc = doc,
				SetupDialog = setupDlg,
				Mode = placementMode,
				RuleCode = ruleCode,
				DisplayName = displayName,
				ExistingScopeBoxId = existingScopeBoxId,
				XToPlane = xToPlane,
				YToPlane = yToPlane,
				BoundaryPoints = boundaryPoints,
				SelectedBoundaryIds = selectedBoundaryIds,
				CollectedIds = collectedIds,
				OptSelCodes = optSelCodes
			};
			// Step 5 — Determine target mode and place.
			return DetermineTargetAndPlace(placementRequest);
		}

		// -----------------------------------------------------------------
		//  Setup + parent-scope-box prompting
		// -----------------------------------------------------------------

		/// <summary>
		/// Loops the setup dialog → validation → (optional) parent-scope-box pick
		/// until the user either confirms valid parameters or cancels.
		/// </summary>
		private MasterProjectSetupDialog PromptSetupAndParent(UIDocument uidoc, Autodesk.Revit.DB.Document doc, List<string> optSelCodes, ref Autodesk.Revit.DB.ElementId existingScopeBoxId)
		{
			// Returns null if the dialog is dismissed or the scope box pick is escaped. In
			// child-option mode, a parent box that does not match reopens the dialog with the
			// previous input restored. Other modes return right after the pick.
			Logger.LogDebug($"{nameof(MasterProjectOrchestrator)}.{nameof(PromptSetupAndParent)}");
			MasterProjectSetupDialog previousSetup = null;
			while (true)
			{
				// Recreate the dialog each iteration so RestoreFrom applies cleanly.
				var setupDlg = new MasterProjectSetupDialog(optSelCodes, doc);
				setupDlg.RestoreFrom(previousSetup);
				if (setupDlg.ShowDialog() == false)
					return null;
				var placementMode = setupDlg.SelectedMode;
				// Reset on every pass, so an id from a rejected earlier pass cannot carry over.
				existingScopeBoxId = Autodesk.Revit.DB.ElementId.InvalidElementId;
				if (PickExistingScopeBox(uidoc, placementMode, ref existingScopeBoxId) != Result.Succeeded)
					return null;
				// Only child-option mode is validated here. An existing scope box for
				// add-to-existing is accepted as picked.
				if (placementMode != MasterProjectPlacementMode.AddChildOption)
					return setupDlg;
				if (ValidateParentScopeBoxMatchesOption(doc, existingScopeBoxId, setupDlg.SelectedRuleCode) == Result.Succeeded)
					return setupDlg;
				// Logged and looped back; previousSetup retains the user's input.
				previousSetup = setupDlg;
			}
		}

		// -----------------------------------------------------------------
		//  Option selection loading
		// -----------------------------------------------------------------

		/// <summary>
		/// Loads the option selection codes from the default GarbeRen XML.
		/// Returns an empty list when none can be loaded.
		/// </summary>
		private List<string> LoadOptionCodes(Autodesk.Revit.DB.Document doc)
		{
			// Blank codes are skipped. A missing path or file yields an empty list. Any exception
			// is logged and returns whatever codes were collected before it occurred.
			Logger.LogDebug($"{nameof(MasterProjectOrchestrator)}.{nameof(LoadOptionCodes)}");
			var optSelCodes = new List<string>();
			try
			{
				string resourcePath = GarbeRenDefaults.GetGarbeRenXML(doc);
				if (!string.IsNullOrEmpty(resourcePath) && System.IO.File.Exists(resourcePath))
				{
					var optSels = GarbeRen.Common.GarbeRenXml.GetOptSels(resourcePath, true);
					// Non-null check before iterating.
					if (optSels is object)
					{
						foreach (var os in optSels)
						{
							if (!string.IsNullOrEmpty(os.Code))
								optSelCodes.Add(os.Code);
						}
					}
				}
			}
			catch (Exception _ex)
			{
				ProjectData.SetProjectError(_ex);
				Exception ex = _ex;
				Logger.LogWarning($"{nameof(MasterProjectOrchestrator)}.{nameof(LoadOptionCodes)}: Could not load option selections — {ex.Message}");
				ProjectData.ClearProjectError();
			}

			return optSelCodes;
		}

		private Result PickExistingScopeBox(UIDocument uidoc, MasterProjectPlacementMode placementMode, ref Autodesk.Revit.DB.ElementId existingScopeBoxId)
		{
			// NewQuadrant mode needs no pick and returns Succeeded with InvalidElementId. The
			// other two modes pick through a scope-box filter with a prompt suited to the mode,
			// and Escape returns Cancelled.
			Logger.LogDebug($"{nameof(MasterProjectOrchestrator)}.{nameof(PickExistingScopeBox)}");
			existingScopeBoxId = Autodesk.Revit.DB.ElementId.InvalidElementId;
			if (placementMode != MasterProjectPlacementMode.AddToExistingScopeBox && placementMode != MasterProjectPlacementMode.AddChildOption)
				return Result.Succeeded;
			try
			{
				string pickPrompt;
				if (placementMode == MasterProjectPlacementMode.AddToExistingScopeBox)
					pickPrompt = "Select the existing scope box to add geometry into";
				else
					pickPrompt = "Select the parent scope box for the child option";
				Autodesk.Revit.DB.Reference sbRef = uidoc.Selection.PickObject(ObjectType.Element, new SelScopeBoxFilter(), pickPrompt);
				existingScopeBoxId = sbRef.ElementId;
			}
			catch (Autodesk.Revit.Exceptions.OperationCanceledException _ex)
			{
				ProjectData.SetProjectError(_ex);
				Autodesk.Revit.Exceptions.OperationCanceledException ex = _ex;
				ProjectData.ClearProjectError();
				return Result.Cancelled;
			}
			return Result.Succeeded;
		}
	}
}
