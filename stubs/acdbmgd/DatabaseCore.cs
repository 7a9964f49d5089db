// Stand-in for acdbmgd.dll, namespace Autodesk.AutoCAD.DatabaseServices (AutoCAD managed API):
// the in-memory drawing database, object ids and handles, database-resident objects and transactions.
// A Database keeps its objects in memory and SaveAs/ReadDwgFile write and read them as a serialized
// file of this stand-in's own format (not the DWG format).
using System;
using System.Collections;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Runtime.Serialization.Formatters.Binary;
using Autodesk.AutoCAD.Geometry;
using Autodesk.AutoCAD.Runtime;
using Autodesk.AutoCAD.GraphicsInterface;
using AcException = Autodesk.AutoCAD.Runtime.Exception;

[assembly: System.Runtime.CompilerServices.InternalsVisibleTo("accoremgd")]
[assembly: System.Runtime.CompilerServices.InternalsVisibleTo("acmgd")]
[assembly: System.Runtime.CompilerServices.InternalsVisibleTo("AecBaseMgd")]
[assembly: System.Runtime.CompilerServices.InternalsVisibleTo("AecArchMgd")]
[assembly: System.Runtime.CompilerServices.InternalsVisibleTo("AecProjectBaseMgd")]
[assembly: System.Runtime.CompilerServices.InternalsVisibleTo("AecStructureMgd")]

namespace Autodesk.AutoCAD.DatabaseServices
{
    public enum OpenMode { ForRead = 0, ForWrite = 1, ForNotify = 2 }
    public enum DwgVersion { Current = 33, Newest = 33, MC0To0 = 0, AC1015 = 23, AC1800 = 25, AC1021 = 27, AC1024 = 29, AC1027 = 31, AC1032 = 33 }
    public enum FileOpenMode { OpenForReadAndReadShare = 1, OpenForReadAndWriteNoShare = 2, OpenForReadAndAllShare = 3, OpenTryForReadShare = 4, OpenForReadAndWriteShare = 5 }
    public enum SaveType { Unknown = -1, Save = 0, R12 = 1 }
    public enum DuplicateRecordCloning { NotApplicable = 0, Ignore = 1, Replace = 2, XrefMangleName = 3, MangleName = 4, Merge = 5, MustBeUnique = 6 }

    [Serializable]
    public struct Handle : IComparable<Handle>
    {
        public Handle(long value) { Value = value; }
        public long Value { get; }
        public override string ToString() => Value.ToString("X");
        public override bool Equals(object obj) => obj is Handle h && h.Value == Value;
        public override int GetHashCode() => Value.GetHashCode();
        public static bool operator ==(Handle a, Handle b) => a.Value == b.Value;
        public static bool operator !=(Handle a, Handle b) => a.Value != b.Value;
        public int CompareTo(Handle other) => Value.CompareTo(other.Value);
        public static implicit operator long(Handle h) => h.Value;
    }

