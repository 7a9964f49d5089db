/*
 * Plain holder pairing a Revit XYZ point with an orientation string and a wall flag, all public
 * writable fields.
 */
using Autodesk.Revit.DB;

namespace GarbeRen.Revit.Models
{
    public class DimPoint
    {
        public XYZ Point;
        public string Orientation;
        public bool IsWall;

        public DimPoint(XYZ pt, string orientation, bool isWall)
        {
            this.Point = pt;
            this.Orientation = orientation;
            this.IsWall = isWall;
        }
    }
}
