// Stand-in for acdbmgd.dll, namespace Autodesk.AutoCAD.DatabaseServices (AutoCAD managed API):
// dictionaries, Xrecords with their ResultBuffer data, DXF codes, groups, layouts and styles kept in dictionaries.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using Autodesk.AutoCAD.Geometry;
using Autodesk.AutoCAD.Runtime;
using AcException = Autodesk.AutoCAD.Runtime.Exception;

namespace Autodesk.AutoCAD.DatabaseServices
{
    public enum DxfCode
    {
        Invalid = -9999, XDictionary = -6, PReactors = -5, Operator = -4, XDataStart = -3, FirstEntityId = -2, HeaderId = -2, End = -1,
        Start = 0, Text = 1, XRefPath = 1, ShapeName = 2, BlockName = 2, AttributeTag = 2, SymbolTableName = 2, MlineStyleName = 2,
        SymbolTableRecordName = 2, AttributePrompt = 3, DimStyleName = 3, LinetypeProse = 3, TextFontFile = 3, Description = 3,
        DimPostString = 3, TextBigFontFile = 4, DimensionAlternativePrefixSuffix = 4, CLShapeName = 4, SymbolTableRecordComments = 4,
        Handle = 5, DimensionBlock = 5, LinetypeName = 6, DimBlk1 = 6, TextStyleName = 7, DimBlk2 = 7, LayerName = 8, CLShapeText = 9,
        XCoordinate = 10, YCoordinate = 20, ZCoordinate = 30, Elevation = 38, Thickness = 39, Real = 40, TxtSize = 40,
        ViewportHeight = 40, TxtStyleXScale = 41, ViewWidth = 41, ViewportAspect = 41, TxtStylePSize = 42, ViewLensLength = 42,
        ViewFrontClip = 43, ViewBackClip = 44, ShapeXOffset = 44, ShapeYOffset = 45, ViewHeight = 45, ShapeScale = 46,
        PixelScale = 47, LinetypeScale = 48, DashLength = 49, Angle = 50, ViewportSnapAngle = 50, ViewportTwist = 51,
        Visibility = 60, LayerLinetype = 61, Color = 62, HasSubentities = 66, ViewportVisibility = 67, ViewportActive = 68,
        ViewportNumber = 69, Int16 = 70, ViewMode = 71, CircleSides = 72, ViewportZoom = 73, ViewportIcon = 74, ViewportSnap = 75,
        ViewportGrid = 76, ViewportSnapStyle = 77, ViewportSnapPair = 78, RegAppFlags = 71, TxtStyleFlags = 71, LinetypeAlign = 72,
        LinetypePdc = 73, Int32 = 90, Subclass = 100, EmbeddedObjectStart = 101, ControlString = 102, DimVarHandle = 105,
        UcsOrg = 110, UcsOrientationX = 111, UcsOrientationY = 112, Real2 = 140, Int64 = 160, Int8 = 280, Bool = 290,
        RenderMode = 281, BinaryChunk = 310, ArbitraryHandle = 320, SoftPointerId = 330, HardPointerId = 340,
        SoftOwnershipId = 350, HardOwnershipId = 360, LineWeight = 370, PlotStyleNameType = 380, PlotStyleNameId = 390,
        ExtendedInt16 = 400, LayoutName = 410, ColorRgb = 420, ColorName = 430, Alpha = 440, GradientObjType = 450,
        ExtendedDataAsciiString = 1000, ExtendedDataRegAppName = 1001, ExtendedDataControlString = 1002,
        ExtendedDataLayerName = 1003, ExtendedDataBinaryChunk = 1004, ExtendedDataHandle = 1005,
        ExtendedDataXCoordinate = 1010, ExtendedDataWorldXCoordinate = 1011, ExtendedDataWorldXDisp = 1012,
        ExtendedDataWorldXDir = 1013, ExtendedDataYCoordinate = 1020, ExtendedDataZCoordinate = 1030,
        ExtendedDataReal = 1040, ExtendedDataDist = 1041, ExtendedDataScale = 1042, ExtendedDataInteger16 = 1070,
        ExtendedDataInteger32 = 1071
    }

