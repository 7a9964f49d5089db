/*
 * Carries a Revit XYZ point with a list of orientation strings and a wall flag; the constructor
 * keeps the caller's list reference, not a copy.
 */
using Autodesk.Revit.DB;
using System.Collections.Generic;

namespace GarbeRen.Revit.Models
{
    public class MergedDimPoint
    {
        public XYZ Point;
        public List<string> Orientations;
        public bool IsWall;

        // Constructor for convenience
        public MergedDimPoint(XYZ pt, List<string> orientations, bool isWall)
        {
            Point = pt;
            Orientations = orientations;
            IsWall = isWall;
        }
    }
}