    /// <summary>Identifies one object of a database; points at the in-memory object itself.</summary>
    [Serializable]
    public struct ObjectId : IComparable<ObjectId>
    {
        private readonly DBObject _obj;
        internal ObjectId(DBObject obj) { _obj = obj; }
        internal DBObject Object => _obj;
        public static ObjectId Null => default(ObjectId);
        public bool IsNull => _obj == null;
        public bool IsValid => _obj != null && _obj.Database != null;
        public bool IsErased => _obj != null && _obj.IsErased;
        /// <summary>
        /// IsEffectivelyErased only checks this object's own erased flag in this stub, while in
        /// AutoCAD it is also true when an owner of the object is erased.
        /// </summary>
        public bool IsEffectivelyErased => IsErased;
        public bool IsResident => _obj != null;
        public bool IsWellBehaved => IsValid && !IsErased;
        public Database Database => _obj?.Database;
        public Handle Handle => _obj == null ? new Handle(0) : _obj.Handle;
        public RXClass ObjectClass => _obj == null ? null : RXClass.GetClass(_obj.GetType());
        /// <summary>
        /// OldIdPtr gives the handle value as a pointer in this stub, unlike AutoCAD, where it is
        /// the address of the native object id.
        /// </summary>
        public IntPtr OldIdPtr => new IntPtr(Handle.Value);
        public DBObject GetObject(OpenMode mode) => GetObject(mode, false, false);
        public DBObject GetObject(OpenMode mode, bool openErased) => GetObject(mode, openErased, false);
        public DBObject GetObject(OpenMode mode, bool openErased, bool forceOpenOnLockedLayer)
        {
            if (_obj == null) throw new AcException(ErrorStatus.NullObjectId);
            var tm = _obj.Database?.TransactionManager;
            var top = tm?.TopTransaction;
            if (top != null) return top.GetObject(this, mode, openErased, forceOpenOnLockedLayer);
            // With no active transaction, this stub opens the object directly and returns it.
            // AutoCAD's ObjectId.GetObject goes through the database's TransactionManager instead
            // and fails with eNoActiveTransactions when no transaction is open.
            if (_obj.IsErased && !openErased) throw new AcException(ErrorStatus.WasErased);
            _obj.SetOpenMode(mode);
            return _obj;
        }
        public int CompareTo(ObjectId other) => Handle.Value.CompareTo(other.Handle.Value);
        public override bool Equals(object obj) => obj is ObjectId id && ReferenceEquals(id._obj, _obj);
        public override int GetHashCode() => _obj == null ? 0 : System.Runtime.CompilerServices.RuntimeHelpers.GetHashCode(_obj);
        public static bool operator ==(ObjectId a, ObjectId b) => ReferenceEquals(a._obj, b._obj);
        public static bool operator !=(ObjectId a, ObjectId b) => !ReferenceEquals(a._obj, b._obj);
        public static bool operator <(ObjectId a, ObjectId b) => a.CompareTo(b) < 0;
        public static bool operator >(ObjectId a, ObjectId b) => a.CompareTo(b) > 0;
        public override string ToString() => "(" + Handle.Value + ")";
    }

    [Serializable]
    public class ObjectIdCollection : IEnumerable<ObjectId>, IList
    {
        private readonly List<ObjectId> _ids = new List<ObjectId>();
        public ObjectIdCollection() { }
        public ObjectIdCollection(ObjectId[] ids) { _ids.AddRange(ids); }
        public ObjectIdCollection(IEnumerable<ObjectId> ids) { _ids.AddRange(ids); }
        public ObjectId this[int index] { get => _ids[index]; set => _ids[index] = value; }
        public int Count => _ids.Count;
        public int Add(ObjectId id) { _ids.Add(id); return _ids.Count - 1; }
        public void Remove(ObjectId id) { _ids.Remove(id); }
        public void RemoveAt(int index) { _ids.RemoveAt(index); }
        public bool Contains(ObjectId id) => _ids.Contains(id);
        public int IndexOf(ObjectId id) => _ids.IndexOf(id);
        public void Insert(int index, ObjectId id) { _ids.Insert(index, id); }
        public void Clear() { _ids.Clear(); }
        public void CopyTo(ObjectId[] array, int index) { _ids.CopyTo(array, index); }
        public ObjectId[] ToArray() => _ids.ToArray();
        public IEnumerator<ObjectId> GetEnumerator() => _ids.GetEnumerator();
        IEnumerator IEnumerable.GetEnumerator() => _ids.GetEnumerator();
        object IList.this[int index] { get => _ids[index]; set => _ids[index] = (ObjectId)value; }
        bool IList.IsReadOnly => false;
        bool IList.IsFixedSize => false;
        int IList.Add(object value) => Add((ObjectId)value);
        bool IList.Contains(object value) => value is ObjectId id && Contains(id);
        int IList.IndexOf(object value) => value is ObjectId id ? IndexOf(id) : -1;
        void IList.Insert(int index, object value) => Insert(index, (ObjectId)value);
        void IList.Remove(object value) { if (value is ObjectId id) Remove(id); }
        bool ICollection.IsSynchronized => false;
        object ICollection.SyncRoot => this;
        void ICollection.CopyTo(Array array, int index) => ((ICollection)_ids).CopyTo(array, index);
    }

