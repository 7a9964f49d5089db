// Stand-in for AecStructureMgd.dll, namespace Autodesk.Aec.Structural.DatabaseServices
// (AutoCAD Architecture managed API): structural members and their styles.
using System;
using Autodesk.Aec.DatabaseServices;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.Geometry;

namespace Autodesk.Aec.Structural.DatabaseServices
{
    [Serializable]
    public class Member : Geo
    {
        public Point3d StartPoint { get => Location; set => Location = value; }
        public Point3d EndPoint { get; set; }
        public void Set(Point3d startPoint, Point3d endPoint) { StartPoint = startPoint; EndPoint = endPoint; }
        public override Extents3d? Bounds { get { var e = new Extents3d(StartPoint, StartPoint); e.AddPoint(EndPoint); return e; } }
        /// <summary>
        /// Bounds cover only the axis end points here, while a real member's extents also take in
        /// its section shape.
        /// </summary>
        protected override void Transform(Matrix3d m) { EndPoint = m.Transform(EndPoint); base.Transform(m); }
    }
    [Serializable] public class MemberStyle : DictionaryRecord { }
    public class DictionaryMemberStyle : AecDictionary { public DictionaryMemberStyle(Database database) : base(database, "AEC_MEMBER_STYLES") { } }
}
