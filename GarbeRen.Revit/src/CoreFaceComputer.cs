/*
 * Computes the line along a wall segment's exterior core face by shifting its centerline endpoints
 * CenterP1 and CenterP2 into CoreP1 and CoreP2, and records which side is exterior in ExtDirX or
 * ExtDirY. The shift distance is half the wall width minus the widths of the layers before the
 * first core layer, or just half the width when the wall type has no compound structure. The
 * exterior side is first read from a point on the wall's exterior side face. If that face can't be
 * read, or the segment is neither horizontal nor vertical, the wall's Orientation vector is used
 * instead.
 */
using System;
using Autodesk.Revit.DB;
using GarbeRen.Revit.Models;
namespace GarbeRen.Revit;

public class CoreFaceComputer
{
    public static void ComputeExteriorCoreFaceLine(ExtWallSeg ws)
    {
        Logger.LogDebug($"{"CoreFaceComputer"}.{"ComputeExteriorCoreFaceLine"}");

        var wallInst = ws.Wall;
        var wallCompound = wallInst.WallType.GetCompoundStructure();

        if (wallCompound == null)
        {
            // No compound: model face is at ±Width/2 from centerline.
            var faceOffset = wallInst.Width / 2.0;
            OffsetCoreFace(ws, faceOffset);
            return;
        }

        // Example: width 1.0 with layers 0.1 and 0.05 before a core at index 2 gives 0.15 here and
        // a core offset of 0.5 - 0.15 = 0.35.
        var coreIdx = wallCompound.GetFirstCoreLayerIndex();
        var interiorOffset = 0d;
        // When the core is layer 0 this is -1, the loop runs zero times and the offset stays
        // Width/2.
        var coreBoundaryIdx = checked(coreIdx - 1);

        for (var i = 0; i <= coreBoundaryIdx; i = checked(i + 1))
            interiorOffset += wallCompound.GetLayerWidth(i);

        var coreOffset = wallInst.Width / 2.0 - interiorOffset;
        OffsetCoreFace(ws, coreOffset);
    }

    private static void OffsetCoreFace(ExtWallSeg ws, double offset)
    {
        Logger.LogDebug($"{"CoreFaceComputer"}.{"OffsetCoreFace"}");

        // Only when the face-based attempt returns false is the orientation vector used.
        if (TryOffsetCoreFaceFromFace(ws, offset)) return;

        OffsetCoreFaceFromNormal(ws, offset);
    }

    private static bool TryOffsetCoreFaceFromFace(ExtWallSeg ws, double offset)
    {
        Logger.LogDebug($"{"CoreFaceComputer"}.{"TryOffsetCoreFaceFromFace"}");

        var wall = ws.Wall;

        try
        {
            var refs = HostObjectUtils.GetSideFaces(wall, ShellLayerType.Exterior);
            if (refs == null || refs.Count == 0) return false;

            var face = wall.Document.GetElement(refs[0]).GetGeometryObjectFromReference(refs[0]) as Face;
            if (face == null) return false;

            // Any vertex of the exterior face lies on the exterior side, so the sign of its
            // distance from the centerline gives the direction. If the vertex sits exactly on the
            // centerline, Sign yields 0 and the core line equals the centerline.
            var facePt = face.EdgeLoops[0][0].AsCurve().GetEndPoint(0);

            if (ws.IsHorz)
            {
                ws.ExtDirY = Math.Sign(facePt.Y - ws.CenterP1.Y);
                SetCoreFaceYOffset(ws, offset * ws.ExtDirY);
                return true;
            }

            if (ws.IsVert)
            {
                ws.ExtDirX = Math.Sign(facePt.X - ws.CenterP1.X);
                SetCoreFaceXOffset(ws, offset * ws.ExtDirX);
                return true;
            }

            // Diagonal segments get no face-based offset and fall through to the orientation path.
            return false;
        }
        catch
        {
            // Any exception while reading the face is swallowed so the caller still gets a result
            // from the fallback.
            Logger.LogWarning($"{"CoreFaceComputer"}.{"TryOffsetCoreFaceFromFace"}: Failed to read exterior face for wall {wall.Id}. Falling back to Wall.Orientation.");
            return false;
        }
    }

    private static void OffsetCoreFaceFromNormal(ExtWallSeg ws, double offset)
    {
        Logger.LogDebug($"{"CoreFaceComputer"}.{"OffsetCoreFaceFromNormal"}");

        var wall = ws.Wall;

        // The orientation already reflects a flip and points to the exterior.
        var orientation = wall.Orientation;

        // ExtDir is set only for axis-aligned segments. The offset itself follows the full
        // orientation vector, so diagonal walls are still shifted.
        if (ws.IsHorz) ws.ExtDirY = Math.Sign(orientation.Y);
        if (ws.IsVert) ws.ExtDirX = Math.Sign(orientation.X);

        var offsetVec = orientation.Multiply(offset);
        ws.CoreP1 = ws.CenterP1.Add(offsetVec);
        ws.CoreP2 = ws.CenterP2.Add(offsetVec);
    }

    private static void SetCoreFaceYOffset(ExtWallSeg ws, double dy)
    {
        Logger.LogDebug($"{"CoreFaceComputer"}.{"SetCoreFaceYOffset"}");
        // Only Y moves; X and Z are kept from the centerline.
        ws.CoreP1 = new XYZ(ws.CenterP1.X, ws.CenterP1.Y + dy, ws.CenterP1.Z);
        ws.CoreP2 = new XYZ(ws.CenterP2.X, ws.CenterP2.Y + dy, ws.CenterP2.Z);
    }

    private static void SetCoreFaceXOffset(ExtWallSeg ws, double dx)
    {
        Logger.LogDebug($"{"CoreFaceComputer"}.{"SetCoreFaceXOffset"}");
        ws.CoreP1 = new XYZ(ws.CenterP1.X + dx, ws.CenterP1.Y, ws.CenterP1.Z);
        ws.CoreP2 = new XYZ(ws.CenterP2.X + dx, ws.CenterP2.Y, ws.CenterP2.Z);
    }
}
