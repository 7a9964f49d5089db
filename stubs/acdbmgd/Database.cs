// Stand-in for acdbmgd.dll, class Autodesk.AutoCAD.DatabaseServices.Database (AutoCAD managed API):
// an in-memory drawing (symbol tables, named-objects dictionary, layouts, header values) that SaveAs
// writes and ReadDwgFile reads back as a serialized file of this stand-in's own format.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Runtime.Serialization.Formatters.Binary;
using Autodesk.AutoCAD.Geometry;
using Autodesk.AutoCAD.Runtime;
using AcException = Autodesk.AutoCAD.Runtime.Exception;

namespace Autodesk.AutoCAD.DatabaseServices
{
    public enum UnitsValue
    {
        Undefined = 0, Inches = 1, Feet = 2, Miles = 3, Millimeters = 4, Centimeters = 5, Meters = 6, Kilometers = 7,
        MicroInches = 8, Mils = 9, Yards = 10, Angstroms = 11, Nanometers = 12, Microns = 13, Decimeters = 14,
        Dekameters = 15, Hectometers = 16, Gigameters = 17, Astronomical = 18, LightYears = 19, Parsecs = 20,
        USSurveyFeet = 21, USSurveyInch = 22, USSurveyYard = 23, USSurveyMile = 24
    }

    /// <summary>Display unit of a dimension value (the callers name it from this namespace).</summary>
    public enum Unit
    {
        Undefined = 0, Millimeters, Centimeters, Decimeters, Meters, Feet, FullFeet, NoUnit, IMPERIAL, METRIC
    }

    [Serializable]
    public sealed class SecurityParameters { }

    public class DatabaseIOEventArgs : EventArgs
    {
        public DatabaseIOEventArgs(string fileName) { FileName = fileName; }
        public string FileName { get; }
    }

    [Serializable]
    public class Database : DisposableWrapper
    {
        private const string Magic = "ACAD-STANDIN-DRAWING 1";

        internal Dictionary<long, DBObject> _objects = new Dictionary<long, DBObject>();
        internal long _nextHandle = 1;
        [NonSerialized] private TransactionManager _tm;
        [NonSerialized] private List<Transaction> _txStack;
        internal List<Transaction> TxStack => _txStack ?? (_txStack = new List<Transaction>());
        [NonSerialized] private bool _modified;
        /// <summary>Stand-in only: true once a transaction changed the database since it was read or saved (DBMOD).</summary>
        public bool Modified { get => _modified; set => _modified = value; }
        [NonSerialized] private string _filename;
        [NonSerialized] private string _originalFileName;

        private ObjectId _blockTable, _layerTable, _textStyleTable, _linetypeTable, _dimStyleTable, _viewTable,
            _viewportTable, _ucsTable, _regAppTable, _nod, _layoutDict, _groupDict, _mleaderStyleDict, _visualStyleDict,
            _plotSettingsDict, _materialDict, _tableStyleDict, _mlineStyleDict;
        internal ObjectId ModelSpaceId, PaperSpaceId, LayerZero, ContinuousLinetype, ByLayerLinetype, ByBlockLinetype, StandardTextStyle;
        private ObjectId _clayer, _textstyle, _celtype, _dimstyle, _currentSpace, _cmleaderStyle;

        [field: NonSerialized] public event ObjectEventHandler ObjectAppended;
        [field: NonSerialized] public event ObjectEventHandler ObjectErased;
        [field: NonSerialized] public event EventHandler<DatabaseIOEventArgs> SaveComplete;

        public Database() : this(true, false) { }

        /// <summary>
        /// noDocument is ignored here, while in AutoCAD false ties the new database to the current
        /// document.
        /// </summary>
        public Database(bool buildDefaultDrawing, bool noDocument)
        {
            if (buildDefaultDrawing) BuildDefault();
        }

