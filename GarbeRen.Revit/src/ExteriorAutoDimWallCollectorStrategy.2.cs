using Autodesk.Revit.DB;
using GarbeRen.Revit.Models;
using System.Collections.Generic;

namespace GarbeRen.Revit
{
    /// <summary>
    /// Collector strategy for exterior dimensioning: collects basic walls in the view that fall within the level range.
    /// </summary>
    public class ExteriorAutoDimWallCollectorStrategy : IAutoDimWallCollectorStrategy
    {
        /// <summary>
        /// Collects basic walls from the view plan.
        /// </summary>
        /// <param name="doc">The Revit document.</param>
        /// <param name="vp">The view plan.</param>
        /// <param name="topClip">The top clip elevation; walls starting above it are skipped.</param>
        /// <param name="wallModels">The list to populate with wall models.</param>
        public void CollectAutoDimWalls(Document doc, ViewPlan vp, double topClip, IList<WallModel> wallModels)
        {
            // Only walls visible in this plan view are considered, since the collector is scoped
            // to the view's id.
            foreach (Element e in new FilteredElementCollector(doc, vp.Id).OfCategory(BuiltInCategory.OST_Walls))
            {
                if (e is Wall wall)
                {
                    // Curtain and stacked walls are skipped; only basic walls are kept.
                    if (wall.WallType.Kind != WallKind.Basic) continue;
                    BoundingBoxXYZ bb = e.get_BoundingBox(vp);
                    // A wall is kept when its view bounding box overlaps the range from the view's
                    // level elevation up to the top clip; walls with no box in this view are
                    // dropped.
                    if (bb is object && bb.Max.Z >= vp.GenLevel.Elevation && bb.Min.Z <= topClip) wallModels.Add(new WallModel(wall));
                }
            }
        }
    }
}