    [Serializable]
    public struct TypedValue
    {
        public TypedValue(int typeCode, object value) { TypeCode = (short)typeCode; Value = value; }
        public TypedValue(int typeCode) { TypeCode = (short)typeCode; Value = null; }
        public short TypeCode { get; }
        public object Value { get; }
        public override string ToString() => $"({TypeCode},{Value})";
        public override bool Equals(object obj) => obj is TypedValue t && t.TypeCode == TypeCode && Equals(t.Value, Value);
        public override int GetHashCode() => TypeCode ^ (Value?.GetHashCode() ?? 0);
        public static bool operator ==(TypedValue a, TypedValue b) => a.Equals(b);
        public static bool operator !=(TypedValue a, TypedValue b) => !a.Equals(b);
    }

    [Serializable]
    public sealed class ResultBuffer : DisposableWrapper, IEnumerable
    {
        private readonly List<TypedValue> _values = new List<TypedValue>();
        public ResultBuffer() { }
        public ResultBuffer(params TypedValue[] values) { if (values != null) _values.AddRange(values); }
        public void Add(TypedValue value) => _values.Add(value);
        public void Add(object value) => _values.Add((TypedValue)value);
        public TypedValue[] AsArray() => _values.ToArray();
        public ResultBufferEnumerator GetEnumerator() => new ResultBufferEnumerator(_values);
        IEnumerator IEnumerable.GetEnumerator() => GetEnumerator();
        public override string ToString() => "(" + string.Join(",", _values) + ")";
        public override bool Equals(object obj) => obj is ResultBuffer rb && rb._values.SequenceEqual(_values);
        public override int GetHashCode() => _values.Count;
    }

    public sealed class ResultBufferEnumerator : IEnumerator
    {
        private readonly List<TypedValue> _values; private int _i = -1;
        internal ResultBufferEnumerator(List<TypedValue> values) { _values = values; }
        public TypedValue Current => _values[_i];
        object IEnumerator.Current => Current;
        public bool MoveNext() => ++_i < _values.Count;
        public void Reset() { _i = -1; }
    }

    [Serializable]
    public struct DBDictionaryEntry
    {
        public DBDictionaryEntry(string key, ObjectId value) { Key = key; Value = value; }
        public string Key { get; }
        public ObjectId Value { get; }
        public ObjectId m_value => Value;
    }

    /// <summary>Named entries (case-insensitive, kept in key order), each owning a database object.</summary>
    [Serializable]
    public class DBDictionary : DBObject, IEnumerable, IOwner
    {
        internal SortedDictionary<string, ObjectId> _entries = new SortedDictionary<string, ObjectId>(StringComparer.OrdinalIgnoreCase);

        public ObjectId SetAt(string searchKey, DBObject newValue)
        {
            if (newValue == null) throw new AcException(ErrorStatus.NullObjectPointer);
            if (Database == null) throw new AcException(ErrorStatus.NoDatabase);
            if (string.IsNullOrEmpty(searchKey)) throw new AcException(ErrorStatus.InvalidKey);
            if (searchKey == "*") searchKey = "*A" + (_entries.Count + 1);
            if (_entries.TryGetValue(searchKey, out var old) && old.Object != newValue && !old.IsErased) old.Object._erased = true;
            var id = newValue.Database == null ? Database.AddObject(newValue, ObjectId) : newValue.ObjectId;
            newValue._ownerId = ObjectId;
            _entries[searchKey] = id;
            return id;
        }
        public ObjectId GetAt(string entryName) =>
            _entries.TryGetValue(entryName, out var id) && !id.IsErased ? id : throw new AcException(ErrorStatus.KeyNotFound, entryName);
        public bool Contains(string entryName) => _entries.TryGetValue(entryName, out var id) && !id.IsErased;
        public bool Contains(ObjectId id) => !id.IsErased && _entries.ContainsValue(id);
        public ObjectId Remove(string key)
        {
            if (!_entries.TryGetValue(key, out var id)) throw new AcException(ErrorStatus.KeyNotFound, key);
            _entries.Remove(key);
            return id;
        }
        public void Remove(ObjectId id)
        {
            var key = _entries.FirstOrDefault(kv => kv.Value == id).Key;
            if (key == null) throw new AcException(ErrorStatus.KeyNotFound);
            _entries.Remove(key);
        }
        public string NameAt(ObjectId id) => _entries.FirstOrDefault(kv => kv.Value == id).Key;
        public void SetName(string oldName, string newName)
        {
            var id = Remove(oldName);
            _entries[newName] = id;
        }
        void IOwner.Forget(ObjectId id) { var k = NameAt(id); if (k != null) _entries.Remove(k); }
        public int Count => _entries.Count(kv => !kv.Value.IsErased);
        public bool TreatElementsAsHard { get; set; }
        public DictionaryMergeStyle MergeStyle { get; set; }
        // As in AutoCAD, the dictionary is a non-generic IEnumerable of DBDictionaryEntry, so LINQ's
        // Contains is no candidate beside the dictionary's own.
        public IEnumerator GetEnumerator() =>
            _entries.Where(kv => !kv.Value.IsErased).Select(kv => new DBDictionaryEntry(kv.Key, kv.Value)).ToList().GetEnumerator();
        /// <summary>
        /// The clone starts with no entries in this stub, unlike AutoCAD, where deep cloning a
        /// dictionary also clones the objects it owns.
        /// </summary>
        public override DBObject DeepClone(DBObject owner, IdMapping idMap, bool isPrimary)
        {
            var c = (DBDictionary)base.DeepClone(owner, idMap, isPrimary);
            c._entries = new SortedDictionary<string, ObjectId>(StringComparer.OrdinalIgnoreCase);
            return c;
        }
    }

