/*
 * Collects the basic walls in a plan view whose bounding box in that view overlaps the vertical
 * band from the view's generating level up to topClip. Each wall that passes is wrapped in a
 * WallModel and appended to the caller's list, which is never cleared.
 */
using Autodesk.Revit.DB;
using GarbeRen.Revit.Models;
using System.Collections.Generic;
using System.Windows;

namespace GarbeRen.Revit
{
    public class ExteriorAutoDimWallCollectorStrategy : IAutoDimWallCollectorStrategy
    {
        public ExteriorAutoDimWallCollectorStrategy()
        {
        }

        public void CollectAutoDimWalls(Document doc, ViewPlan vp, double topClip, IList<WallModel> wallModels)
        {
            FilteredElementCollector colWalls = new FilteredElementCollector(doc, vp.Id).OfCategory(BuiltInCategory.OST_Walls);
            foreach (Element elTmp in colWalls)
            {
                if (elTmp is Wall)
                {
                    Wall wallTmp = (Wall)elTmp;
                    // Only basic walls pass; any other wall kind is skipped.
                    if (wallTmp.WallType.Kind != WallKind.Basic) { continue; }
                    var bounds = elTmp.get_BoundingBox(vp);
                    if (bounds == null) { continue; }
                    // The two tests keep walls that overlap the band. With the level at 10 and
                    // topClip at 20, a wall spanning 5 to 8 fails here because 8 < 10, and a wall
                    // spanning 22 to 30 fails the next test.
                    if (bounds.Max.Z < vp.GenLevel.Elevation) { continue; }
                    if (bounds.Min.Z > topClip) { continue; }
                    wallModels.Add(new WallModel((Wall)elTmp));
                }
            }
        }
    }
}
