/*
 * Lets the user confirm the exterior perimeter walls. Auto-classified walls are preselected, and
 * the user adds or removes walls in an interactive pick. Each picked wall is matched to a known
 * segment or, if it qualifies, built into a new one. The selection is cleared either way, and
 * sides are reassigned for the final list.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Autodesk.Revit.Attributes;
using Autodesk.Revit.DB;
using Autodesk.Revit.DB.Events;
using Autodesk.Revit.Exceptions;
using Autodesk.Revit.UI;
using Autodesk.Revit.UI.Events;
using Autodesk.Revit.UI.Selection;
using GarbeRen.Common;
using GarbeRen.Revit.Configuration;
using GarbeRen.Revit.Helpers;
using GarbeRen.Revit.Models;
using GarbeRen.Revit.Providers;
using GarbeRen.Revit.Services;
using Microsoft.VisualBasic.CompilerServices;

namespace GarbeRen.Revit;

public class PerimeterWallReviewer
{
	public static List<ExtWallSeg> ReviewPerimeterWalls(UIDocument uidoc, Document doc, List<ExtWallSeg> wallSegs, List<ExtWallSeg> autoClassified)
	{
		Logger.LogDebug($"{"PerimeterWallReviewer"}.{"ReviewPerimeterWalls"}");
		List<Reference> preselectedRefs = new List<Reference>();
		List<ElementId> preselectedIds = new List<ElementId>();
		foreach (ExtWallSeg item in autoClassified)
		{
			preselectedRefs.Add(new Reference(item.Wall));
			preselectedIds.Add(item.Wall.Id);
		}
		// Highlights the auto-classified walls in the view; PickObjects separately gets the same
		// walls as references so they start out picked.
		uidoc.Selection.SetElementIds(preselectedIds);
		List<ElementId> pickedIds;
		try
		{
			IList<Reference> picked = uidoc.Selection.PickObjects(ObjectType.Element, new SelWallFilter(), "Review exterior walls — click to add/remove, then press Finish", preselectedRefs);
			pickedIds = picked.Select((Reference r) => r.ElementId).ToList();
		}
		catch (Autodesk.Revit.Exceptions.OperationCanceledException ex)
		{
			ProjectData.SetProjectError(ex);
			Logger.LogWarning($"{"PerimeterWallReviewer"}.{"ReviewPerimeterWalls"}: User canceled wall selection.");
			uidoc.Selection.SetElementIds(new List<ElementId>());
			ProjectData.ClearProjectError();
			// Null means the user cancelled, so callers can tell it apart from an empty list,
			// which means the user finished with nothing picked.
			return null;
		}
		uidoc.Selection.SetElementIds(new List<ElementId>());
		List<ExtWallSeg> result = new List<ExtWallSeg>();
		foreach (ElementId item2 in pickedIds)
		{
			ExtWallSeg extWallSeg = FindOrCreateWallSeg(doc, item2, wallSegs);
			if (extWallSeg != null)
			{
				// Reused segments keep an old side unless it is cleared here, so AssignSide
				// recomputes every result.
				extWallSeg.Side = "";
				result.Add(extWallSeg);
			}
		}
		foreach (ExtWallSeg item3 in result)
		{
			ExteriorWallClassifier.AssignSide(item3);
		}
		return result;
	}

	/// <summary>
	/// Picked walls that are not walls, not straight lines or not axis-aligned yield null and are
	/// silently dropped by the caller.
	/// </summary>
	private static ExtWallSeg? FindOrCreateWallSeg(Document doc, ElementId wid, List<ExtWallSeg> wallSegs)
	{
		Logger.LogDebug($"{"PerimeterWallReviewer"}.{"FindOrCreateWallSeg"}");
		foreach (ExtWallSeg wallSeg in wallSegs)
		{
			if (wallSeg.Wall.Id == wid)
			{
				return wallSeg;
			}
		}
		Wall wall = doc.GetElement(wid) as Wall;
		if (wall == null)
		{
			return null;
		}
		LocationCurve locationCurve = wall.Location as LocationCurve;
		if (locationCurve == null || !(locationCurve.Curve is Line))
		{
			return null;
		}
		XYZ endPoint = locationCurve.Curve.GetEndPoint(0);
		XYZ endPoint2 = locationCurve.Curve.GetEndPoint(1);
		// With endpoints (0,0) and (10,0.005), the Y difference of 0.005 is under 0.01, so the
		// wall counts as horizontal; (0,0) to (10,5) passes neither test and returns null.
		bool isHorizontal = Math.Abs(endPoint.Y - endPoint2.Y) < 0.01;
		bool isVertical = Math.Abs(endPoint.X - endPoint2.X) < 0.01;
		if (!(isHorizontal || isVertical))
		{
			return null;
		}
		ExtWallSeg extWallSeg = new ExtWallSeg(wall, endPoint, endPoint2, isHorizontal, isVertical);
		CoreFaceComputer.ComputeExteriorCoreFaceLine(extWallSeg);
		// Appending to the caller's list lets later lookups reuse this segment.
		wallSegs.Add(extWallSeg);
		return extWallSeg;
	}
}
