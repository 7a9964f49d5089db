using GarbeRen.Revit.Models;

namespace GarbeRen.Revit
{
    /// <summary>
    /// Collects the walls a plan view's auto-dimensions measure (the exterior or the interior set).
    /// </summary>
    public interface IAutoDimWallCollectorStrategy
    {
        void CollectAutoDimWalls(Document doc, ViewPlan vp, double topClip, IList<WallModel> wallModels);
    }
}
