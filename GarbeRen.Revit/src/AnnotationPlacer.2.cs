/*
 * Places annotation family instances in a Revit view at precomputed merged dimension points and
 * reports the result to a caller-supplied StringBuilder. PlaceAnnotations opens one transaction,
 * deletes the given old markers, activates the family symbols and passes the points to
 * PlaceMergedPoints. PlaceMergedPoints picks the wall or opening symbol for each point, creates an
 * instance and calls SetOrientationParams to set its direction flags. The tallies come back in a
 * PlacementCounts object and are reported after the commit.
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
        /// <summary>
        /// Skipped counts points whose chosen symbol is null. In practice these are opening points,
        /// because PlaceAnnotations returns early when wallSymbol is null.
        /// </summary>
        private class PlacementCounts
        {
            public int Walls { get; set; }
            public int Openings { get; set; }
            public int Skipped { get; set; }
        }

        public AnnotationPlacer()
        {
       
        }

        /// <summary>
        /// A null wallSymbol stops everything: nothing is deleted or placed and sb is left
        /// untouched. openingSymbol and existingToRemove may be null.
        /// </summary>
        public static void PlaceAnnotations(Document doc, View view,
                                            List<MergedDimPoint> mergedPoints,
                                            FamilySymbol wallSymbol, FamilySymbol openingSymbol,
                                            List<ElementId> existingToRemove,
                                            StringBuilder sb)
        {
            Logger.LogDebug($"{nameof(AnnotationPlacer)}.{nameof(PlaceAnnotations)}");
            
            if (wallSymbol is null)
            {
                Logger.LogWarning($"{nameof(AnnotationPlacer)}.{nameof(PlaceAnnotations)}: wallSymbol is Nothing; cannot place annotations.");
                return;
            }

            using (Transaction tx = new(doc, "Auto Place Ext AutoDim Annotations"))
            {
                tx.Start();

                int removedCount = 0;
                // Old markers are deleted in the same transaction as the new placements, so both
                // are committed together.
                if (existingToRemove is not null && existingToRemove.Count > 0)
                {
                    doc.Delete(existingToRemove);
                    removedCount = existingToRemove.Count;
                }

                // Revit needs a symbol to be active before instances of it can be created, so
                // activation comes before PlaceMergedPoints.
                if (!wallSymbol.IsActive) wallSymbol.Activate();
                if (openingSymbol is not null && !openingSymbol.IsActive) openingSymbol.Activate();

                var counts = PlaceMergedPoints(doc, view, mergedPoints, wallSymbol, openingSymbol);

                tx.Commit();

                Logger.LogInfo($"{nameof(AnnotationPlacer)}.{nameof(PlaceAnnotations)}: removed {removedCount} existing marker(s), placed {counts.Walls} wall + {counts.Openings} opening annotation(s)");

                sb.AppendLine();
                if (removedCount > 0) sb.AppendLine("Removed " + removedCount + " existing marker(s) before placing");
                sb.AppendLine("Placed " + counts.Walls + " wall annotations");
                sb.AppendLine("Placed " + counts.Openings + " opening annotations");
                if (counts.Skipped > 0) sb.AppendLine("Opening type not found: " + counts.Skipped + " opening annotation(s) skipped");
            }
        }

        private static PlacementCounts PlaceMergedPoints(Document doc, View view,
                                                         List<MergedDimPoint> mergedPoints,
                                                         FamilySymbol wallSymbol, FamilySymbol openingSymbol)
        {
            Logger.LogDebug($"{nameof(AnnotationPlacer)}.{nameof(PlaceMergedPoints)}");
            
            var counts = new PlacementCounts();

            foreach (var mp in mergedPoints)
            {
                var symbol = mp.IsWall ? wallSymbol : openingSymbol;
                // A point with no usable symbol gets no instance. For example, three opening
                // points with openingSymbol null give Skipped = 3.
                if (symbol is null) { counts.Skipped++; continue; }

                // The overload that takes a view creates the instance in that view only. An
                // instance that comes back null is counted in neither Walls nor Openings.
                var fi = doc.Create.NewFamilyInstance(mp.Point, symbol, view);
                if (fi is not null)
                {
                    SetOrientationParams(fi, mp.Orientations);
                    if (mp.IsWall) counts.Walls++;
                    else counts.Openings++;
                }
            }

            return counts;
        }

        /// <summary>
        /// Each of the four parameters is set to 1 if its exact, case-sensitive name is in
        /// orientations, and to 0 otherwise. For example, ["Front", "Left"] gives Front=1, Back=0,
        /// Left=1, Right=0. Parameters the family lacks are skipped.
        /// </summary>
        private static void SetOrientationParams(FamilyInstance fi, List<string> orientations)
        {
            Logger.LogDebug($"{nameof(AnnotationPlacer)}.{nameof(SetOrientationParams)}");
            
            Parameter frontP = fi.LookupParameter("Front");
            Parameter backP = fi.LookupParameter("Back");
            Parameter leftP = fi.LookupParameter("Left");
            Parameter rightP = fi.LookupParameter("Right");

            if (frontP is not null) frontP.Set(orientations.Contains("Front") ? 1 : 0);
            if (backP is not null) backP.Set(orientations.Contains("Back") ? 1 : 0);
            if (leftP is not null) leftP.Set(orientations.Contains("Left") ? 1 : 0);
            if (rightP is not null) rightP.Set(orientations.Contains("Right") ? 1 : 0);
        }
    }
}
