// Stand-in for AecArchMgd.dll, namespace Autodesk.Aec.Arch.DatabaseServices (AutoCAD Architecture managed API):
// walls, doors, windows, window assemblies, slabs, roof slabs, stairs, railings and spaces with their styles.
using System;
using Autodesk.Aec.DatabaseServices;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.Geometry;

namespace Autodesk.Aec.Arch.DatabaseServices
{
    [Serializable]
    public class Wall : Geo
    {
        public Point3d StartPoint { get => Location; set => Location = value; }
        public Point3d EndPoint { get; set; }
        public double Width { get; set; } = 4;
        public double BaseHeight { get; set; } = 96;
        public double Length => StartPoint.DistanceTo(EndPoint);
        /// <summary>
        /// Bounds here span only the start and end points, a box with no thickness or height,
        /// whereas the extents of a real wall take in its width and height.
        /// </summary>
        public override Extents3d? Bounds
        {
            get { var e = new Extents3d(StartPoint, StartPoint); e.AddPoint(EndPoint); return e; }
        }
        protected override void Transform(Matrix3d m) { EndPoint = m.Transform(EndPoint); base.Transform(m); }
    }
    [Serializable] public class WallStyle : DictionaryRecord { }
    public class DictionaryWallStyle : AecDictionary { public DictionaryWallStyle(Database database) : base(database, "AEC_WALL_STYLES") { } }

    [Serializable]
    public class Opening : Geo
    {
        public double Width { get; set; } = 36;
        public double Height { get; set; } = 80;
        protected override double ExtentX => Width;
        protected override double ExtentZ => Height;
    }
    [Serializable] public class Door : Opening { }
    [Serializable] public class DoorStyle : DictionaryRecord { }
    public class DictionaryDoorStyle : AecDictionary { public DictionaryDoorStyle(Database database) : base(database, "AEC_DOOR_STYLES") { } }

    [Serializable] public class Window : Opening { }
    [Serializable] public class WindowStyle : DictionaryRecord { }
    public class DictionaryWindowStyle : AecDictionary { public DictionaryWindowStyle(Database database) : base(database, "AEC_WINDOW_STYLES") { } }

    [Serializable] public class WindowAssembly : Opening { }
    [Serializable] public class WindowAssemblyStyle : DictionaryRecord { }
    public class DictionaryWindowAssemblyStyle : AecDictionary { public DictionaryWindowAssemblyStyle(Database database) : base(database, "AEC_CURTAIN_WALL_UNIT_STYLES") { } }

    [Serializable]
    public class Slab : Geo
    {
        public double Thickness { get; set; } = 12;
        /// <summary>
        /// Only the thickness feeds the bounds, so with no width or depth they are a vertical
        /// segment at Location, while a real slab's extents cover its outline.
        /// </summary>
        protected override double ExtentZ => Thickness;
    }
    [Serializable] public class SlabStyle : DictionaryRecord { }
    public class DictionarySlabStyle : AecDictionary { public DictionarySlabStyle(Database database) : base(database, "AEC_SLAB_STYLES") { } }

    [Serializable]
    public class RoofSlab : Slab
    {
        public Vector3d ExteriorNormal { get; set; } = Vector3d.ZAxis;
        /// <summary>The plane of the slab's top face.</summary>
        public Plane ExteriorPlane => new Plane(Location + new Vector3d(0, 0, Thickness), ExteriorNormal);
    }
    [Serializable] public class RoofSlabStyle : DictionaryRecord { }
    public class DictionaryRoofSlabStyle : AecDictionary { public DictionaryRoofSlabStyle(Database database) : base(database, "AEC_ROOFSLAB_STYLES") { } }

    [Serializable] public class Stair : Geo { }
    [Serializable] public class StairStyle : DictionaryRecord { }
    public class DictionaryStairStyle : AecDictionary { public DictionaryStairStyle(Database database) : base(database, "AEC_STAIR_STYLES") { } }

    [Serializable] public class Railing : Geo { }
    [Serializable] public class RailingStyle : DictionaryRecord { }
    public class DictionaryRailingStyle : AecDictionary { public DictionaryRailingStyle(Database database) : base(database, "AEC_RAILING_STYLES") { } }

    [Serializable] public class Space : Geo { }
    [Serializable] public class SpaceStyle : DictionaryRecord { }
    public class DictionarySpaceStyle : AecDictionary { public DictionarySpaceStyle(Database database) : base(database, "AEC_SPACE_STYLES") { } }
}

namespace Autodesk.Aec.Arch
{
    /// <summary>Marks the namespace the callers import.</summary>
    public static class AecArchNamespace { }
}
