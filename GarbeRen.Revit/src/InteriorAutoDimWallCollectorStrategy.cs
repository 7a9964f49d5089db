/*
 * Collects the basic walls shown in a plan view whose extents reach into the height band between
 * the view's generating level and a given top clip, and wraps each one in a WallModel appended to
 * the caller's list.
 */
using Autodesk.Revit.DB;
using GarbeRen.Revit.Models;
using System.Collections.Generic;
namespace GarbeRen.Revit
{
    public class InteriorAutoDimWallCollectorStrategy : IAutoDimWallCollectorStrategy
    {
        public InteriorAutoDimWallCollectorStrategy()
        {
        }

        public void CollectAutoDimWalls(Autodesk.Revit.DB.Document doc, Autodesk.Revit.DB.ViewPlan vp, double topClip, IList<GarbeRen.Revit.Models.WallModel> wallModels)
        {
            FilteredElementCollector colWalls = new FilteredElementCollector(doc, vp.Id);

            colWalls.OfCategory(BuiltInCategory.OST_Walls);
            foreach (Element e in colWalls)
            {
                if (e is Autodesk.Revit.DB.Wall)
                {
                    Autodesk.Revit.DB.Wall w = (Autodesk.Revit.DB.Wall)e;

                    if (w.WallType.Kind == WallKind.Basic)
                    {
                        BoundingBoxXYZ elemBb = e.get_BoundingBox(vp);
                        if (elemBb != null)
                        {
                            // The overlap is strict, so with a level at 0 and topClip 10 a wall
                            // spanning 0 to 3 qualifies but one spanning -4 to 0 does not.
                            if (elemBb.Max.Z > vp.GenLevel.Elevation && elemBb.Min.Z < topClip)
                            {
                                // Adds are made under a lock on the list itself, so callers that
                                // share the list and lock it too can fill it concurrently.
                                lock (wallModels)
                                {
                                    wallModels.Add(new GarbeRen.Revit.Models.WallModel(w));
                                }
                            }

                        }
                    }
                }
            }
        }
    }
}
