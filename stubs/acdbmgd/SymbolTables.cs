// Stand-in for acdbmgd.dll, namespace Autodesk.AutoCAD.DatabaseServices (AutoCAD managed API):
// symbol tables and their records (blocks, layers, text styles, linetypes, dimension styles, views ...).
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using Autodesk.AutoCAD.Colors;
using Autodesk.AutoCAD.Geometry;
using Autodesk.AutoCAD.Runtime;
using AcException = Autodesk.AutoCAD.Runtime.Exception;

namespace Autodesk.AutoCAD.DatabaseServices
{
    /// <summary>Ids enumerated by a table or block, erased ones skipped unless asked for.</summary>
    public class IdEnumerable : IEnumerable<ObjectId>
    {
        private readonly IEnumerable<ObjectId> _ids;
        internal IdEnumerable(IEnumerable<ObjectId> ids) { _ids = ids; }
        public IEnumerator<ObjectId> GetEnumerator() => _ids.GetEnumerator();
        IEnumerator IEnumerable.GetEnumerator() => GetEnumerator();
    }

    [Serializable]
    public abstract class SymbolTable : DBObject, IEnumerable<ObjectId>, IOwner
    {
        internal List<ObjectId> _records = new List<ObjectId>();

        public bool Has(string key) => Find(key) != null;
        public bool Has(ObjectId id) => _records.Contains(id) && !id.IsErased;
        public ObjectId this[string key] => Find(key)?.ObjectId ?? throw new AcException(ErrorStatus.KeyNotFound, key);
        private SymbolTableRecord Find(string key) =>
            _records.Select(r => (SymbolTableRecord)r.Object).FirstOrDefault(r => !r.IsErased && string.Equals(r.Name, key, StringComparison.OrdinalIgnoreCase));
        public ObjectId Add(SymbolTableRecord value)
        {
            if (value == null) throw new AcException(ErrorStatus.NullObjectPointer);
            if (Database == null) throw new AcException(ErrorStatus.NoDatabase);
            if (Has(value.Name)) throw new AcException(ErrorStatus.DuplicateRecordName, value.Name);
            // A new layer draws with Continuous until given another line type, as in AutoCAD.
            if (value is LayerTableRecord layer && layer.LinetypeObjectId.IsNull) layer.LinetypeObjectId = Database.ContinuousLinetype;
            var id = Database.AddObject(value, ObjectId);
            _records.Add(id);
            return id;
        }
        void IOwner.Forget(ObjectId id) => _records.Remove(id);
        public IdEnumerable IncludingErased => new IdEnumerable(_records.ToList());
        public IEnumerator<ObjectId> GetEnumerator() => _records.Where(r => !r.IsErased).ToList().GetEnumerator();
        IEnumerator IEnumerable.GetEnumerator() => GetEnumerator();
    }

    [Serializable]
    public abstract class SymbolTableRecord : DBObject
    {
        private string _name = "";
        public virtual string Name
        {
            get => _name;
            set
            {
                if (_db != null && OwnerId.Object is SymbolTable t && !string.Equals(value, _name, StringComparison.OrdinalIgnoreCase) && t.Has(value))
                    throw new AcException(ErrorStatus.DuplicateRecordName, value);
                _name = value;
            }
        }
        public bool IsDependent => _name.Contains("|");
        /// <summary>
        /// This is fixed at true here; AutoCAD reports false for an xref-dependent record whose
        /// reference is not resolved.
        /// </summary>
        public bool IsResolved => true;
        /// <summary>
        /// This is fixed at true here, but AutoCAD reports false for records that cannot be
        /// renamed, such as layer 0.
        /// </summary>
        public bool IsRenamable => true;
    }

    [Serializable] public class BlockTable : SymbolTable { }
    [Serializable] public class LayerTable : SymbolTable
    {
        /// <summary>
        /// This does nothing here, because IsUsed below scans the entities on each read. In
        /// AutoCAD, IsUsed is only meaningful after this call.
        /// </summary>
        public void GenerateUsageData() { }
    }
    [Serializable] public class TextStyleTable : SymbolTable { }
    [Serializable] public class LinetypeTable : SymbolTable { }
    [Serializable] public class DimStyleTable : SymbolTable { }
    [Serializable] public class ViewTable : SymbolTable { }
    [Serializable] public class ViewportTable : SymbolTable { }
    [Serializable] public class UcsTable : SymbolTable { }
    [Serializable] public class RegAppTable : SymbolTable { }

    [Serializable]
    public class BlockTableRecord : SymbolTableRecord, IEnumerable<ObjectId>, IOwner
    {
        public const string ModelSpace = "*Model_Space";
        public const string PaperSpace = "*Paper_Space";
        internal List<ObjectId> _entities = new List<ObjectId>();