        private void BuildDefault()
        {
            _blockTable = AddObject(new BlockTable(), ObjectId.Null);
            _layerTable = AddObject(new LayerTable(), ObjectId.Null);
            _textStyleTable = AddObject(new TextStyleTable(), ObjectId.Null);
            _linetypeTable = AddObject(new LinetypeTable(), ObjectId.Null);
            _dimStyleTable = AddObject(new DimStyleTable(), ObjectId.Null);
            _viewTable = AddObject(new ViewTable(), ObjectId.Null);
            _viewportTable = AddObject(new ViewportTable(), ObjectId.Null);
            _ucsTable = AddObject(new UcsTable(), ObjectId.Null);
            _regAppTable = AddObject(new RegAppTable(), ObjectId.Null);
            _nod = AddObject(new DBDictionary(), ObjectId.Null);
            var nod = (DBDictionary)_nod.Object;
            _layoutDict = nod.SetAt("ACAD_LAYOUT", new DBDictionary());
            _groupDict = nod.SetAt("ACAD_GROUP", new DBDictionary());
            _mleaderStyleDict = nod.SetAt("ACAD_MLEADERSTYLE", new DBDictionary());
            _visualStyleDict = nod.SetAt("ACAD_VISUALSTYLE", new DBDictionary());
            _plotSettingsDict = nod.SetAt("ACAD_PLOTSETTINGS", new DBDictionary());
            _materialDict = nod.SetAt("ACAD_MATERIAL", new DBDictionary());
            _tableStyleDict = nod.SetAt("ACAD_TABLESTYLE", new DBDictionary());
            _mlineStyleDict = nod.SetAt("ACAD_MLINESTYLE", new DBDictionary());

            foreach (var vs in new[] { "2dWireframe", "Wireframe", "Hidden", "Realistic", "Conceptual", "Shaded", "Shades of Gray", "Sketchy", "X-Ray" })
                ((DBDictionary)_visualStyleDict.Object).SetAt(vs, new DBVisualStyle { Name = vs });
            var lt = (SymbolTable)_linetypeTable.Object;
            ByBlockLinetype = lt.Add(new LinetypeTableRecord { Name = "ByBlock" });
            ByLayerLinetype = lt.Add(new LinetypeTableRecord { Name = "ByLayer" });
            ContinuousLinetype = lt.Add(new LinetypeTableRecord { Name = "Continuous", AsciiDescription = "Solid line" });
            LayerZero = ((SymbolTable)_layerTable.Object).Add(new LayerTableRecord { Name = "0", LinetypeObjectId = ContinuousLinetype });
            StandardTextStyle = ((SymbolTable)_textStyleTable.Object).Add(new TextStyleTableRecord { Name = "Standard", FileName = "txt" });
            _dimstyle = ((SymbolTable)_dimStyleTable.Object).Add(new DimStyleTableRecord { Name = "Standard" });
            ((SymbolTable)_viewportTable.Object).Add(new ViewportTableRecord { Name = "*Active" });
            ((SymbolTable)_regAppTable.Object).Add(new RegAppTableRecord { Name = "ACAD" });
            var bt = (SymbolTable)_blockTable.Object;
            ModelSpaceId = bt.Add(new BlockTableRecord { Name = BlockTableRecord.ModelSpace });
            PaperSpaceId = bt.Add(new BlockTableRecord { Name = BlockTableRecord.PaperSpace });
            var layouts = (DBDictionary)_layoutDict.Object;
            var model = new Layout { LayoutName = "Model", TabOrder = 0 };
            layouts.SetAt("Model", model);
            model.BlockTableRecordId = ModelSpaceId;
            ((BlockTableRecord)ModelSpaceId.Object).LayoutId = model.ObjectId;
            var paper = new Layout { LayoutName = "Layout1", TabOrder = 1 };
            layouts.SetAt("Layout1", paper);
            paper.BlockTableRecordId = PaperSpaceId;
            ((BlockTableRecord)PaperSpaceId.Object).LayoutId = paper.ObjectId;
            var mls = new MLeaderStyle { Name = "Standard" };
            _cmleaderStyle = ((DBDictionary)_mleaderStyleDict.Object).SetAt("Standard", mls);
            _clayer = LayerZero; _textstyle = StandardTextStyle; _celtype = ByLayerLinetype; _currentSpace = ModelSpaceId;
        }

        // ---- object store
        internal ObjectId AddObject(DBObject obj, ObjectId owner)
        {
            if (obj._db != null)
            {
                if (obj._db == this) return obj.ObjectId;
                throw new AcException(ErrorStatus.WrongDatabase);
            }
            obj._db = this;
            obj._handle = _nextHandle++;
            obj._ownerId = owner;
            obj._isNew = true;
            _objects[obj._handle] = obj;
            TransactionManager.Created(obj);
            ObjectAppended?.Invoke(this, new ObjectEventArgs(obj));
            return obj.ObjectId;
        }
        internal void RemoveObject(DBObject obj)
        {
            _objects.Remove(obj._handle);
            if (!obj._ownerId.IsNull) (obj._ownerId.Object as IOwner)?.Forget(obj.ObjectId);
            obj._db = null;
        }
        internal void RaiseErased(DBObject obj) => ObjectErased?.Invoke(this, new ObjectEventArgs(obj));
        internal IEnumerable<DBObject> AllObjects => _objects.Values;

