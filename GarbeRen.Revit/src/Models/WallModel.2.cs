/*
 * Reads a wall's location line and flags it as horizontal when both endpoints share Y, or vertical
 * when they share X, within Revit's IsAlmostEqualTo tolerance.
 */
using Autodesk.Revit.DB;

namespace GarbeRen.Revit.Models
{
    public class WallModel
    {

        public Wall wall;
        public Curve curve;
        public bool IsHorz;
        public bool IsVert;


        public WallModel(Wall w)
        {
            wall = w;

            // The cast throws for a wall whose Location is not a LocationCurve.
            LocationCurve lc = (LocationCurve)w.Location;
            curve = lc.Curve;

            XYZ ept = curve.GetEndPoint(0);
            XYZ ept1 = curve.GetEndPoint(1);

            // Horizontal is tested first. A wall with equal X and equal Y sets only IsHorz, and a
            // diagonal wall leaves both flags false.
            if (new XYZ(0, ept.Y, 0).IsAlmostEqualTo(new XYZ(0, ept1.Y, 0)))
            {
                IsHorz = true;
            }
            else
            {
                if (new XYZ(ept.X, 0, 0).IsAlmostEqualTo(new XYZ(ept1.X, 0, 0))) IsVert = true;
            }
        }

    }
}