    public enum DictionaryMergeStyle { DoNotMerge = 0, Replace = 1, MergeKeepExisting = 2, MangleName = 3, Unique = 4 }

    [Serializable]
    public class DBDictionaryWithDefault : DBDictionary
    {
        public ObjectId DefaultId { get; set; }
    }

    /// <summary>Keeps a copy of the ResultBuffer it is given.</summary>
    [Serializable]
    public class Xrecord : DBObject
    {
        private ResultBuffer _data;
        public ResultBuffer Data
        {
            get => _data == null ? null : new ResultBuffer(_data.AsArray());
            set => _data = value == null ? null : new ResultBuffer(value.AsArray());
        }
        public bool XlateReferences { get; set; } = true;
        public DictionaryMergeStyle MergeStyle { get; set; }
        public ResultBuffer GetFromRbChain() => Data;
    }

    [Serializable]
    public class Group : DBObject
    {
        internal List<ObjectId> _ids = new List<ObjectId>();
        public Group() { }
        public Group(string description, bool selectable) { Description = description; Selectable = selectable; }
        public string Name { get; set; } = "";
        public string Description { get; set; } = "";
        public bool Selectable { get; set; } = true;
        public bool IsAnonymous => Name.StartsWith("*");
        public int NumEntities => _ids.Count;
        public void Append(ObjectId id) { if (!_ids.Contains(id)) _ids.Add(id); }
        public void Append(ObjectIdCollection ids) { foreach (var id in ids) Append(id); }
        public void Remove(ObjectId id) => _ids.Remove(id);
        public void Clear() => _ids.Clear();
        public bool Has(Entity entity) => _ids.Contains(entity.ObjectId);
        public ObjectId[] GetAllEntityIds() => _ids.ToArray();
        public void SetVisibility(bool visible)
        {
            foreach (var id in _ids) if (id.Object is Entity e) e.Visible = visible;
        }
        public void SetLayer(string newLayer) { foreach (var id in _ids) if (id.Object is Entity e) e.Layer = newLayer; }
        public void SetLayer(ObjectId newLayer) { foreach (var id in _ids) if (id.Object is Entity e) e.LayerId = newLayer; }
        public void SetColorIndex(int colorIndex) { foreach (var id in _ids) if (id.Object is Entity e) e.ColorIndex = colorIndex; }
    }

