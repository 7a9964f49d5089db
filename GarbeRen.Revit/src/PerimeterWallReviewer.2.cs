/*
 * Lets the user review an automatically proposed set of exterior walls by preselecting them in a
 * wall-filtered multi-pick, then turns the final pick into wall segments. Picked walls already in
 * the known segment list are reused. Other picked walls are built on demand only if they are
 * straight and parallel to the X or Y axis, and are appended to that list. Each returned segment
 * has its side cleared and reassigned by the classifier, and cancelling the pick returns null.
 */
using Autodesk.Revit.DB;
using Autodesk.Revit.Exceptions;
using Autodesk.Revit.UI;
using Autodesk.Revit.UI.Selection;
using GarbeRen.Revit.Models;
using System;
using System.Collections.Generic;
using System.Linq;

namespace GarbeRen.Revit
{
    public class PerimeterWallReviewer
    {
        public static List<ExtWallSeg> ReviewPerimeterWalls(
            UIDocument uidoc, Document doc,
            List<ExtWallSeg> wallSegs,
            List<ExtWallSeg> autoClassified)
        {
            Logger.LogDebug($"{nameof(PerimeterWallReviewer)}.{nameof(ReviewPerimeterWalls)}", null);

            List<Reference> preselectRefs = new List<Reference>();
            List<ElementId> preselectIds  = new List<ElementId>();
            foreach (ExtWallSeg seg in autoClassified)
            {
                preselectRefs.Add(new Reference(seg.Wall));
                preselectIds.Add(seg.Wall.Id);
            }
            // Highlights the proposed walls before picking; the selection is emptied again on both
            // the cancel and finish paths.
            uidoc.Selection.SetElementIds(preselectIds);

            List<ElementId> selIds;
            try
            {
                IList<Reference> pickedRefs = uidoc.Selection.PickObjects(
                    ObjectType.Element,
                    new SelWallFilter(),
                    "Review exterior walls — click to add/remove, then press Finish",
                    preselectRefs);
                selIds = pickedRefs.Select(r => r.ElementId).ToList();
            }
            catch (Autodesk.Revit.Exceptions.OperationCanceledException)
            {
                Logger.LogWarning($"{nameof(PerimeterWallReviewer)}.{nameof(ReviewPerimeterWalls)}: User canceled wall selection.");
                uidoc.Selection.SetElementIds(new List<ElementId>());
                return null;
            }

            uidoc.Selection.SetElementIds(new List<ElementId>());
            List<ExtWallSeg> revised = new List<ExtWallSeg>();
            foreach (ElementId wid in selIds)
            {
                ExtWallSeg seg = FindOrCreateWallSeg(doc, wid, wallSegs);
                if (seg != null)
                {
                    // Clearing Side means every returned segment, reused or new, reaches
                    // AssignSide without an earlier side.
                    seg.Side = "";
                    revised.Add(seg);
                }
            }
            foreach (ExtWallSeg seg in revised)
                ExteriorWallClassifier.AssignSide(seg);
            return revised;
        }

        private static ExtWallSeg FindOrCreateWallSeg(Document doc, ElementId wid, List<ExtWallSeg> wallSegs)
        {
            Logger.LogDebug($"{nameof(PerimeterWallReviewer)}.{nameof(FindOrCreateWallSeg)}", null);

            // Linear search by element id; a match is returned as is, without the line and axis
            // checks below.
            foreach (ExtWallSeg seg in wallSegs)
                if (seg.Wall.Id == wid) return seg;

            Wall wall = doc.GetElement(wid) as Wall;
            if (wall == null) return null;

            LocationCurve locCurve = wall.Location as LocationCurve;
            if (locCurve == null || !(locCurve.Curve is Line)) return null;

            XYZ ep0 = locCurve.Curve.GetEndPoint(0), ep1 = locCurve.Curve.GetEndPoint(1);
            // Tolerance is 0.01 internal units (feet). For example, endpoints (0,0) and (10,0.005)
            // differ by 0.005 in Y, so the wall counts as horizontal. A diagonal wall fails both
            // tests and is left out of the result even though it was picked.
            bool isHoriz = Math.Abs(ep0.Y - ep1.Y) < 0.01, isVert = Math.Abs(ep0.X - ep1.X) < 0.01;
            if (!isHoriz && !isVert) return null;

            ExtWallSeg newSeg = new ExtWallSeg(wall, ep0, ep1, isHoriz, isVert);
            CoreFaceComputer.ComputeExteriorCoreFaceLine(newSeg);
            // Appending changes the caller's list, so a later lookup for the same wall reuses this
            // segment.
            wallSegs.Add(newSeg);
            return newSeg;
        }
    }
}