        public ObjectId AppendEntity(Entity entity)
        {
            if (entity == null) throw new AcException(ErrorStatus.NullEntityPointer);
            if (Database == null) throw new AcException(ErrorStatus.NoDatabase);
            if (entity.Database != null) throw new AcException(ErrorStatus.AlreadyInDb);
            var id = Database.AddObject(entity, ObjectId);
            if (entity._layerId.IsNull) entity._layerId = Database.Clayer;
            _entities.Add(id);
            entity.OnAppended();
            return id;
        }
        void IOwner.Forget(ObjectId id) => _entities.Remove(id);
        public IdEnumerable IncludingErased => new IdEnumerable(_entities.ToList());
        public IEnumerator<ObjectId> GetEnumerator() => _entities.Where(e => !e.IsErased).ToList().GetEnumerator();
        IEnumerator IEnumerable.GetEnumerator() => GetEnumerator();

        public Point3d Origin { get; set; } = Point3d.Origin;
        public string Comments { get; set; } = "";
        public string PathName { get; set; } = "";
        public bool IsFromExternalReference { get; set; }
        public bool IsFromOverlayReference { get; set; }
        public bool IsUnloaded { get; set; }
        public bool IsLayout => !LayoutId.IsNull;
        public ObjectId LayoutId { get; set; }
        public bool IsAnonymous => Name.StartsWith("*") && Name != ModelSpace && !Name.StartsWith(PaperSpace);
        public bool IsDynamicBlock { get; set; }
        public bool Explodable { get; set; } = true;
        public UnitsValue Units { get; set; }
        public BlockScaling BlockScaling { get; set; }
        public bool HasAttributeDefinitions => this.Any(id => id.Object is AttributeDefinition);
        /// <summary>
        /// This is fixed at false here; AutoCAD reports whether the block stores a preview image.
        /// </summary>
        public bool HasPreviewIcon => false;
        /// <summary>
        /// The status comes from whether PathName exists on disk at the moment of the read. AutoCAD
        /// reports the state from the last xref resolve.
        /// </summary>
        public XrefStatus XrefStatus => !IsFromExternalReference ? XrefStatus.NotAnXref : IsUnloaded ? XrefStatus.Unloaded : System.IO.File.Exists(PathName) ? XrefStatus.Resolved : XrefStatus.FileNotFound;
        /// <summary>
        /// Each call reads a new Database from PathName and ignores incUnres. AutoCAD instead
        /// returns the xref database that is already held by the host drawing.
        /// </summary>
        public Database GetXrefDatabase(bool incUnres)
        {
            if (!IsFromExternalReference || !System.IO.File.Exists(PathName)) return null;
            var db = new Database(false, true);
            db.ReadDwgFile(PathName, FileOpenMode.OpenForReadAndAllShare, false, null);
            return db;
        }
        public ObjectIdCollection GetBlockReferenceIds(bool directOnly, bool forceValidity)
        {
            var ids = new ObjectIdCollection();
            if (Database == null) return ids;
            foreach (var o in Database.AllObjects)
                if (o is BlockReference br && !br.IsErased && br.BlockTableRecord == ObjectId) ids.Add(o.ObjectId);
            return ids;
        }
        /// <summary>
        /// This always returns an empty collection here, even when erased references exist.
        /// </summary>
        public ObjectIdCollection GetErasedBlockReferenceIds() => new ObjectIdCollection();
        public ObjectIdCollection GetAnonymousBlockIds()
        {
            var ids = new ObjectIdCollection();
            if (Database == null) return ids;
            foreach (var o in Database.AllObjects)
                if (o is BlockTableRecord b && b.IsAnonymous && b.DynamicBlockTableRecordSource == ObjectId) ids.Add(o.ObjectId);
            return ids;
        }
        internal ObjectId DynamicBlockTableRecordSource;
    }

    public enum BlockScaling { Any = 0, Uniform = 1 }

    [Serializable]
    public class LayerTableRecord : SymbolTableRecord
    {
        public Color Color { get; set; } = Color.FromColorIndex(ColorMethod.ByAci, 7);
        public bool IsOff { get; set; }
        public bool IsFrozen { get; set; }
        public bool IsLocked { get; set; }
        public bool IsPlottable { get; set; } = true;
        public bool IsHidden { get; set; }
        public bool IsReconciled { get; set; } = true;
        public bool ViewportVisibilityDefault { get; set; }
        public ObjectId LinetypeObjectId { get; set; }
        public LineWeight LineWeight { get; set; } = LineWeight.ByLineWeightDefault;
        public string Description { get; set; } = "";
        public string PlotStyleName { get; set; } = "Normal";
        public Transparency Transparency { get; set; }
        public bool IsUsed => Database != null && Database.AllObjects.OfType<Entity>().Any(e => !e.IsErased && e.LayerId == ObjectId);
        public bool IsInUse => IsUsed;
    }

    [Serializable]
    public class TextStyleTableRecord : SymbolTableRecord
    {
        public string FileName { get; set; } = "";
        public string BigFontFileName { get; set; } = "";
        public double TextSize { get; set; }
        public double XScale { get; set; } = 1;
        public double ObliquingAngle { get; set; }
        public double PriorSize { get; set; } = 0.2;
        public bool IsShapeFile { get; set; }
        public bool IsVertical { get; set; }
        public GraphicsInterface.FontDescriptor Font { get; set; } = new GraphicsInterface.FontDescriptor("", false, false, 0, 0);
    }

