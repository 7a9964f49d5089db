/*
 * Carries one point with an element's UniqueId and six flags: opening, wall, and front, back, left
 * and right.
 */
using Autodesk.Revit.DB;

namespace GarbeRen.Revit.Models
{
    public class AutoDimModel
    {
        public bool IsOpening;
        public bool IsWall;
        public bool IsFront;
        public bool IsBack;
        public bool IsLeft;
        public bool IsRight;
        public XYZ xyz;
        public string UniqueId;

        /// <summary>
        /// Copies each argument to the field of the same name without checks; nothing here makes
        /// the side flags exclusive, so any combination is accepted.
        /// </summary>
        public AutoDimModel(bool _IsOpening, bool _IsWall, bool _IsFront, bool _IsBack, bool _IsLeft, bool _IsRight, XYZ _xyz, string _UniqueId)
        {
            IsOpening = _IsOpening;
            IsWall = _IsWall;
            IsFront = _IsFront;
            IsBack = _IsBack;
            IsLeft = _IsLeft;
            IsRight = _IsRight;
            xyz = _xyz;
            UniqueId = _UniqueId;
        }
    };
}
