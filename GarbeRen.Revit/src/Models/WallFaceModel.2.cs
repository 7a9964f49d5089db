/*
 * Resolves a wall-face reference to its Face geometry, keeps a second reference alongside it, and
 * reduces a point on the face to a single axis for ordering faces.
 */
using Autodesk.Revit.DB;

namespace GarbeRen.Revit.Models
{
    public class WallFaceModel
    {

        public Reference @ref;
        public Face face;
        public Reference refCore;


        /// <summary>
        /// Uses the start point of the first edge in the first edge loop. With horizontal true, a
        /// point (3,5,2) becomes (3,0,0); otherwise it becomes (0,5,0).
        /// </summary>
        public XYZ GetComparisonXyz(bool horizontal)
        {
            XYZ pointOnWallFace = face.EdgeLoops[0][0].AsCurve().GetEndPoint(0);
            if (horizontal) return new XYZ(pointOnWallFace.X, 0, 0); else return new XYZ(0, pointOnWallFace.Y, 0);
        }

        public WallFaceModel(Document doc, Reference _ref, Reference _refCore)
        {
            @ref = _ref;
            // The as cast yields null if the referenced geometry is not a Face. GetComparisonXyz
            // would then throw.
            face = doc.GetElement(@ref).GetGeometryObjectFromReference(@ref) as Face;
            refCore = _refCore;
        }

    }
}