        // ---- tables and dictionaries
        public ObjectId BlockTableId => _blockTable;
        public ObjectId LayerTableId => _layerTable;
        public ObjectId TextStyleTableId => _textStyleTable;
        public ObjectId LinetypeTableId => _linetypeTable;
        public ObjectId DimStyleTableId => _dimStyleTable;
        public ObjectId ViewTableId => _viewTable;
        public ObjectId ViewportTableId => _viewportTable;
        public ObjectId UcsTableId => _ucsTable;
        public ObjectId RegAppTableId => _regAppTable;
        public ObjectId NamedObjectsDictionaryId => _nod;
        public ObjectId LayoutDictionaryId => _layoutDict;
        public ObjectId GroupDictionaryId => _groupDict;
        public ObjectId MLeaderStyleDictionaryId => _mleaderStyleDict;
        public ObjectId VisualStyleDictionaryId => _visualStyleDict;
        public ObjectId PlotSettingsDictionaryId => _plotSettingsDict;
        public ObjectId MaterialDictionaryId => _materialDict;
        public ObjectId TableStyleDictionaryId => _tableStyleDict;
        public ObjectId MLStyleDictionaryId => _mlineStyleDict;

        // ---- header values
        public ObjectId Clayer { get => _clayer; set => _clayer = value; }
        public ObjectId Textstyle { get => _textstyle; set => _textstyle = value; }
        public ObjectId Celtype { get => _celtype; set => _celtype = value; }
        public ObjectId Dimstyle { get => _dimstyle; set => _dimstyle = value; }
        public ObjectId MLeaderstyle { get => _cmleaderStyle; set => _cmleaderStyle = value; }
        public ObjectId CurrentSpaceId => _currentSpace;
        private ObjectId _currentLayout;
        internal ObjectId CurrentLayoutId => _currentLayout.IsNull ? ((BlockTableRecord)PaperSpaceId.Object).LayoutId : _currentLayout;
        internal void SetCurrentLayout(Layout layout)
        {
            TileMode = layout.LayoutName == "Model";
            _currentLayout = layout.ObjectId;
            _currentSpace = TileMode ? ModelSpaceId : layout.BlockTableRecordId;
        }
        /// <summary>
        /// Always null in this stub, whereas AutoCAD returns the overall viewport of paper space.
        /// </summary>
        public ObjectId PaperSpaceVportId => ObjectId.Null;
        public bool TileMode { get; set; } = true;
        public UnitsValue Insunits { get; set; } = UnitsValue.Inches;
        public int Lunits { get; set; } = 2;
        public int Luprec { get; set; } = 4;
        public double Ltscale { get; set; } = 1;
        public double Dimscale { get; set; } = 1;
        public double Textsize { get; set; } = 0.2;
        public double Cannoscale { get; set; } = 1;
        public Point3d Extmin { get; set; } = new Point3d(1e20, 1e20, 1e20);
        public Point3d Extmax { get; set; } = new Point3d(-1e20, -1e20, -1e20);
        public Point3d Pextmin { get; set; } = new Point3d(1e20, 1e20, 1e20);
        public Point3d Pextmax { get; set; } = new Point3d(-1e20, -1e20, -1e20);
        public Point3d Insbase { get; set; } = Point3d.Origin;
        public bool Measurement { get; set; }
        public short Cecolor2 { get; set; } = 256;
        public Colors.Color Cecolor { get; set; } = Colors.Color.FromColorIndex(Colors.ColorMethod.ByLayer, 256);
        public double Angbase { get; set; }
        public bool Angdir { get; set; }
        public int Pdmode { get; set; }
        public bool Visretain { get; set; } = true;
        public SecurityParameters SecurityParameters => null;
        public string Filename => _filename ?? "";
        public string OriginalFileName => _originalFileName ?? "";
        /// <summary>
        /// Always the current version here, even after reading a file, unlike AutoCAD, which
        /// reports the version of the file that was read.
        /// </summary>
        public DwgVersion OriginalFileVersion => DwgVersion.Current;
        public DwgVersion LastSavedAsVersion { get; private set; } = DwgVersion.Current;
        public bool IsPartiallyOpened => false;
        public bool NeedsRecovery => false;
        public int ApproxNumObjects => _objects.Count;
        public long Handseed => _nextHandle;
        public DataLinkManager DataLinkManager { get; } = new DataLinkManager();
        public TransactionManager TransactionManager => _tm ?? (_tm = new TransactionManager(this));