    public class DBObjectCollection : System.Collections.ObjectModel.Collection<DBObject>, IDisposable
    {
        public new int Add(DBObject obj) { base.Add(obj); return Count - 1; }
        public void Dispose() { }
    }

    [Serializable]
    public sealed class IdPair
    {
        public IdPair(ObjectId key, ObjectId value, bool isCloned) { Key = key; Value = value; IsCloned = isCloned; }
        public ObjectId Key { get; }
        public ObjectId Value { get; }
        public bool IsCloned { get; }
        /// <summary>
        /// IsPrimary is fixed at true in this stub, whereas AutoCAD reports whether the pair came
        /// from a primary object of the clone operation.
        /// </summary>
        public bool IsPrimary => true;
    }

    public sealed class IdMapping : IEnumerable<IdPair>, IDisposable
    {
        private readonly Dictionary<ObjectId, IdPair> _pairs = new Dictionary<ObjectId, IdPair>();
        public IdPair this[ObjectId key] => _pairs[key];
        public bool Contains(ObjectId key) => _pairs.ContainsKey(key);
        public void Add(IdPair pair) { _pairs[pair.Key] = pair; }
        public int Count => _pairs.Count;
        public Database DestinationDatabase { get; internal set; }
        public IEnumerator<IdPair> GetEnumerator() => _pairs.Values.GetEnumerator();
        IEnumerator IEnumerable.GetEnumerator() => GetEnumerator();
        public void Dispose() { }
    }

    public class ObjectEventArgs : EventArgs
    {
        public ObjectEventArgs(DBObject obj) { DBObject = obj; }
        public DBObject DBObject { get; }
    }
    public delegate void ObjectEventHandler(object sender, ObjectEventArgs e);

    /// <summary>Base of every database-resident object.</summary>
    [Serializable]
    public class DBObject : Drawable
    {
        internal Database _db;
        internal long _handle;
        internal ObjectId _ownerId;
        internal ObjectId _extDict;
        internal bool _erased;
        internal ResultBuffer _xdata;
        [NonSerialized] internal OpenMode? _openMode;
        [NonSerialized] internal bool _isNew;

        [field: NonSerialized] public event ObjectEventHandler Modified;
        [field: NonSerialized] public event EventHandler Erased;

        public Database Database => _db;
        public ObjectId ObjectId => _db == null ? ObjectId.Null : new ObjectId(this);
        public override ObjectId Id => ObjectId;
        public Handle Handle => new Handle(_handle);
        public ObjectId OwnerId { get => _ownerId; set => _ownerId = value; }
        public ObjectId ExtensionDictionary => _extDict;
        public bool IsErased => _erased;
        public bool IsNewObject => _isNew;
        public bool IsWriteEnabled => _openMode == OpenMode.ForWrite;
        public bool IsReadEnabled => _openMode.HasValue;
        public bool IsNotifyEnabled => _openMode == OpenMode.ForNotify;
        /// <summary>
        /// IsModified only mirrors the write-open state here; AutoCAD reports whether the object
        /// was actually changed.
        /// </summary>
        public bool IsModified => IsWriteEnabled;
        /// <summary>
        /// IsUndoing, IsAProxy and HasSaveVersionOverride are fixed at false in this stub, whereas
        /// AutoCAD reports the object's real undo, proxy and save-version state.
        /// </summary>
        public bool IsUndoing => false;
        public bool IsAProxy => false;
        public bool IsTransactionResident => _openMode.HasValue;
        public override bool IsPersistent => _db != null;
        public bool HasSaveVersionOverride => false;
        public AnnotativeStates Annotative { get; set; } = AnnotativeStates.NotApplicable;
        public virtual ResultBuffer XData
        {
            get => _xdata == null ? null : new ResultBuffer(_xdata.AsArray());
            set => _xdata = value == null ? null : new ResultBuffer(value.AsArray());
        }
        public ResultBuffer GetXDataForApplication(string applicationName)
        {
            if (_xdata == null) return null;
            var all = _xdata.AsArray();
            var found = new List<TypedValue>();
            bool inside = false;
            foreach (var tv in all)
            {
                if (tv.TypeCode == (short)DxfCode.ExtendedDataRegAppName) { inside = string.Equals(tv.Value as string, applicationName, StringComparison.OrdinalIgnoreCase); if (inside) found.Add(tv); continue; }
                if (inside) found.Add(tv);
            }
            return found.Count == 0 ? null : new ResultBuffer(found.ToArray());
        }

