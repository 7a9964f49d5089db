/*
 * Places AutoDim marker annotations for the exterior walls of the active view in three stages:
 * validation, classification, and collection of dimension points. Each Try helper shows a dialog
 * or is declined and then returns null, which makes PlaceExtAutoDims stop at once, before any
 * annotation is placed. A shared StringBuilder gathers counts from each stage and is shown in a
 * final dialog. Existing markers are not removed here; their ids are handed to AnnotationPlacer
 * together with the merged points.
 */
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;
using GarbeRen.Common.Models;
using GarbeRen.Revit.Models;
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;
using Newtonsoft.Json;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;

namespace GarbeRen.Revit
{
    [StandardModule]
    public sealed class ExtAutoDimPlacementTools
    {
        internal const double TOLERANCE = 0.5;

        /// <summary>
        /// Main entry point for placing AutoDim markers on exterior walls.
        /// </summary>
        public static void PlaceExtAutoDims(Autodesk.Revit.UI.UIDocument uidoc)
        {
            const string METHOD = "PlaceExtAutoDims";
            Logger.LogDebug($"{typeof(ExtAutoDimPlacementTools).Name}.{METHOD}");


            // === STEP 1: Validation section ===
            var doc = uidoc.Document;
            var view = doc.ActiveView;
            var sb = new StringBuilder();

            // Only the Wall symbol is required; the Opening symbol is passed on as found.
            AutoDimSymbols autoDimSyms = TryFindAutoDimSymbols(doc);
            if (autoDimSyms == null) return;

            // An empty list means there are no markers to replace. Null means the user declined,
            // and the command ends.
            List<ElementId> elementsToDelete = TryPromptReplaceExistingMarkers(doc, view);
            if (elementsToDelete == null) return;

            // Needs at least two axis-aligned walls; otherwise the dialog shows the summary so
            // far.
            List<ExtWallSeg> wallSegs = TryCollectAxisAlignedWalls(doc, view, sb);
            if (wallSegs == null) return;

            // === STEP 2: Classification section ===
            ComputeCoreFaceLines(wallSegs, sb);

            // Core face lines are computed for every segment first, not only the exterior ones.
            // CollectTConnectionPoints later receives the full wallSegs list.
            List<ExtWallSeg> autoClassified = ExteriorWallClassifier.ClassifyExteriorWalls(wallSegs);
            sb.AppendLine($"Exterior walls: {autoClassified.Count} of {wallSegs.Count}");

            // The user's reviewed selection replaces the automatic classification for all later
            // steps. It starts from autoClassified but may differ from it.
            List<ExtWallSeg> perimeterWalls = TryReviewPerimeterWalls(uidoc, doc, wallSegs, autoClassified, sb);
            if (perimeterWalls == null) return;

            // === STEP 3: Data collection section ===
            List<DimPoint> rawPoints = CollectDimPoints(doc, view, wallSegs, perimeterWalls, sb);

            // Raw points from corners, T-connections and openings are merged before placement, and
            // the merged count is added to the summary.
            List<MergedDimPoint> merged = DimPointMerger.MergeDimPoints(rawPoints);
            sb.AppendLine($"Merged dim points: {merged.Count}");

            // Deleting the old markers is left to the placer, so nothing is removed if an earlier
            // step stops the command.
            AnnotationPlacer.PlaceAnnotations(
                doc, view, merged,
                autoDimSyms.Wall, autoDimSyms.Opening,
                elementsToDelete, sb);

            TaskDialog.Show("Auto Place Ext AutoDims", sb.ToString());
        }

        // ------------------------------------------------------------------
        // STEP 1 helpers: Validation
        // ------------------------------------------------------------------

        private static AutoDimSymbols TryFindAutoDimSymbols(Document doc)
        {
            const string METHOD = "TryFindAutoDimSymbols";
            Logger.LogDebug($"{typeof(ExtAutoDimPlacementTools).Name}.{METHOD}");

            var syms = AutoDimSymbolLookup.FindAutoDimSymbols(doc);
            // A missing Wall symbol stops the command with a prompt to load the family.
            if (syms.Wall == null)
            {
                TaskDialog.Show("Auto Place",
                    "AutoDim(GarbeRen) 'Wall' type not found. Load the family first.");
                return null;
            }

            return syms;
        }