        /// <summary>
        /// bestFit is ignored here. A space with no bounded entities leaves its stored extents
        /// unchanged.
        /// </summary>
        public void UpdateExt(bool bestFit)
        {
            var ext = BlockExtents((BlockTableRecord)ModelSpaceId.Object);
            if (ext.HasValue) { Extmin = ext.Value.MinPoint; Extmax = ext.Value.MaxPoint; }
            var pext = BlockExtents((BlockTableRecord)PaperSpaceId.Object);
            if (pext.HasValue) { Pextmin = pext.Value.MinPoint; Pextmax = pext.Value.MaxPoint; }
        }
        private static Extents3d? BlockExtents(BlockTableRecord btr)
        {
            Extents3d? ext = null;
            foreach (var id in btr)
            {
                if (!(id.Object is Entity e)) continue;
                var b = e.Bounds;
                if (!b.HasValue) continue;
                if (ext == null) ext = b.Value; else { var x = ext.Value; x.AddExtents(b.Value); ext = x; }
            }
            return ext;
        }

        // ---- handles
        public ObjectId GetObjectId(bool createIfNotFound, Handle objHandle, int xRefId)
        {
            if (_objects.TryGetValue(objHandle.Value, out var o)) return o.ObjectId;
            if (createIfNotFound) throw new AcException(ErrorStatus.NotImplementedYet);
            throw new AcException(ErrorStatus.UnknownHandle);
        }
        public bool TryGetObjectId(Handle handle, out ObjectId id)
        {
            id = _objects.TryGetValue(handle.Value, out var o) ? o.ObjectId : ObjectId.Null;
            return !id.IsNull;
        }

        // ---- files
        public void SaveAs(string fileName, DwgVersion version) => SaveAs(fileName, false, version, null);
        /// <summary>
        /// The version is only recorded in LastSavedAsVersion, and security is ignored. The bytes
        /// written are the same for every version and carry no encryption, unlike an AutoCAD DWG
        /// save.
        /// </summary>
        public void SaveAs(string fileName, bool bBakAndRename, DwgVersion version, SecurityParameters security)
        {
            if (string.IsNullOrEmpty(fileName)) throw new AcException(ErrorStatus.InvalidInput);
            var dir = Path.GetDirectoryName(Path.GetFullPath(fileName));
            if (!Directory.Exists(dir)) throw new AcException(ErrorStatus.FileAccessErr);
            if (bBakAndRename && File.Exists(fileName)) File.Copy(fileName, Path.ChangeExtension(fileName, ".bak"), true);
            using (var fs = new FileStream(fileName, FileMode.Create, FileAccess.Write, FileShare.None))
            {
                var w = new BinaryWriter(fs);
                w.Write(Magic);
                w.Flush();
                new BinaryFormatter().Serialize(fs, this);
            }
            _filename = fileName;
            _modified = false;
            LastSavedAsVersion = version;
            SaveComplete?.Invoke(this, new DatabaseIOEventArgs(fileName));
        }
        public void Save() { if (string.IsNullOrEmpty(_filename)) throw new AcException(ErrorStatus.FileNotFound); SaveAs(_filename, DwgVersion.Current); }

        /// <summary>
        /// The open mode, sharing, code-page conversion and password are ignored in all three
        /// overloads; each one reads the whole file the same way.
        /// </summary>
        public void ReadDwgFile(string fileName, FileOpenMode mode, bool allowCPConversion, string password) => Read(fileName);
        public void ReadDwgFile(string fileName, FileShare fileSharing, bool allowCPConversion, string password) => Read(fileName);
        public void ReadDwgFile(string fileName, FileOpenMode mode, bool allowCPConversion, string password, bool allowCPConversion2) => Read(fileName);

