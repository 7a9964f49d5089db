// Stand-in for AecBaseMgd.dll, namespace Autodesk.Aec.DatabaseServices (AutoCAD Architecture managed API):
// the base of AEC objects (Geo, anchors), style records kept in named dictionaries of the drawing,
// multi-view blocks, mass elements and 2D sections. The base entity is named Geo so that files
// importing both this namespace and Autodesk.AutoCAD.DatabaseServices still see one Entity.
using System;
using System.Collections.Generic;
using System.Linq;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.Geometry;

namespace Autodesk.Aec.DatabaseServices
{
    /// <summary>Base of the AEC entities.</summary>
    [Serializable]
    public abstract class Geo : Autodesk.AutoCAD.DatabaseServices.Entity
    {
        public ObjectId StyleId { get; set; }
        public string StyleName => (StyleId.IsNull ? null : StyleId.GetObject(OpenMode.ForRead) as DictionaryRecord)?.Name ?? "Standard";
        public Point3d Location { get; set; }
        public Matrix3d Ecs { get; set; } = Matrix3d.Identity;
        public double Rotation { get; set; }
        public ObjectId AnchorId { get; private set; }
        public bool IsAnchored => !AnchorId.IsNull;
        public void ReleaseAnchor() { AnchorId = ObjectId.Null; }
        public void SetAnchor(ObjectId anchorId) { AnchorId = anchorId; }
        /// <summary>
        /// Bounds ignore Rotation and Ecs and run from Location along the world axes, unlike real
        /// AEC entities, whose extents follow their rotated geometry.
        /// </summary>
        public override Extents3d? Bounds => new Extents3d(Location, Location + new Vector3d(ExtentX, ExtentY, ExtentZ));
        protected virtual double ExtentX => 0;
        protected virtual double ExtentY => 0;
        protected virtual double ExtentZ => 0;
        protected override void Transform(Matrix3d m)
        {
            Location = m.Transform(Location);
            var x = m.Transform(new Vector3d(Math.Cos(Rotation), Math.Sin(Rotation), 0));
            Rotation = Math.Atan2(x.Y, x.X);
        }
    }

    /// <summary>A named style record (wall style, door style ...).</summary>
    [Serializable]
    public abstract class DictionaryRecord : Autodesk.AutoCAD.DatabaseServices.DBObject
    {
        public string Name { get; set; } = "";
        public string Description { get; set; } = "";
        public ObjectId DisplayRepresentationId { get; set; }
    }

    /// <summary>The style records of one kind, kept in a dictionary of the named-objects dictionary.</summary>
    public abstract class AecDictionary
    {
        private readonly Database _db;
        private readonly string _key;
        protected AecDictionary(Database database, string key) { _db = database ?? HostApplicationServices.WorkingDatabase; _key = key; }
        public Database Database => _db;
        private DBDictionary Dict(bool create)
        {
            var nod = (DBDictionary)_db.NamedObjectsDictionaryId.GetObject(OpenMode.ForRead);
            if (nod.Contains(_key)) return (DBDictionary)nod.GetAt(_key).GetObject(OpenMode.ForRead);
            if (!create) return null;
            var d = new DBDictionary();
            nod.SetAt(_key, d);
            return d;
        }
        public ObjectIdCollection Records
        {
            get
            {
                var d = Dict(false);
                return d == null ? new ObjectIdCollection() : new ObjectIdCollection(d.Cast<DBDictionaryEntry>().Select(e => e.Value).ToArray());
            }
        }
        public bool Has(string name) => Dict(false)?.Contains(name) ?? false;
        public ObjectId GetAt(string name) => Dict(false)?.GetAt(name) ?? throw new Autodesk.AutoCAD.Runtime.Exception(Autodesk.AutoCAD.Runtime.ErrorStatus.KeyNotFound, name);
        public ObjectId AddNewRecord(string name, DictionaryRecord record)
        {
            record.Name = name;
            return Dict(true).SetAt(name, record);
        }
        public ObjectId DefaultId => Records.Count > 0 ? Records[0] : ObjectId.Null;
    }

    [Serializable] public class MultiViewBlockDefinition : DictionaryRecord { }
    public class DictionaryMultiViewBlockDefinition : AecDictionary { public DictionaryMultiViewBlockDefinition(Database database) : base(database, "AEC_MVBLOCK_DEFS") { } }

    [Serializable] public class Section2dStyle : DictionaryRecord { }
    public class DictionarySection2dStyle : AecDictionary { public DictionarySection2dStyle(Database database) : base(database, "AEC_2D_SECTION_STYLES") { } }

    [Serializable] public class MassElementStyle : DictionaryRecord { }
    public class DictionaryMassElementStyle : AecDictionary { public DictionaryMassElementStyle(Database database) : base(database, "AEC_MASS_ELEM_STYLES") { } }

    [Serializable]
    public class MultiViewBlockReference : Geo
    {
        public ObjectId BlockDefId { get => StyleId; set => StyleId = value; }
        public Scale3d Scale { get; set; } = new Scale3d(1);
    }

    public enum ShapeType { Arch = 0, Barrel = 1, Box = 2, Cone = 3, Cylinder = 4, Dome = 5, Doric = 6, Extrusion = 7, Gable = 8, Isosceles = 9, Pyramid = 10, Sphere = 11, Revolution = 12 }

    [Serializable]
    public class MassElement : Geo
    {
        public ShapeType ShapeType { get; set; } = ShapeType.Box;
        public double Width { get; set; }
        public double Depth { get; set; }
        public double Height { get; set; }
        protected override double ExtentX => Width;
        protected override double ExtentY => Depth;
        protected override double ExtentZ => Height;
    }

    [Serializable]
    public class Section2d : Geo
    {
        public Vector3d Normal { get; set; } = Vector3d.ZAxis;
        public ObjectId SectionId { get; set; }
        /// <summary>
        /// Refresh does nothing here, whereas in AutoCAD Architecture it regenerates the 2D section
        /// from the model it cuts.
        /// </summary>
        public void Refresh() { }
    }
}

namespace Autodesk.Aec.ApplicationServices
{
    /// <summary>AEC settings of a drawing.</summary>
    public static class AecDrawingSettings { }
}

namespace Autodesk.Aec.Geometry
{
    /// <summary>Marks the namespace the callers import.</summary>
    public static class AecGeometryNamespace { }
}
