/*
 * Holds four string constants naming the sides of a wall: front, back, left and right.
 */
using GarbeRen.Revit.Messages;
using GarbeRen.Revit.Models;
using Autodesk.Revit.DB;
using ObjectType = Autodesk.Revit.UI.Selection.ObjectType;

namespace GarbeRen.Revit
{
    public class WallOrientation
    {
        /// <summary>
        /// Const values are compiled into callers, so changing one requires rebuilding them.
        /// </summary>
        public const string Front = "Front";
        public const string Back = "Back";
        public const string Left = "Left";
        public const string Right = "Right";

    }


}
