/*
 * Filters wall segments down to those whose wall type function is not Interior, and labels the
 * side each kept segment faces.
 */
using System.Collections.Generic;
using Autodesk.Revit.DB;
using GarbeRen.Revit.Models;

namespace GarbeRen.Revit
{
    public class ExteriorWallClassifier
    {
        public ExteriorWallClassifier()
        {

        }
        /// <summary>
        /// Keep the wall segments whose wall type function is not Interior and assign their sides.
        /// </summary>
        public static List<ExtWallSeg> ClassifyExteriorWalls(List<ExtWallSeg> allWalls)
        {
            Logger.LogDebug($"{nameof(ExteriorWallClassifier)}.{nameof(ClassifyExteriorWalls)}");
            List<ExtWallSeg> kept = new List<ExtWallSeg>();
            foreach (ExtWallSeg ws in allWalls)
            {
                Parameter funcParam = ws.Wall.WallType.get_Parameter(BuiltInParameter.FUNCTION_PARAM);
                // A wall type without the function parameter counts as Interior and is dropped;
                // every other function value is kept.
                WallFunction func = WallFunction.Interior;
                if (funcParam != null)
                    func = (WallFunction)funcParam.AsInteger();
                if (func == WallFunction.Interior)
                    continue;

                AssignSide(ws);
                kept.Add(ws);
            }
            return kept;
        }

        public static void AssignSide(ExtWallSeg ws)
        {
            Logger.LogDebug($"{nameof(ExteriorWallClassifier)}.{nameof(AssignSide)}");
            // A horizontal wall is Front when its exterior direction has negative Y and Back
            // otherwise, including zero. A vertical wall is Right when X is positive and Left
            // otherwise. A segment that is neither keeps its current Side.
            if (ws.IsHorz)
                ws.Side = ws.ExtDirY < 0 ? "Front" : "Back";
            else if (ws.IsVert)
                ws.Side = ws.ExtDirX > 0 ? "Right" : "Left";
        }
    }
}