        /// <summary>Reads a file written by SaveAs into this database.</summary>
        private void Read(string fileName)
        {
            if (!File.Exists(fileName)) throw new AcException(ErrorStatus.FileNotFound);
            Database other;
            try
            {
                using (var fs = new FileStream(fileName, FileMode.Open, FileAccess.Read, FileShare.ReadWrite))
                {
                    var r = new BinaryReader(fs);
                    if (r.ReadString() != Magic) throw new AcException(ErrorStatus.BadDwgHeader);
                    other = (Database)new BinaryFormatter().Deserialize(fs);
                }
            }
            catch (AcException) { throw; }
            catch (System.Exception ex) { throw new AcException(ErrorStatus.BadDwgHeader, ex.Message); }
            Adopt(other);
            _modified = false;
            _filename = fileName;
            _originalFileName = fileName;
        }

        /// <summary>Takes over the objects and header values of another database.</summary>
        internal void Adopt(Database other)
        {
            var state = ObjectState.Capture(other);
            ObjectState.Restore(this, state);
            foreach (var o in _objects.Values) o._db = this;
        }

        /// <summary>
        /// Empty here, because Read has already loaded everything and closed the file. In AutoCAD
        /// this call loads all objects and releases the file.
        /// </summary>
        public void CloseInput(bool closeFile) { }
        public void RestoreOriginalXrefSymbols() { }
        public void RestoreForwardingXrefSymbols() { }

        // ---- copying
        public Database Wblock()
        {
            var clone = (Database)new BinaryFormatter().Deserialize(Serialize(this));
            clone._filename = null;
            return clone;
        }
        private static MemoryStream Serialize(Database db)
        {
            var ms = new MemoryStream();
            new BinaryFormatter().Serialize(ms, db);
            ms.Position = 0;
            return ms;
        }

        /// <summary>Copies the model space of <paramref name="dataBase"/> into a new block of this database.</summary>
        public ObjectId Insert(string blockName, Database dataBase, bool preserveSourceDatabase)
        {
            var bt = (BlockTable)BlockTableId.Object;
            var btr = new BlockTableRecord { Name = blockName };
            var id = bt.Has(blockName) ? bt[blockName] : bt.Add(btr);
            btr = (BlockTableRecord)id.Object;
            var src = (BlockTableRecord)dataBase.ModelSpaceId.Object;
            var map = new IdMapping { DestinationDatabase = this };
            foreach (var eid in src) CloneInto(eid.Object, btr, map);
            return id;
        }

        public void DeepCloneObjects(ObjectIdCollection identifiers, ObjectId id, IdMapping mapping, bool deferXlation)
            => CloneObjects(identifiers, id, mapping);
        /// <summary>
        /// cloning and deferTranslation are ignored. A symbol table record whose name already
        /// exists in the destination always maps to the existing record, as if Ignore were given,
        /// even where AutoCAD would replace it.
        /// </summary>
        public void WblockCloneObjects(ObjectIdCollection identifiers, ObjectId id, IdMapping mapping, DuplicateRecordCloning cloning, bool deferTranslation)
            => CloneObjects(identifiers, id, mapping);

        private void CloneObjects(ObjectIdCollection identifiers, ObjectId ownerId, IdMapping mapping)
        {
            var owner = ownerId.Object ?? throw new AcException(ErrorStatus.NullObjectId);
            mapping.DestinationDatabase = owner.Database;
            foreach (var src in identifiers)
            {
                var o = src.Object;
                if (o == null) continue;
                if (owner is BlockTableRecord btr && o is Entity) CloneInto(o, btr, mapping);
                else if (owner is SymbolTable st && o is SymbolTableRecord rec)
                {
                    if (st.Has(rec.Name)) { mapping.Add(new IdPair(src, st[rec.Name], false)); continue; }
                    var c = (SymbolTableRecord)o.DeepClone(owner, mapping, true);
                    mapping.Add(new IdPair(src, st.Add(c), true));
                }
                else if (owner is DBDictionary dict)
                {
                    var key = (o.OwnerId.Object as DBDictionary)?.NameAt(src) ?? ("*" + src.Handle);
                    var c = o.DeepClone(owner, mapping, true);
                    mapping.Add(new IdPair(src, dict.SetAt(key, c), true));
                }
            }
        }