    [Serializable]
    public class PlotSettings : DBObject
    {
        public PlotSettings() { }
        public PlotSettings(bool modelType) { ModelType = modelType; }
        public string PlotSettingsName { get; set; } = "";
        public bool ModelType { get; set; }
        public string PlotConfigurationName { get; set; } = "None";
        public string CanonicalMediaName { get; set; } = "";
        public string CurrentStyleSheet { get; set; } = "";
        public PlotRotation PlotRotation { get; set; }
        public PlotType PlotType { get; set; } = PlotType.Layout;
        public bool PlotCentered { get; set; }
        public bool UseStandardScale { get; set; } = true;
        public StdScaleType StdScaleType { get; set; } = StdScaleType.StdScale1To1;
        /// <summary>
        /// Always 1 in this stub, whatever StdScaleType holds; AutoCAD gives the ratio of the
        /// chosen standard scale.
        /// </summary>
        public double StdScale => 1;
        public Geometry.Point2d PlotPaperSize { get; set; } = new Geometry.Point2d(279.4, 215.9);
        public PlotPaperUnit PlotPaperUnits { get; set; } = PlotPaperUnit.Inches;
        /// <summary>
        /// Copies only the plot device, media, style sheet, rotation and plot type in this stub;
        /// AutoCAD's CopyFrom copies all the plot settings of the source.
        /// </summary>
        public void CopyFrom(RXObject other) { if (other is PlotSettings p) { PlotConfigurationName = p.PlotConfigurationName; CanonicalMediaName = p.CanonicalMediaName; CurrentStyleSheet = p.CurrentStyleSheet; PlotRotation = p.PlotRotation; PlotType = p.PlotType; } }
    }
    public enum PlotRotation { Degrees000 = 0, Degrees090 = 1, Degrees180 = 2, Degrees270 = 3 }
    public enum PlotType { Display = 0, Extents = 1, Limits = 2, View = 3, Window = 4, Layout = 5 }
    public enum PlotPaperUnit { Inches = 0, Millimeters = 1, Pixels = 2 }
    public enum StdScaleType { ScaleToFit = 0, StdScale1To1 = 16 }

    [Serializable]
    public class Layout : PlotSettings
    {
        private string _layoutName = "";
        public Layout() : base(false) { }
        /// <summary>Renaming a layout renames its entry in the layout dictionary.</summary>
        public string LayoutName
        {
            get => _layoutName;
            set
            {
                if (OwnerId.Object is DBDictionary d && d.NameAt(ObjectId) is string old && old != value) d.SetName(old, value);
                _layoutName = value ?? "";
            }
        }
        public int TabOrder { get; set; }
        public bool TabSelected { get; set; }
        public ObjectId BlockTableRecordId { get; set; }
        /// <summary>
        /// Limits2 and Extents give fixed values (12 by 9) in this stub, whatever the layout holds;
        /// AutoCAD reports the layout's own limits and extents.
        /// </summary>
        public Geometry.Point2d Limits2 => new Geometry.Point2d(12, 9);
        public Extents3d Extents => new Extents3d(Geometry.Point3d.Origin, new Geometry.Point3d(12, 9, 0));
        public ObjectIdCollection GetViewports()
        {
            var ids = new ObjectIdCollection();
            if (BlockTableRecordId.Object is BlockTableRecord btr) foreach (var id in btr) if (id.Object is Viewport) ids.Add(id);
            return ids;
        }
        /// <summary>
        /// Does nothing in this stub; AutoCAD's Initialize gives a layout its default viewport when
        /// it has none.
        /// </summary>
        public void Initialize() { }
    }

    [Serializable]
    public class MLeaderStyle : DBObject
    {
        public string Name { get; set; } = "";
        public double TextHeight { get; set; } = 0.18;
        public double ArrowSize { get; set; } = 0.18;
        public double LandingGap { get; set; } = 0.09;
        public double DoglegLength { get; set; } = 0.36;
        public ObjectId TextStyleId { get; set; }
        public ContentType ContentType { get; set; } = ContentType.MTextContent;
        public LeaderType LeaderLineType { get; set; } = LeaderType.StraightLeader;
        public ObjectId PostMLeaderStyleToDb(Database db, string styleName)
        {
            var dict = (DBDictionary)db.MLeaderStyleDictionaryId.Object;
            Name = styleName;
            return dict.SetAt(styleName, this);
        }
    }

    [Serializable]
    public class DBVisualStyle : DBObject
    {
        public string Name { get; set; } = "";
        public string Description { get; set; } = "";
    }
}

