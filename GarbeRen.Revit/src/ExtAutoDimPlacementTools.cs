/*
 * Runs the interactive command that places AutoDim markers for exterior dimensioning in the active
 * view. The steps run in a fixed order: find the marker symbols, ask whether to replace existing
 * markers, and collect axis-aligned wall segments. It then computes their core face lines,
 * classifies exterior walls and lets the user review that set. Finally it gathers corner,
 * T-connection and opening points, merges them and places annotations. Each Try step returns null
 * to abort the whole command. A shared StringBuilder accumulates counts that appear in the final
 * dialog, or in an abort dialog.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;
using GarbeRen.Revit.Models;

namespace GarbeRen.Revit
{
    public static class ExtAutoDimPlacementTools
    {
        internal const double TOLERANCE = 0.5;

        public static void PlaceExtAutoDims(UIDocument uidoc)
        {
            Logger.LogDebug($"{nameof(ExtAutoDimPlacementTools)}.{nameof(PlaceExtAutoDims)}");
            Document doc = uidoc.Document;
            View view = doc.ActiveView;
            StringBuilder sb = new StringBuilder();

            AutoDimSymbols symbols = TryFindAutoDimSymbols(doc);
            if (symbols == null)
                return;

            // An empty list means there are no markers to replace; null means the user declined.
            List<ElementId> existingMarkerIdsToDelete = TryPromptReplaceExistingMarkers(doc, view);
            if (existingMarkerIdsToDelete == null)
                return;

            List<ExtWallSeg> wallSegs = TryCollectAxisAlignedWalls(doc, view, sb);
            if (wallSegs == null)
                return;

            // Fills each segment in place before classification; the full list, not just exterior
            // walls, is later passed to T-connection collection.
            ComputeCoreFaceLines(wallSegs, sb);

            List<ExtWallSeg> autoClassified = ExteriorWallClassifier.ClassifyExteriorWalls(wallSegs);
            sb.AppendLine($"Exterior walls: {autoClassified.Count} of {wallSegs.Count}");

            // The reviewer receives both all segments and the automatic selection.
            List<ExtWallSeg> perimeterWalls = TryReviewPerimeterWalls(uidoc, doc, wallSegs, autoClassified, sb);
            if (perimeterWalls == null)
                return;

            List<DimPoint> rawDimPoints = CollectDimPoints(doc, view, wallSegs, perimeterWalls, sb);
            // Points from the three sources are merged before placement, and the report records
            // both the raw and the merged counts.
            List<MergedDimPoint> mergedPoints = DimPointMerger.MergeDimPoints(rawDimPoints);
            sb.AppendLine("Merged dim points: " + mergedPoints.Count);

            // The old marker IDs travel to the placer; nothing has been deleted before this call.
            AnnotationPlacer.PlaceAnnotations(doc, view, mergedPoints, symbols.Wall, symbols.Opening, existingMarkerIdsToDelete, sb);
            TaskDialog.Show("Auto Place Ext AutoDims", sb.ToString());
        }

        private static AutoDimSymbols TryFindAutoDimSymbols(Document doc)
        {
            Logger.LogDebug($"{nameof(ExtAutoDimPlacementTools)}.{nameof(TryFindAutoDimSymbols)}");
            AutoDimSymbols symbols = AutoDimSymbolLookup.FindAutoDimSymbols(doc);
            // Only the Wall symbol is required; a missing Opening symbol is passed on to placement
            // as null.
            if (symbols.Wall == null)
            {
                TaskDialog.Show("Auto Place", "AutoDim(GarbeRen) 'Wall' type not found. Load the family first.");
                return null;
            }
            return symbols;
        }

        private static List<ElementId> TryPromptReplaceExistingMarkers(Document doc, View view)
        {
            Logger.LogDebug($"{nameof(ExtAutoDimPlacementTools)}.{nameof(TryPromptReplaceExistingMarkers)}");
            List<FamilyInstance> existing = AutoDimTools.GetExtAutoDimInstances(doc, view);
            if (existing.Count == 0)
                return new List<ElementId>();

            TaskDialogResult choice = TaskDialog.Show("Auto Place Ext AutoDims",
                $"This view already has {existing.Count} AutoDim(GarbeRen) marker(s)." +
                "\r\n\r\nReplace them with a fresh set? The existing markers — and any exterior dimensions that reference them — will be removed.",
                TaskDialogCommonButtons.Yes | TaskDialogCommonButtons.No);
            if (choice != TaskDialogResult.Yes)
            {
                Logger.LogInfo($"{nameof(ExtAutoDimPlacementTools)}.{nameof(TryPromptReplaceExistingMarkers)}: user declined to replace {existing.Count} existing marker(s); command abandoned");
                return null;
            }

            // Only IDs are returned; no marker is removed here.
            return existing.Select(fi => fi.Id).ToList();
        }

        private static List<ExtWallSeg> TryCollectAxisAlignedWalls(Document doc, View view, StringBuilder sb)
        {
            Logger.LogDebug($"{nameof(ExtAutoDimPlacementTools)}.{nameof(TryCollectAxisAlignedWalls)}");
            List<GarbeRen.Revit.Models.ExtWallSeg> wallSegs =
                WallSegmentCollector.CollectWallSegments(doc, view);
            sb.AppendLine("Axis-aligned walls: " + wallSegs.Count);

            // Fewer than two segments ends the command, showing the report collected so far.
            if (wallSegs.Count < 2)
            {
                TaskDialog.Show("Auto Place", "Not enough walls.\r\n" + sb.ToString());
                return null;
            }
            return wallSegs;
        }

        private static void ComputeCoreFaceLines(List<ExtWallSeg> wallSegs, StringBuilder sb)
        {
            Logger.LogDebug($"{nameof(ExtAutoDimPlacementTools)}.{nameof(ComputeCoreFaceLines)}");
            foreach (var ws in wallSegs)
            {
                GarbeRen.Revit.CoreFaceComputer.ComputeExteriorCoreFaceLine(ws);
            }
            sb.AppendLine($"Computed core face lines");
        }

        private static List<ExtWallSeg> TryReviewPerimeterWalls(UIDocument uidoc, Document doc, List<ExtWallSeg> wallSegs, List<ExtWallSeg> autoClassified, StringBuilder sb)
        {
            Logger.LogDebug($"{nameof(ExtAutoDimPlacementTools)}.{nameof(TryReviewPerimeterWalls)}");
            List<ExtWallSeg> perimeterWalls =
                PerimeterWallReviewer.ReviewPerimeterWalls(uidoc, doc, wallSegs, autoClassified);
            // A null result from the reviewer ends the command without any dialog.
            if (perimeterWalls == null)
                return null;

            // At least two walls must remain after review.
            if (perimeterWalls.Count < 2)
            {
                TaskDialog.Show("Auto Place", "Not enough walls selected.");
                return null;
            }

            sb.AppendLine("Final exterior walls after user review: " + perimeterWalls.Count);
            return perimeterWalls;
        }

        private static List<DimPoint> CollectDimPoints(Document doc, View view, List<ExtWallSeg> wallSegs, List<ExtWallSeg> perimeterWalls, StringBuilder sb)
        {
            Logger.LogDebug($"{nameof(ExtAutoDimPlacementTools)}.{nameof(CollectDimPoints)}");
            List<DimPoint> rawDimPoints = new List<DimPoint>();
            // Corner points come from perimeter walls only, and T-connections compare all segments
            // against the perimeter set. Opening points also need the document and view.
            rawDimPoints.AddRange(DimPointCollector.CollectCornerPoints(perimeterWalls));
            rawDimPoints.AddRange(DimPointCollector.CollectTConnectionPoints(wallSegs, perimeterWalls));
            rawDimPoints.AddRange(DimPointCollector.CollectOpeningPoints(doc, view, perimeterWalls));
            sb.AppendLine("Raw dim points: " + rawDimPoints.Count);

            return rawDimPoints;
        }
    }
}
