/*
 * Bundles a point, an element UniqueId and six public flags, each set by the constructor from the
 * argument in the matching position; the fields stay writable afterwards.
 */
using Autodesk.Revit.DB;
using GarbeRen.Revit;

namespace GarbeRen.Revit.Models;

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
}