    [Serializable]
    public class LinetypeTableRecord : SymbolTableRecord
    {
        public string AsciiDescription { get; set; } = "";
        public string Comments { get; set; } = "";
        public double PatternLength { get; set; }
        public int NumDashes { get; set; }
        public bool IsScaledToFit { get; set; }
    }

    [Serializable]
    public class DimStyleTableRecord : SymbolTableRecord
    {
        public double Dimscale { get; set; } = 1;
        public double Dimtxt { get; set; } = 0.18;
        public double Dimasz { get; set; } = 0.18;
        public double Dimexo { get; set; } = 0.0625;
        public double Dimexe { get; set; } = 0.18;
        public double Dimgap { get; set; } = 0.09;
        public double Dimdli { get; set; } = 0.38;
        public double Dimlfac { get; set; } = 1;
        public int Dimdec { get; set; } = 4;
        public int Dimlunit { get; set; } = 2;
        public int Dimzin { get; set; }
        public int Dimtad { get; set; }
        public bool Dimtih { get; set; } = true;
        public bool Dimtoh { get; set; } = true;
        public ObjectId Dimtxsty { get; set; }
        public ObjectId Dimblk { get; set; }
        public string Dimpost { get; set; } = "";
        public Color Dimclrd { get; set; } = Color.FromColorIndex(ColorMethod.ByBlock, 0);
        public Color Dimclre { get; set; } = Color.FromColorIndex(ColorMethod.ByBlock, 0);
        public Color Dimclrt { get; set; } = Color.FromColorIndex(ColorMethod.ByBlock, 0);
    }

    [Serializable]
    public abstract class AbstractViewTableRecord : SymbolTableRecord
    {
        public Point2d CenterPoint { get; set; }
        public double Height { get; set; } = 9;
        public double Width { get; set; } = 12;
        public Point3d Target { get; set; }
        public Vector3d ViewDirection { get; set; } = Vector3d.ZAxis;
        public double ViewTwist { get; set; }
        public double LensLength { get; set; } = 50;
        public bool PerspectiveEnabled { get; set; }
        public double FrontClipDistance { get; set; }
        public double BackClipDistance { get; set; }
        public bool FrontClipEnabled { get; set; }
        public bool BackClipEnabled { get; set; }
        public ObjectId VisualStyleId { get; set; }
        /// <summary>
        /// This body and SetUcsToWorld below are empty here, so no UCS is stored; AutoCAD records
        /// the UCS in the view.
        /// </summary>
        public void SetUcs(Point3d origin, Vector3d xAxis, Vector3d yAxis) { }
        public void SetUcsToWorld() { }
    }

    [Serializable]
    public class ViewTableRecord : AbstractViewTableRecord
    {
        public bool IsPaperspaceView { get; set; }
        public string CategoryName { get; set; } = "";
        public ObjectId LayerState2 { get; set; }
    }

    [Serializable]
    public class ViewportTableRecord : AbstractViewTableRecord
    {
        public Point2d LowerLeftCorner { get; set; }
        public Point2d UpperRightCorner { get; set; } = new Point2d(1, 1);
        public bool GridEnabled { get; set; }
        public bool SnapEnabled { get; set; }
        public bool UcsFollowMode { get; set; }
        public int CircleSides { get; set; } = 1000;
    }

    [Serializable] public class UcsTableRecord : SymbolTableRecord
    {
        public Point3d Origin { get; set; }
        public Vector3d XAxis { get; set; } = Vector3d.XAxis;
        public Vector3d YAxis { get; set; } = Vector3d.YAxis;
    }
    [Serializable] public class RegAppTableRecord : SymbolTableRecord { }

    public enum LineWeight
    {
        ByLayer = -1, ByBlock = -2, ByLineWeightDefault = -3, ByDIPs = -4,
        LineWeight000 = 0, LineWeight005 = 5, LineWeight009 = 9, LineWeight013 = 13, LineWeight015 = 15, LineWeight018 = 18,
        LineWeight020 = 20, LineWeight025 = 25, LineWeight030 = 30, LineWeight035 = 35, LineWeight040 = 40, LineWeight050 = 50,
        LineWeight053 = 53, LineWeight060 = 60, LineWeight070 = 70, LineWeight080 = 80, LineWeight090 = 90, LineWeight100 = 100,
        LineWeight106 = 106, LineWeight120 = 120, LineWeight140 = 140, LineWeight158 = 158, LineWeight200 = 200, LineWeight211 = 211
    }
}

namespace Autodesk.AutoCAD.GraphicsInterface
{
    [Serializable]
    public struct FontDescriptor
    {
        public FontDescriptor(string typeFace, bool bold, bool italic, int characterSet, int pitchAndFamily)
        { TypeFace = typeFace; Bold = bold; Italic = italic; CharacterSet = characterSet; PitchAndFamily = pitchAndFamily; }
        public string TypeFace { get; }
        public bool Bold { get; }
        public bool Italic { get; }
        public int CharacterSet { get; }
        public int PitchAndFamily { get; }
    }
}
