/*
 * Computes the exterior core-face line of an exterior wall segment by offsetting its centerline
 * endpoints. ComputeExteriorCoreFaceLine gets the centerline-to-core distance from the wall type's
 * compound structure, then OffsetCoreFace picks the outward side. It first samples the exterior
 * side face, which only decides Y for horizontal segments or X for vertical ones, and otherwise
 * falls back to the wall's orientation vector. Results are written back into the segment's CoreP1,
 * CoreP2 and ExtDirX or ExtDirY.
 */
using Autodesk.Revit.Attributes;
using Autodesk.Revit.DB;
using System;
using System.IO.Abstractions;
using GarbeRen.Common;

namespace GarbeRen.Revit
{
    #region STATICS
    public class Axis
    {
        public const string X = "X";
        public const string Y = "Y";
    }

    public class CoreFaceComputer
    {
        public static void ComputeExteriorCoreFaceLine(GarbeRen.Revit.Models.ExtWallSeg ws)
        {
            Logger.LogDebug($"{nameof(CoreFaceComputer)}.{nameof(ComputeExteriorCoreFaceLine)}");
            var wall = ws.Wall;
            var cs = wall.WallType.GetCompoundStructure();
            if (cs == null)
            {
                // Without a compound structure the full half-width is used, placing the line on
                // the wall's outer face.
                var offset = wall.Width / 2.0;
                OffsetCoreFace(ws, offset);
                return;
            }

            var c = cs.GetFirstCoreLayerIndex();
            var dExt = 0.0;
            // Sums the layers before the first core layer. For example, a wall 1.0 wide with
            // exterior layers 0.1 and 0.05 gives dExt 0.15 and dCore 0.5 - 0.15 = 0.35.
            for (var i = 0; i <= c - 1; ++i)
                dExt += cs.GetLayerWidth(i);

            var dCore = wall.Width / 2.0 - dExt;
            OffsetCoreFace(ws, dCore);
        }

        private static void OffsetCoreFace(GarbeRen.Revit.Models.ExtWallSeg ws, double offset)
        {
            Logger.LogDebug($"{nameof(CoreFaceComputer)}.{nameof(OffsetCoreFace)}");
            // Face-based direction wins; the normal-based path runs only when the face cannot be
            // read or the segment is neither horizontal nor vertical.
            if (TryOffsetCoreFaceFromFace(ws, offset))
                return;
            OffsetCoreFaceFromNormal(ws, offset);
        }

        private static bool TryOffsetCoreFaceFromFace(GarbeRen.Revit.Models.ExtWallSeg ws, double offset)
        {
            Logger.LogDebug($"{nameof(CoreFaceComputer)}.{nameof(TryOffsetCoreFaceFromFace)}");
            var wall = ws.Wall;

            try
            {
                var sideFaces = HostObjectUtils.GetSideFaces(wall, ShellLayerType.Exterior);
                if (sideFaces == null || sideFaces.Count == 0)
                    return false;

                var faceRef = sideFaces[0];
                var wallExtFace = wall.Document.GetElement(faceRef).GetGeometryObjectFromReference(faceRef) as Face;
                if (wallExtFace == null)
                    return false;

                // Any point on the exterior face works as a sample. The sign of its difference
                // from CenterP1 gives the outward direction, and a difference of 0 gives a sign of
                // 0 and thus no offset.
                var pExt = wallExtFace.EdgeLoops[0][0].AsCurve().GetEndPoint(0);

                if (ws.IsHorz)
                {
                    ws.ExtDirY = Math.Sign(pExt.Y - ws.CenterP1.Y);
                    SetCoreFaceYOffset(ws, offset * ws.ExtDirY);
                    return true;
                }

                if (ws.IsVert)
                {
                    ws.ExtDirX = Math.Sign(pExt.X - ws.CenterP1.X);
                    SetCoreFaceXOffset(ws, offset * ws.ExtDirX);
                    return true;
                }

                return false;
            }
            catch
            {
                // Any exception while reading the face is swallowed here, so the caller uses the
                // orientation fallback.
                Logger.LogWarning($"{nameof(CoreFaceComputer)}.{nameof(TryOffsetCoreFaceFromFace)}: Failed to read exterior face for wall {wall.Id}. Falling back to Wall.Orientation.");
                return false;
            }
        }

        private static void OffsetCoreFaceFromNormal(GarbeRen.Revit.Models.ExtWallSeg ws, double offset)
        {
            Logger.LogDebug($"{nameof(CoreFaceComputer)}.{nameof(OffsetCoreFaceFromNormal)}");
            var wall = ws.Wall;
            var normal = wall.Orientation;

            if (ws.IsHorz)
                ws.ExtDirY = Math.Sign(normal.Y);

            if (ws.IsVert)
                ws.ExtDirX = Math.Sign(normal.X);

            // Moving along the full normal vector also handles segments that are neither
            // horizontal nor vertical. ExtDirX and ExtDirY stay unchanged for those segments.
            var vector = normal.Multiply(offset);
            ws.CoreP1 = ws.CenterP1.Add(vector);
            ws.CoreP2 = ws.CenterP2.Add(vector);
        }

        /// <summary>
        /// Both endpoints move by the same dy, keeping X and Z, so the core line stays parallel to
        /// the centerline.
        /// </summary>
        private static void SetCoreFaceYOffset(GarbeRen.Revit.Models.ExtWallSeg ws, double dy)
        {
            Logger.LogDebug($"{nameof(CoreFaceComputer)}.{nameof(SetCoreFaceYOffset)}");
            ws.CoreP1 = new XYZ(ws.CenterP1.X, ws.CenterP1.Y + dy, ws.CenterP1.Z);
            ws.CoreP2 = new XYZ(ws.CenterP2.X, ws.CenterP2.Y + dy, ws.CenterP2.Z);
        }

        private static void SetCoreFaceXOffset(GarbeRen.Revit.Models.ExtWallSeg ws, double dx)
        {
            Logger.LogDebug($"{nameof(CoreFaceComputer)}.{nameof(SetCoreFaceXOffset)}");
            ws.CoreP1 = new XYZ(ws.CenterP1.X + dx, ws.CenterP1.Y, ws.CenterP1.Z);
            ws.CoreP2 = new XYZ(ws.CenterP2.X + dx, ws.CenterP2.Y, ws.CenterP2.Z);
        }
    }
    #endregion // STATICS
}
