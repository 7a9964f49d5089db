/*
 * Holds a reference to a wall face, the Face geometry resolved from it and a second reference,
 * refCore, and reduces the face to a one-axis point for comparison.
 */
using Autodesk.Revit.DB;
namespace GarbeRen.Revit.Models
{
    public class WallFaceModel
    {
        public Reference @ref;
        public Face face;
        public Reference refCore;

        public XYZ GetComparisonXyz(bool horizontal)
        {
            // The start of the face's first edge stands for the face. For example, a point at (3,
            // 7, 2) gives (3, 0, 0) when horizontal and (0, 7, 0) otherwise.
            var origin = face.EdgeLoops[0][0].AsCurve().GetEndPoint(0);
            if (horizontal)
                return new XYZ(origin.X, 0.0, 0.0);
            else
                return new XYZ(0.0, origin.Y, 0.0);
        }

        public WallFaceModel(Document doc, Reference _ref, Reference _refCore)
        {
            @ref = _ref;
            // The `as` cast yields null when the referenced geometry is not a Face, and
            // GetComparisonXyz needs face to be set.
            face = doc.GetElement(@ref).GetGeometryObjectFromReference(@ref) as Face;
            refCore = _refCore;
        }
    }
}