        internal void SetOpenMode(OpenMode mode)
        {
            if (_openMode == null || mode == OpenMode.ForWrite) _openMode = mode;
        }
        public void UpgradeOpen() { _openMode = OpenMode.ForWrite; }
        public void DowngradeOpen() { _openMode = OpenMode.ForRead; }
        public void UpgradeFromNotify() { _openMode = OpenMode.ForWrite; }
        /// <summary>
        /// The wasWritable argument is ignored in this stub.
        /// </summary>
        public void DowngradeToNotify(bool wasWritable) { _openMode = OpenMode.ForNotify; }
        public void Close() { _openMode = null; }
        public void Cancel() { _openMode = null; }
        protected override void DeleteUnmanagedObject() { }

        public void CreateExtensionDictionary()
        {
            if (_db == null) throw new AcException(ErrorStatus.NoDatabase);
            if (!_extDict.IsNull && !_extDict.IsErased) return;
            var d = new DBDictionary();
            _db.AddObject(d, ObjectId);
            _extDict = d.ObjectId;
        }
        public void ReleaseExtensionDictionary()
        {
            if (_extDict.IsNull) return;
            var d = (DBDictionary)_extDict.Object;
            if (d.Count > 0) throw new AcException(ErrorStatus.ContainerNotEmpty);
            d._erased = true;
            _extDict = ObjectId.Null;
        }

        public void Erase() { Erase(true); }
        /// <summary>
        /// This stub only requires the object to be in a database and never checks the open mode.
        /// AutoCAD throws eNotOpenForWrite when Erase is called on an object that is not open for
        /// write.
        /// </summary>
        public virtual void Erase(bool erasing)
        {
            if (_db == null) throw new AcException(ErrorStatus.NotInDatabase);
            if (_erased == erasing) return;
            _erased = erasing;
            if (erasing) Erased?.Invoke(this, EventArgs.Empty);
        }

        /// <summary>
        /// SwapIdWith and HandOverTo have empty bodies in this stub. In AutoCAD they exchange or
        /// pass on the object's identity, so ids, xdata and extension dictionaries stay where they
        /// were here.
        /// </summary>
        public void SwapIdWith(ObjectId otherId, bool swapXdata, bool swapExtDict) { }
        public void HandOverTo(DBObject newObject, bool keepXData, bool keepExtDict) { }
        public virtual DBObject DeepClone(DBObject owner, IdMapping idMap, bool isPrimary)
        {
            var c = ObjectState.Copy(this);
            c._db = null; c._handle = 0; c._extDict = ObjectId.Null;
            return c;
        }
        public void RecordGraphicsModified(bool setModified) { Modified?.Invoke(this, new ObjectEventArgs(this)); }
        /// <summary>
        /// Both asserts do nothing in this stub, whereas AutoCAD throws (eNotOpenForWrite or
        /// eNotOpenForRead) when the object is not open in the required mode.
        /// </summary>
        public void AssertWriteEnabled() { }
        public void AssertReadEnabled() { }
        public override object Clone()
        {
            var c = ObjectState.Copy(this);
            c._db = null; c._handle = 0; c._ownerId = ObjectId.Null; c._extDict = ObjectId.Null; c._erased = false;
            return c;
        }
        internal void RaiseModified() { Modified?.Invoke(this, new ObjectEventArgs(this)); }
    }