        private static List<ElementId> TryPromptReplaceExistingMarkers(Document doc, View view)
        {
            const string METHOD = "TryPromptReplaceExistingMarkers";
            Logger.LogDebug($"{typeof(ExtAutoDimPlacementTools).Name}.{METHOD}");

            var existingMarkers = AutoDimTools.GetExtAutoDimInstances(doc, view);
            // No markers in the view means nothing to replace, so no prompt is shown.
            if (existingMarkers.Count == 0)
                return new List<ElementId>();

            var overwrite = TaskDialog.Show("Auto Place Ext AutoDims",
                $"This view already has {existingMarkers.Count} AutoDim(GarbeRen) marker(s)."
                + "\r\n\r\nReplace them with a fresh set? The existing markers — and any exterior"
                + " dimensions that reference them — will be removed.",
                TaskDialogCommonButtons.Yes | TaskDialogCommonButtons.No);

            // Any answer other than Yes, including closing the dialog, abandons the command.
            if (overwrite != TaskDialogResult.Yes)
            {
                Logger.LogInfo($"{typeof(ExtAutoDimPlacementTools).Name}.{METHOD}: user declined to replace {existingMarkers.Count} existing marker(s); command abandoned");
                return null;
            }

            // Only the ids are returned; the markers stay in the document until AnnotationPlacer
            // handles them.
            return existingMarkers.Select(fi => fi.Id).ToList();
        }

        private static List<ExtWallSeg> TryCollectAxisAlignedWalls(Document doc, View view, StringBuilder sb)
        {
            const string METHOD = "TryCollectAxisAlignedWalls";
            Logger.LogDebug($"{typeof(ExtAutoDimPlacementTools).Name}.{METHOD}");

            var wallSegs = WallSegmentCollector.CollectWallSegments(doc, view);
            sb.AppendLine($"Axis-aligned walls: {wallSegs.Count}");
            // Fewer than two segments ends the command. The dialog includes the wall count just
            // added to sb.
            if (wallSegs.Count < 2)
            {
                TaskDialog.Show("Auto Place", $"Not enough walls.\r\n{sb}");
                return null;
            }

            return wallSegs;
        }

        // ------------------------------------------------------------------
        // STEP 2 helpers: Classification
        // ------------------------------------------------------------------

        private static void ComputeCoreFaceLines(List<ExtWallSeg> wallSegs, StringBuilder sb)
        {
            const string METHOD = "ComputeCoreFaceLines";
            Logger.LogDebug($"{typeof(ExtAutoDimPlacementTools).Name}.{METHOD}");

            // Each segment is updated in place, so later stages read the core face line from the
            // same objects.
            foreach (var ws in wallSegs)
                CoreFaceComputer.ComputeExteriorCoreFaceLine(ws);
            sb.AppendLine("Computed core face lines");
        }

        private static List<ExtWallSeg> TryReviewPerimeterWalls(Autodesk.Revit.UI.UIDocument uidoc, Document doc, List<ExtWallSeg> wallSegs, List<ExtWallSeg> autoClassified, StringBuilder sb)
        {
            const string METHOD = "TryReviewPerimeterWalls";
            Logger.LogDebug($"{typeof(ExtAutoDimPlacementTools).Name}.{METHOD}");

            List<ExtWallSeg> reviewed = PerimeterWallReviewer.ReviewPerimeterWalls(uidoc, doc, wallSegs, autoClassified);
            // Null from the reviewer means the user cancelled, and it is passed on without another
            // dialog.
            if (reviewed == null)
                return null; // user cancelled mid-review

            // Fewer than two reviewed walls also ends the command, after a dialog.
            if (reviewed.Count < 2)
            {
                TaskDialog.Show("Auto Place", "Not enough walls selected.");
                return null;
            }

            sb.AppendLine($"Final exterior walls after user review: {reviewed.Count}");
            return reviewed;
        }

        // ------------------------------------------------------------------
        // STEP 3 helpers: Data collection
        // ------------------------------------------------------------------

        private static List<DimPoint> CollectDimPoints(Document doc, View view, List<ExtWallSeg> wallSegs, List<ExtWallSeg> perimeterWalls, StringBuilder sb)
        {
            const string METHOD = "CollectDimPoints";
            Logger.LogDebug($"{typeof(ExtAutoDimPlacementTools).Name}.{METHOD}");

            // Corner points come only from perimeter walls. T-connection points check all segments
            // against the perimeter walls, and opening points are read from the document for the
            // perimeter walls.
            var rawPoints = new List<DimPoint>();
            rawPoints.AddRange(DimPointCollector.CollectCornerPoints(perimeterWalls));
            rawPoints.AddRange(DimPointCollector.CollectTConnectionPoints(wallSegs, perimeterWalls));
            rawPoints.AddRange(DimPointCollector.CollectOpeningPoints(doc, view, perimeterWalls));
            sb.AppendLine($"Raw dim points: {rawPoints.Count}");
            return rawPoints;
        }
    }
}