        private static void CloneInto(DBObject o, BlockTableRecord btr, IdMapping mapping)
        {
            var c = (Entity)o.DeepClone(btr, mapping, true);
            var target = btr.Database;
            if (o.Database != target)
            {
                // layers travel by name to another database
                var layers = (LayerTable)target.LayerTableId.Object;
                var name = ((Entity)o).Layer;
                if (!layers.Has(name)) layers.Add(new LayerTableRecord { Name = name });
                c._layerId = layers[name];
            }
            var nid = btr.AppendEntity(c);
            mapping.Add(new IdPair(o.ObjectId, nid, true));
            if (!o.ExtensionDictionary.IsNull && o.ExtensionDictionary.Object is DBDictionary ext && !ext.IsErased)
            {
                c.CreateExtensionDictionary();
                var cext = (DBDictionary)c.ExtensionDictionary.Object;
                foreach (DBDictionaryEntry entry in ext) cext.SetAt(entry.Key, entry.Value.Object.DeepClone(cext, mapping, false));
            }
        }

        /// <summary>Keeps in <paramref name="ids"/> only the objects nothing else refers to.</summary>
        public void Purge(ObjectIdCollection ids)
        {
            var used = new HashSet<ObjectId>();
            foreach (var o in _objects.Values)
            {
                if (o.IsErased) continue;
                if (o is Entity e) { used.Add(e.LayerId); used.Add(e.LinetypeId); }
                if (o is BlockReference br) used.Add(br.BlockTableRecord);
                if (o is DBText t) used.Add(t.TextStyleId);
                if (o is MText mt) used.Add(mt.TextStyleId);
                if (o is LayerTableRecord l) used.Add(l.LinetypeObjectId);
            }
            used.Add(_clayer); used.Add(_textstyle); used.Add(LayerZero); used.Add(ContinuousLinetype);
            used.Add(ByLayerLinetype); used.Add(ByBlockLinetype); used.Add(StandardTextStyle); used.Add(ModelSpaceId); used.Add(PaperSpaceId);
            foreach (var id in ids.ToArray()) if (used.Contains(id)) ids.Remove(id);
        }

        // ---- external references
        public ObjectId AttachXref(string fileName, string blockName)
        {
            var bt = (BlockTable)BlockTableId.Object;
            return bt.Add(new BlockTableRecord { Name = blockName, PathName = fileName, IsFromExternalReference = true });
        }
        public ObjectId OverlayXref(string fileName, string blockName)
        {
            var id = AttachXref(fileName, blockName);
            ((BlockTableRecord)id.Object).IsFromOverlayReference = true;
            return id;
        }
        public void DetachXref(ObjectId xrefId)
        {
            if (!(xrefId.Object is BlockTableRecord btr) || !btr.IsFromExternalReference) throw new AcException(ErrorStatus.InvalidInput);
            foreach (var r in btr.GetBlockReferenceIds(true, false)) r.Object._erased = true;
            btr._erased = true;
        }
        public void ReloadXrefs(ObjectIdCollection xrefBlockIds)
        {
            foreach (var id in xrefBlockIds) if (id.Object is BlockTableRecord b) b.IsUnloaded = false;
        }
        public void UnloadXrefs(ObjectIdCollection xrefBlockIds)
        {
            foreach (var id in xrefBlockIds) if (id.Object is BlockTableRecord b) b.IsUnloaded = true;
        }
        /// <summary>
        /// insertBind is ignored. Binding only clears the xref flag and path; no objects or symbols
        /// from the external file are merged or renamed, unlike AutoCAD.
        /// </summary>
        public void BindXrefs(ObjectIdCollection xrefIds, bool insertBind)
        {
            foreach (var id in xrefIds) if (id.Object is BlockTableRecord b) { b.IsFromExternalReference = false; b.PathName = ""; }
        }
        /// <summary>
        /// Empty in this stub. Xref states are worked out only when GetHostDwgXrefGraph is called,
        /// from the unloaded flag, whether the file exists and whether any references exist.
        /// </summary>
        public void ResolveXrefs(bool useThreadEngine, bool doNewOnly) { }

        /// <summary>
        /// Only xrefs listed directly in this block table become nodes, all as children of the
        /// host, so nested xrefs never appear, unlike AutoCAD's graph. The host node is at index 0.
        /// </summary>
        public XrefGraph GetHostDwgXrefGraph(bool includeGhosts)
        {
            var g = new XrefGraph();
            var root = new XrefGraphNode(Path.GetFileNameWithoutExtension(Filename), ObjectId.Null, this, XrefStatus.Resolved);
            g.Add(root);
            foreach (var id in (BlockTable)BlockTableId.Object)
            {
                var b = (BlockTableRecord)id.Object;
                if (!b.IsFromExternalReference) continue;
                var status = b.IsUnloaded ? XrefStatus.Unloaded
                    : !File.Exists(b.PathName) ? XrefStatus.FileNotFound
                    : b.GetBlockReferenceIds(true, false).Count == 0 ? XrefStatus.Unreferenced : XrefStatus.Resolved;
                if (!includeGhosts && b.IsErased) continue;
                var n = new XrefGraphNode(b.Name, id, null, status);
                root.Children.Add(n);
                g.Add(n);
            }
            return g;
        }