    /// <summary>Copies and restores the fields of an object (used by Transaction.Abort and Clone).</summary>
    internal static class ObjectState
    {
        private static IEnumerable<FieldInfo> Fields(Type t)
        {
            for (; t != null && t != typeof(object); t = t.BaseType)
                foreach (var f in t.GetFields(BindingFlags.Instance | BindingFlags.Public | BindingFlags.NonPublic | BindingFlags.DeclaredOnly))
                    if (!f.IsNotSerialized && !typeof(Delegate).IsAssignableFrom(f.FieldType)) yield return f;
        }
        private static object CopyValue(object v)
        {
            if (v == null) return null;
            if (v is Array a) return a.Clone();
            if (v is ResultBuffer rb) return new ResultBuffer(rb.AsArray());
            var t = v.GetType();
            if (t.IsGenericType)
            {
                var g = t.GetGenericTypeDefinition();
                if (g == typeof(List<>) || g == typeof(Dictionary<,>) || g == typeof(SortedDictionary<,>))
                    return Activator.CreateInstance(t, v);
            }
            if (v is ICloneableState cs) return cs.CloneState();
            return v;
        }
        public static Dictionary<FieldInfo, object> Capture(object o) => Fields(o.GetType()).ToDictionary(f => f, f => CopyValue(f.GetValue(o)));
        public static void Restore(object o, Dictionary<FieldInfo, object> state) { foreach (var kv in state) kv.Key.SetValue(o, CopyValue(kv.Value)); }
        public static T Copy<T>(T o) where T : class
        {
            var c = (T)System.Runtime.Serialization.FormatterServices.GetUninitializedObject(o.GetType());
            foreach (var f in Fields(o.GetType())) f.SetValue(c, CopyValue(f.GetValue(o)));
            return c;
        }
    }

    internal interface ICloneableState { object CloneState(); }

    public class TransactionManager : RXObject
    {
        private readonly Database _db;
        internal List<Transaction> _stack => _db.TxStack;
        protected internal TransactionManager(Database db) { _db = db; }
        public Database Database => _db;
        public virtual Transaction StartTransaction() { var t = new Transaction(this); _stack.Add(t); return t; }
        /// <summary>
        /// This stub returns an ordinary Transaction, while AutoCAD returns an OpenCloseTransaction
        /// that opens and closes objects directly instead of tracking them.
        /// </summary>
        public virtual Transaction StartOpenCloseTransaction() => StartTransaction();
        public Transaction TopTransaction => _stack.Count == 0 ? null : _stack[_stack.Count - 1];
        public int NumberOfActiveTransactions => _stack.Count;
        public DBObject GetObject(ObjectId id, OpenMode mode) => GetObject(id, mode, false, false);
        public DBObject GetObject(ObjectId id, OpenMode mode, bool openErased) => GetObject(id, mode, openErased, false);
        public DBObject GetObject(ObjectId id, OpenMode mode, bool openErased, bool forceOpenOnLockedLayer)
        {
            // This stub reports a missing transaction as NoDocument, where AutoCAD reports
            // eNoActiveTransactions.
            var top = TopTransaction ?? throw new AcException(ErrorStatus.NoDocument, "No transaction is active.");
            return top.GetObject(id, mode, openErased, forceOpenOnLockedLayer);
        }
        /// <summary>
        /// With no active transaction, this stub silently ignores the call.
        /// </summary>
        public void AddNewlyCreatedDBObject(DBObject obj, bool add) { TopTransaction?.AddNewlyCreatedDBObject(obj, add); }
        /// <summary>
        /// The three graphics-flush methods have empty bodies in this stub, so nothing is redrawn.
        /// </summary>
        public void QueueForGraphicsFlush() { }
        public void FlushGraphics() { }
        public void EnableGraphicsFlush(bool doEnable) { }
        internal void Remove(Transaction t) { _stack.Remove(t); }
        internal void Created(DBObject obj) { TopTransaction?._created.Add(obj); }
    }

