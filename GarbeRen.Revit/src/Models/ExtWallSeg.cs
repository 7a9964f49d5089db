using Autodesk.Revit.DB;

namespace GarbeRen.Revit.Models
{
    /// <summary>
    /// One exterior wall segment. The core points start equal to the centerline points. Side and
    /// the exterior direction start empty and zero, and callers fill them in.
    /// </summary>
    public class ExtWallSeg
    {
        /// <summary> A reference to the Wall object. </summary>
        public Wall Wall ;
        public XYZ CenterP1 ;
        public XYZ CenterP2 ;
        public XYZ CoreP1 ;
        public XYZ CoreP2 ;

        public bool IsHorz ;
        public bool IsVert ;

        public string Side ;
        public double ExtDirX ;
        public double ExtDirY ;

        /// <summary> Creates a new ExtWallSeg instance. </summary>
        /// <param name="w"> A reference to the Wall object. </param>
        /// <param name="p1"> Wall centerline start point. </param>
        /// <param name="p2"> Wall centerline end point. </param>
        /// <param name="isHorz"> Is the wall oriented horizontally? </param>
        /// <param name="isVert"> Is the wall oriented vertically? </param>
        public ExtWallSeg(Wall w, XYZ p1, XYZ p2, bool isHorz, bool isVert)
        {
            Wall = w ;
            CenterP1 = p1 ;
            CenterP2 = p2 ;
            CoreP1 = p1 ;
            CoreP2 = p2 ;

            IsHorz = isHorz ;
            IsVert = isVert ;

            Side = "" ;
            ExtDirX = 0 ;
            ExtDirY = 0 ;
        }
    }
}