namespace Autodesk.AutoCAD.DatabaseServices
{
    /// <summary>The working set of an in-place reference edit.</summary>
    [Serializable]
    public class LongTransaction : DBObject
    {
        internal HashSet<ObjectId> _workSet = new HashSet<ObjectId>();
        public ObjectId OriginBlockId { get; set; }
        public ObjectId DestinationBlockId { get; set; }
        public bool WorkSetHas(ObjectId id, bool includeErased) => _workSet.Contains(id) && (includeErased || !id.IsErased);
        public void AddToWorkSet(ObjectId id) => _workSet.Add(id);
        public void RemoveFromWorkSet(ObjectId id) => _workSet.Remove(id);
    }

    [Serializable]
    public abstract class UnderlayDefinition : DBObject
    {
        public string SourceFileName { get; set; } = "";
        public string ActiveFileName => SourceFileName;
        public string ItemName { get; set; } = "";
        public bool Loaded { get; private set; }
        /// <summary>
        /// Loaded only records whether the source file exists: the file is not read and the
        /// password is ignored, where AutoCAD loads the underlay from the file.
        /// </summary>
        public void Load(string password) { Loaded = System.IO.File.Exists(SourceFileName); }
        public void Unload() { Loaded = false; }
    }
    [Serializable] public class PdfDefinition : UnderlayDefinition { }
    [Serializable] public class DwfDefinition : UnderlayDefinition { }

    /// <summary>The layouts of the working database; CurrentLayout switches between model and paper space.</summary>
    public sealed class LayoutManager
    {
        public static LayoutManager Current { get; } = new LayoutManager();
        private static Database Db => HostApplicationServices.WorkingDatabase;
        private static DBDictionary Layouts => (DBDictionary)Db.LayoutDictionaryId.Object;
        public int LayoutCount => Layouts.Count;
        public bool LayoutExists(string name) => Layouts.Contains(name);
        public ObjectId GetLayoutId(string name) => Layouts.Contains(name) ? Layouts.GetAt(name) : ObjectId.Null;
        public string CurrentLayout
        {
            get => Db.TileMode ? "Model" : ((Layout)Db.CurrentLayoutId.Object)?.LayoutName ?? "Layout1";
            set
            {
                if (!Layouts.Contains(value)) throw new Runtime.Exception(Runtime.ErrorStatus.InvalidInput, value);
                var layout = (Layout)Layouts.GetAt(value).Object;
                Db.SetCurrentLayout(layout);
            }
        }
        public ObjectId CurrentLayoutId => GetLayoutId(CurrentLayout);
        public ObjectId CreateLayout(string newName)
        {
            if (Layouts.Contains(newName)) throw new Runtime.Exception(Runtime.ErrorStatus.DuplicateRecordName, newName);
            var btr = new BlockTableRecord { Name = "*Paper_Space" + Layouts.Count };
            var btrId = ((BlockTable)Db.BlockTableId.Object).Add(btr);
            var l = new Layout { TabOrder = Layouts.Count };
            var id = Layouts.SetAt(newName, l);
            l.LayoutName = newName;
            l.BlockTableRecordId = btrId;
            btr.LayoutId = id;
            return id;
        }
        public void DeleteLayout(string name)
        {
            if (!Layouts.Contains(name) || name == "Model") throw new Runtime.Exception(Runtime.ErrorStatus.InvalidInput, name);
            var id = Layouts.GetAt(name);
            Layouts.Remove(name);
            id.Object._erased = true;
        }
        public void RenameLayout(string oldName, string newName) => ((Layout)GetLayoutId(oldName).Object).LayoutName = newName;
        /// <summary>
        /// Makes an empty layout named newName in this stub; copyName is ignored and nothing is
        /// copied, unlike AutoCAD, which copies the named layout.
        /// </summary>
        public void CopyLayout(string copyName, string newName) => CreateLayout(newName);
        /// <summary>
        /// Ignores layout and tabOrder: an empty layout named copyName is made, where AutoCAD
        /// clones the given layout into the new one at that tab position.
        /// </summary>
        public void CloneLayout(Layout layout, string copyName, int tabOrder) => CreateLayout(copyName);
    }
}
