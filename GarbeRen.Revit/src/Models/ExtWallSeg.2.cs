/*
 * Holds a wall together with two end points, horizontal and vertical flags, a side string and an
 * X/Y direction pair.
 */
using Autodesk.Revit.DB;


namespace GarbeRen.Revit.Models
{
    public class ExtWallSeg
    {
        public Wall Wall;
        public XYZ CenterP1;
        public XYZ CenterP2;
        public XYZ CoreP1;
        public XYZ CoreP2;
        public bool IsHorz;
        public bool IsVert;
        public string Side;
        public double ExtDirX;
        public double ExtDirY;

        /// <summary>
        /// The core points start equal to the given centre points, Side starts empty and both
        /// direction components start at zero.
        /// </summary>
        public ExtWallSeg(Wall w, XYZ p1, XYZ p2, bool isHorz, bool isVert)
        {
            Side = "";
            ExtDirX = 0;
            ExtDirY = 0;

            Wall = w;
            CenterP1 = p1;
            CenterP2 = p2;
            CoreP1 = p1;
            CoreP2 = p2;
            IsHorz = isHorz;
            IsVert = isVert;
        }
    }
}