    /// <summary>Opens objects; Abort (or Dispose without Commit) puts back what it opened for write and removes what was created.</summary>
    public class Transaction : RXObject
    {
        private readonly TransactionManager _tm;
        internal readonly Dictionary<DBObject, Dictionary<FieldInfo, object>> _saved = new Dictionary<DBObject, Dictionary<FieldInfo, object>>();
        internal readonly List<DBObject> _created = new List<DBObject>();
        internal readonly HashSet<DBObject> _opened = new HashSet<DBObject>();
        private bool _ended;
        internal Transaction(TransactionManager tm) { _tm = tm; }
        public TransactionManager TransactionManager => _tm;
        public bool IsCommitted { get; private set; }
        public bool IsAborted { get; private set; }

        public DBObject GetObject(ObjectId id, OpenMode mode) => GetObject(id, mode, false, false);
        public DBObject GetObject(ObjectId id, OpenMode mode, bool openErased) => GetObject(id, mode, openErased, false);
        public virtual DBObject GetObject(ObjectId id, OpenMode mode, bool openErased, bool forceOpenOnLockedLayer)
        {
            var o = id.Object;
            if (o == null) throw new AcException(ErrorStatus.NullObjectId);
            if (o.IsErased && !openErased) throw new AcException(ErrorStatus.WasErased);
            if (mode == OpenMode.ForWrite) Save(o);
            o.SetOpenMode(mode);
            _opened.Add(o);
            return o;
        }
        internal void Save(DBObject o)
        {
            if (_saved.ContainsKey(o) || _created.Contains(o)) return;
            _saved[o] = ObjectState.Capture(o);
        }
        public void AddNewlyCreatedDBObject(DBObject obj, bool add)
        {
            if (obj == null) throw new AcException(ErrorStatus.NullObjectPointer);
            if (add)
            {
                if (obj._db == null) throw new AcException(ErrorStatus.NotInDatabase);
                if (!_created.Contains(obj)) _created.Add(obj);
                obj._openMode = OpenMode.ForWrite;
                _opened.Add(obj);
            }
            else _created.Remove(obj);
        }
        public void Commit()
        {
            if (_ended) throw new AcException(ErrorStatus.InvalidContext, "Transaction already ended.");
            _ended = true; IsCommitted = true;
            _tm.Remove(this);
            var outer = _tm.TopTransaction;
            if (outer != null)
            {
                foreach (var kv in _saved) if (!outer._saved.ContainsKey(kv.Key) && !outer._created.Contains(kv.Key)) outer._saved[kv.Key] = kv.Value;
                outer._created.AddRange(_created);
                foreach (var o in _opened) outer._opened.Add(o);
            }
            else
            {
                if (_saved.Count > 0 || _created.Count > 0) _tm.Database.Modified = true;
                foreach (var o in _opened) { o._openMode = null; o._isNew = false; }
                foreach (var o in _created) { o._openMode = null; o._isNew = false; }
            }
            foreach (var o in _saved.Keys) o.RaiseModified();
        }
        public void Abort()
        {
            if (_ended) return;
            _ended = true; IsAborted = true;
            _tm.Remove(this);
            foreach (var kv in _saved) ObjectState.Restore(kv.Key, kv.Value);
            foreach (var o in _created) o._db?.RemoveObject(o);
            foreach (var o in _opened) o._openMode = null;
        }
        protected override void DeleteUnmanagedObject() { if (!_ended) Abort(); }
    }

