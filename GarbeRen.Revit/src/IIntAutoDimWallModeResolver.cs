using GarbeRen.Revit.Models;

namespace GarbeRen.Revit
{
    /// <summary>
    /// Decides which faces of a wall the interior auto-dimensions use; IntAutoDimWallModeResolver
    /// implements it.
    /// </summary>
    public interface IIntAutoDimWallModeResolver
    {
        IntAutoDimWallMode ResolveDimMode(WallModel wallm, IEnumerable<WallTypeModel> wallTypeDimModes, ViewModel viewModel);
        List<WallFaceModel> GetWallFaceModels(Document doc, WallModel wm, IntAutoDimWallMode dimMode, IList<Reference> IntFaces, IList<Reference> ExtFaces);
    }
}
