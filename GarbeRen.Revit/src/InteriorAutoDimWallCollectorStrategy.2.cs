/*
 * Collects the basic walls shown in a plan view that reach into the height band between the view's
 * level and topClip, adding a WallModel for each to a list the caller owns.
 */
using System.Collections.Generic;
using GarbeRen.Revit.Models;
using Autodesk.Revit.DB;

namespace GarbeRen.Revit
{
    public class InteriorAutoDimWallCollectorStrategy : IAutoDimWallCollectorStrategy
    {
        public void CollectAutoDimWalls(Document doc, ViewPlan vp, double topClip, IList<WallModel> wallModels)
        {
            FilteredElementCollector filteredElementCollector = new(doc, vp.Id)
            .OfCategory(BuiltInCategory.OST_Walls);

            foreach (var item in filteredElementCollector)
            {
                // A wall is skipped when it has no bounding box in the view, ends at or below the
                // level elevation, or starts at or above topClip.
                if (item is Autodesk.Revit.DB.Wall wall && wall.WallType.Kind == WallKind.Basic &&
                item.get_BoundingBox(vp) is { } boundingBox && boundingBox.Max.Z > vp.GenLevel.Elevation /*Level Z*/ && boundingBox.Min.Z < topClip)
                {
                    lock (wallModels) // Ensure thread safety when modifying the list
                    {
                        wallModels.Add(new WallModel(wall));
                    }
                }
            }
        }
    }
}