    public enum AnnotativeStates { NotApplicable = 0, False = 1, True = 2 }

    public static class HostApplicationServices
    {
        private static Database _working;
        /// <summary>The database commands work on (the active document's, else a new default drawing).</summary>
        public static Database WorkingDatabase
        {
            get => _working ?? (_working = new Database(true, true));
            set => _working = value;
        }
        public static HostApplicationServicesCurrent Current { get; } = new HostApplicationServicesCurrent();
        public static bool ProgramInitialized => true;
    }

    public sealed class HostApplicationServicesCurrent
    {
        /// <summary>
        /// This stub only checks whether the given path exists and ignores the database and hint.
        /// AutoCAD also searches the drawing's folder and the support paths before reporting the
        /// file as not found.
        /// </summary>
        public string FindFile(string fileName, Database database, FindFileHint hint) =>
            File.Exists(fileName) ? fileName : throw new AcException(ErrorStatus.FileNotFound);
        /// <summary>
        /// Both registry root keys are fixed strings in this stub, unlike AutoCAD, where they
        /// depend on the installed product and release.
        /// </summary>
        public string UserRegistryProductRootKey => @"Software\Autodesk\AutoCAD\Stand-in";
        public string MachineRegistryProductRootKey => @"Software\Autodesk\AutoCAD\Stand-in";
    }

    public enum FindFileHint { Default = 0, FontFile, CompiledShapeFile, TrueTypeFontFile, EmbeddedImageFile, XRefDrawing, PatternFile, ArxApplication, FontMapFile }

    public static class SymbolUtilityServices
    {
        public static ObjectId GetBlockModelSpaceId(Database db) => db.ModelSpaceId;
        public static ObjectId GetBlockPaperSpaceId(Database db) => db.PaperSpaceId;
        public static ObjectId GetLayerZeroId(Database db) => db.LayerZero;
        public static ObjectId GetLinetypeContinuousId(Database db) => db.ContinuousLinetype;
        public static ObjectId GetLinetypeByLayerId(Database db) => db.ByLayerLinetype;
        public static ObjectId GetLinetypeByBlockId(Database db) => db.ByBlockLinetype;
        public static ObjectId GetTextStyleStandardId(Database db) => db.StandardTextStyle;
        public static string BlockModelSpaceName => BlockTableRecord.ModelSpace;
        public static string BlockPaperSpaceName => BlockTableRecord.PaperSpace;
        public static string LayerZeroName => "0";
        public static string LinetypeContinuousName => "Continuous";
        public static bool IsBlockModelSpaceName(string name) => string.Equals(name, BlockTableRecord.ModelSpace, StringComparison.OrdinalIgnoreCase);
        public static bool IsBlockPaperSpaceName(string name) => name != null && name.StartsWith("*Paper_Space", StringComparison.OrdinalIgnoreCase);
        public static bool IsLayerZeroName(string name) => name == "0";
        public static void ValidateSymbolName(string name, bool allowVerticalBar)
        {
            if (!IsValidSymbolName(name, allowVerticalBar)) throw new AcException(ErrorStatus.InvalidSymbolTableName);
        }
        public static bool IsValidSymbolName(string name, bool allowVerticalBar) =>
            !string.IsNullOrEmpty(name) && name.IndexOfAny((allowVerticalBar ? "<>/\\\":;?*=`" : "<>/\\\":;?*|=`").ToCharArray()) < 0;
        public static string RepairSymbolName(string name, bool allowVerticalBar)
        {
            foreach (var c in (allowVerticalBar ? "<>/\\\":;?*=`" : "<>/\\\":;?*|=`")) name = name.Replace(c, '_');
            return name;
        }
    }
}
