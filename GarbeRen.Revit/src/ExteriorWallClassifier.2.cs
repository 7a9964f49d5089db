/*
 * Keeps only wall segments whose wall type function is not Interior, and labels each kept segment
 * with a side taken from the sign of its exterior direction. Segments are changed in place and
 * returned in input order.
 */
using Autodesk.Revit.DB;
using GarbeRen.Revit.Models;
using System.Collections.Generic;

namespace GarbeRen.Revit
{
    public class ExteriorWallClassifier
    {
        public ExteriorWallClassifier()
        {
        }

        public static List<ExtWallSeg> ClassifyExteriorWalls(List<ExtWallSeg> allWalls)
        {
            const string METHOD = "ClassifyExteriorWalls";
            Logger.LogDebug($"{typeof(ExteriorWallClassifier).Name}.{METHOD}");

            var result = new List<ExtWallSeg>();
            foreach (var ws in allWalls)
            {
                var funcParam = ws.Wall.WallType.get_Parameter(BuiltInParameter.FUNCTION_PARAM);
                var func = WallFunction.Interior;
                // A wall type without a function parameter counts as Interior and is left out.
                if (funcParam != null)
                    func = (WallFunction)funcParam.AsInteger();
                if (func == WallFunction.Interior) continue;
                AssignSide(ws);
                result.Add(ws);
            }
            return result;
        }

        public static void AssignSide(ExtWallSeg ws)
        {
            const string METHOD = "AssignSide";
            Logger.LogDebug($"{typeof(ExteriorWallClassifier).Name}.{METHOD}");

            // Horizontal walls are Front when ExtDirY is negative and Back otherwise, including
            // zero. Vertical walls are Right when ExtDirX is positive and Left otherwise. A
            // segment that is neither keeps its Side unchanged.
            if (ws.IsHorz)
                ws.Side = (ws.ExtDirY < 0.0) ? "Front" : "Back";
            else if (ws.IsVert)
                ws.Side = (ws.ExtDirX > 0.0) ? "Right" : "Left";
        }
    }
}