        protected override void DeleteUnmanagedObject() { }
    }

    internal interface IOwner { void Forget(ObjectId id); }

    public enum XrefStatus { NotAnXref = 0, Resolved = 1, Unloaded = 2, Unreferenced = 3, FileNotFound = 4, Unresolved = 5 }

    public class GraphNode
    {
        internal readonly List<GraphNode> Children = new List<GraphNode>();
        public int NumOut => Children.Count;
        public GraphNode Out(int index) => Children[index];
    }

    public class XrefGraphNode : GraphNode
    {
        internal XrefGraphNode(string name, ObjectId btrId, Database db, XrefStatus status) { Name = name; BlockTableRecordId = btrId; Database = db; XrefStatus = status; }
        public string Name { get; }
        public ObjectId BlockTableRecordId { get; }
        public Database Database { get; }
        public XrefStatus XrefStatus { get; }
        public bool IsNested => false;
    }

    public class XrefGraph
    {
        private readonly List<XrefGraphNode> _nodes = new List<XrefGraphNode>();
        internal void Add(XrefGraphNode n) => _nodes.Add(n);
        public int NumNodes => _nodes.Count;
        public XrefGraphNode GetXrefNode(int index) => _nodes[index];
        public XrefGraphNode GetXrefNode(string name) => _nodes.FirstOrDefault(n => string.Equals(n.Name, name, StringComparison.OrdinalIgnoreCase));
        public XrefGraphNode HostDrawing => _nodes[0];
        public bool IsEmpty => _nodes.Count <= 1;
        public GraphNode RootNode => _nodes[0];
    }

    public enum UpdateDirection { SourceToData = 1, DataToSource = 2 }
    [Flags] public enum UpdateOption { None = 0, SkipFormat = 0x20000, UpdateRowHeight = 0x40000, UpdateColumnWidth = 0x80000, OverwriteContentModifiedAfterUpdate = 0x100000 }

    [Serializable]
    public class DataLink : DBObject
    {
        public string ConnectionString { get; set; }
        public string DataAdapterId { get; set; } = "AcExcel";
        public string Description { get; set; }
        public string ToolTip { get; set; }
        public string Name { get; set; }
        public DataLinkOption DataLinkOption { get; set; }
        public UpdateOption UpdateOption { get; set; }
        public DateTime UpdateTime { get; private set; }
        /// <summary>
        /// Only stamps UpdateTime here; no data is read from or written to the source, and
        /// GetTargets is always empty.
        /// </summary>
        public void Update(UpdateDirection direction, UpdateOption option) { UpdateTime = DateTime.Now; }
        public ObjectIdCollection GetTargets() => new ObjectIdCollection();
    }
    [Flags] public enum DataLinkOption { None = 0, PersistCache = 1 }

    [Serializable]
    public class DataLinkManager
    {
        private readonly Dictionary<string, ObjectId> _links = new Dictionary<string, ObjectId>(StringComparer.OrdinalIgnoreCase);
        public int DataLinkCount => _links.Count;
        public ObjectId GetDataLink(string name) => _links.TryGetValue(name, out var id) ? id : ObjectId.Null;
        public ObjectIdCollection GetDataLink() => new ObjectIdCollection(_links.Values);
        /// <summary>
        /// The link is only recorded under its name, with a null name stored as an empty key; the
        /// object is not added to the database. The id it returns is whatever ObjectId the object
        /// already has, whereas AutoCAD adds the link and returns its new id.
        /// </summary>
        public ObjectId AddDataLink(DataLink dataLink) { var id = dataLink.ObjectId; _links[dataLink.Name ?? ""] = id; return id; }
        public void RemoveDataLink(ObjectId id) { foreach (var k in _links.Where(kv => kv.Value == id).Select(kv => kv.Key).ToList()) _links.Remove(k); }
        /// <summary>
        /// Updates nothing here and just returns the number of links recorded.
        /// </summary>
        public int Update(UpdateDirection direction, UpdateOption option) => _links.Count;
    }
}
