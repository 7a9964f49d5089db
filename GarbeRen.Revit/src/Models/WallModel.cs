/*
 * Caches a wall, its location curve and whether that curve runs along the X axis (IsHorz) or the Y
 * axis (IsVert).
 */
using Autodesk.Revit.DB;
namespace GarbeRen.Revit.Models
{
    public class WallModel
    {
        public Autodesk.Revit.DB.Wall wall;
        public Autodesk.Revit.DB.Curve curve;
        public bool IsHorz;
        public bool IsVert;

        public WallModel(Autodesk.Revit.DB.Wall w)
        {
            wall = w;
            // The direct cast throws if the wall's Location is not a LocationCurve.
            var lcur = (LocationCurve)w.Location;
            curve = lcur.Curve;
            var ep0 = curve.GetEndPoint(0);
            var ep1 = curve.GetEndPoint(1);
            // Equal Y at both ends means the wall runs along X: (0,5) to (10,5) sets IsHorz.
            // Failing that, equal X sets IsVert. Slanted walls leave both flags false.
            // IsAlmostEqualTo compares within Revit's tolerance.
            if (new XYZ(0.0, ep0.Y, 0.0).IsAlmostEqualTo(new XYZ(0.0, ep1.Y, 0.0)))
                IsHorz = true;
            else if (new XYZ(ep0.X, 0.0, 0.0).IsAlmostEqualTo(new XYZ(ep1.X, 0.0, 0.0)))
                IsVert = true;
        }
    }
}
