/*
 * Places annotation family instances in a view at merged dimension points and reports what was
 * done. PlaceAnnotations opens a single transaction. In it, it deletes the ids it was given,
 * activates the symbols and hands the points to PlaceMergedPoints. That method creates one
 * instance per point and sets its orientation flags through SetOrientationParams. The totals come
 * back in a PlacementCounts object, and after the commit they are logged and appended to the
 * caller's StringBuilder.
 */
using Autodesk.Revit.DB;
using GarbeRen.Revit.Models;
using System;
using System.Collections.Generic;
using System.Text;

namespace GarbeRen.Revit
{
    public class AnnotationPlacer
    {
        public AnnotationPlacer()
        {

        }

        /// <summary>
        /// Removes existing Auto Dim markers (if any) and places one annotation per merged dimension point,
        /// choosing the wall- or opening-marker family depending on whether the point belongs to a wall.
        /// </summary>
        public static void PlaceAnnotations(Document doc, View view, List<MergedDimPoint> mergedPoints,
            FamilySymbol wallSymbol, FamilySymbol openingSymbol,
            List<ElementId> existingToRemove, StringBuilder sb)
        {
            Logger.LogDebug($"{nameof(AnnotationPlacer)}.{nameof(PlaceAnnotations)}");

            // The wall symbol is required but the opening symbol is optional. Returning here
            // happens before the transaction starts, so nothing is deleted and nothing is written
            // to sb.
            if (wallSymbol == null)
            {
                Logger.LogWarning($"{nameof(AnnotationPlacer)}.{nameof(PlaceAnnotations)}: wallSymbol is Nothing; cannot place annotations.");
                return;
            }

            using (Transaction t = new Transaction(doc, "Auto Place Ext AutoDim Annotations"))
            {
                t.Start();

                // Delete any existing Auto Dim families from the view
                int deletedCount = 0;
                // Deletion and placement share the transaction and commit together. deletedCount
                // is the length of the list passed in, not the set of ids that doc.Delete returns.
                if (existingToRemove != null && existingToRemove.Count > 0)
                {
                    doc.Delete(existingToRemove);
                    deletedCount = existingToRemove.Count;
                }

                // Activate family symbols if needed
                if (!wallSymbol.IsActive)
                    wallSymbol.Activate();
                if (openingSymbol != null && !openingSymbol.IsActive)
                    openingSymbol.Activate();

                var counts = PlaceMergedPoints(doc, view, mergedPoints, wallSymbol, openingSymbol);

                t.Commit();

                Logger.LogInfo($"{nameof(AnnotationPlacer)}.{nameof(PlaceAnnotations)}: removed {deletedCount} existing marker(s), placed {counts.Walls} wall + {counts.Openings} opening annotation(s)");

                // The blank line keeps this report apart from whatever the caller already
                // appended.
                sb.AppendLine();
                if (deletedCount > 0)
                    sb.AppendLine("Removed " + deletedCount + " existing marker(s) before placing");
                sb.AppendLine("Placed " + counts.Walls + " wall annotations");
                sb.AppendLine("Placed " + counts.Openings + " opening annotations");
                // By this point wallSymbol is non-null, so every skipped point is an opening point
                // that had no opening symbol.
                if (counts.Skipped > 0)
                    sb.AppendLine("Opening type not found: " + counts.Skipped + " opening annotation(s) skipped");
            }
        }

        /// <summary>
        /// Must run inside an open transaction. Example: 3 wall points and 2 opening points with
        /// openingSymbol null give Walls 3, Openings 0 and Skipped 2.
        /// </summary>
        private static PlacementCounts PlaceMergedPoints(Document doc, View view, List<MergedDimPoint> mergedPoints,
            FamilySymbol wallSymbol, FamilySymbol openingSymbol)
        {
            Logger.LogDebug($"{nameof(AnnotationPlacer)}.{nameof(PlaceMergedPoints)}");

            var counts = new PlacementCounts();

            foreach (MergedDimPoint mp in mergedPoints)
            {
                FamilySymbol symbol = mp.IsWall ? wallSymbol : openingSymbol;
                if (symbol == null)
                {
                    counts.Skipped++;
                    continue;
                }

                FamilyInstance fi = doc.Create.NewFamilyInstance(mp.Point, symbol, view);
                // If no instance comes back, the point is neither counted nor skipped.
                if (fi != null)
                {
                    SetOrientationParams(fi, mp.Orientations);
                    if (mp.IsWall)
                        counts.Walls++;
                    else
                        counts.Openings++;
                }
            }

            return counts;
        }

        /// <summary>
        /// Sets the Front/Back/Left/Right boolean instance parameters on the placed family instance.
        /// </summary>
        private static void SetOrientationParams(FamilyInstance fi, List<string> orientations)
        {
            Logger.LogDebug($"{nameof(AnnotationPlacer)}.{nameof(SetOrientationParams)}");

            // A parameter the family lacks is left alone. Each one found gets 1 or 0, so an
            // orientation missing from the list clears a flag that may already be set. Matching is
            // exact and case-sensitive.
            Parameter pFront = fi.LookupParameter("Front");
            Parameter pBack = fi.LookupParameter("Back");
            Parameter pLeft = fi.LookupParameter("Left");
            Parameter pRight = fi.LookupParameter("Right");

            if (pFront != null) pFront.Set(orientations.Contains("Front") ? 1 : 0);
            if (pBack != null) pBack.Set(orientations.Contains("Back") ? 1 : 0);
            if (pLeft != null) pLeft.Set(orientations.Contains("Left") ? 1 : 0);
            if (pRight != null) pRight.Set(orientations.Contains("Right") ? 1 : 0);
        }

        /// <summary>
        /// Carries the three per-run totals from PlaceMergedPoints back to PlaceAnnotations.
        /// </summary>
        private class PlacementCounts
        {
            public int Walls { get; set; }
            public int Openings { get; set; }
            public int Skipped { get; set; }
        }
    }
}
