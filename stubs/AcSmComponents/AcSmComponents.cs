// Stand-in for the Sheet Set Manager COM library ACSMCOMPONENTSLib (the AcSmComponents interop assembly that
// ships with AutoCAD): in-memory sheet set databases holding subsets, sheets and sheet views, with the
// interface (IAcSm...) / coclass (AcSm...) hierarchy of the interop. Nothing is written to a .dst file.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;

namespace ACSMCOMPONENTSLib
{
    public enum AcSmLockStatus
    {
        AcSmLockStatus_UnLocked = 0, AcSmLockStatus_Locked_Local = 1, AcSmLockStatus_Locked_Remote = 2,
        AcSmLockStatus_Locked_ReadOnly = 4, AcSmLockStatus_Locked_NotConnected = 8, AcSmLockStatus_Locked_AccessDenied = 16
    }

    public interface IAcSmObjectId
    {
        string GetHandle();
        IAcSmDatabase GetDatabase();
        IAcSmPersist GetPersistObject();
        bool IsEqual(IAcSmObjectId id);
    }

    public interface IAcSmPersist
    {
        string GetTypeName();
        IAcSmPersist GetOwner();
        void SetOwner(IAcSmPersist owner);
        IAcSmDatabase GetDatabase();
        IAcSmObjectId GetObjectId();
        void InitNew(IAcSmPersist owner);
        bool GetIsDirty();
    }

    public interface IAcSmComponent : IAcSmPersist
    {
        string GetName();
        void SetName(string name);
        string GetDesc();
        void SetDesc(string desc);
    }

    public interface IAcSmEnumComponent
    {
        IAcSmComponent Next();
        void Reset();
    }

    public interface IAcSmFileReference : IAcSmPersist
    {
        string GetFileName();
        void SetFileName(string fileName);
        string ResolveFileName();
    }

    public interface IAcSmNamedAcDbObjectReference : IAcSmFileReference
    {
        string GetName();
        void SetName(string name);
    }

    public interface IAcSmAcDbLayoutReference : IAcSmNamedAcDbObjectReference { }
    public interface IAcSmAcDbViewReference : IAcSmNamedAcDbObjectReference { }

    public interface IAcSmSheetView : IAcSmComponent
    {
        string GetNumber();
        void SetNumber(string number);
        string GetTitle();
        void SetTitle(string title);
        AcSmAcDbViewReference GetNamedView();
        void SetNamedView(AcSmAcDbViewReference view);
    }

    public interface IAcSmEnumSheetView
    {
        IAcSmSheetView Next();
        void Reset();
    }

    public interface IAcSmSheetViews : IAcSmPersist
    {
        IAcSmEnumSheetView GetEnumerator();
        void Sync(AcSmAcDbLayoutReference layout, object database);
    }

    public interface IAcSmSheet : IAcSmComponent
    {
        string GetNumber();
        void SetNumber(string number);
        string GetTitle();
        void SetTitle(string title);
        AcSmAcDbLayoutReference GetLayout();
        void SetLayout(AcSmAcDbLayoutReference layout);
        AcSmSheetViews GetSheetViews();
        bool GetDoNotPlot();
        void SetDoNotPlot(bool doNotPlot);
    }

    public interface IAcSmSubset : IAcSmComponent
    {
        IAcSmEnumComponent GetSheetEnumerator();
        AcSmSheet AddNewSheet(string name, string desc);
        AcSmSheet ImportSheet(AcSmAcDbLayoutReference layoutRef);
        void InsertComponent(IAcSmComponent newSheet, IAcSmComponent beforeComp);
        void InsertComponentAfter(IAcSmComponent newSheet, IAcSmComponent afterComp);
        void RemoveSheet(IAcSmSheet sheet);
        AcSmSubset CreateSubset(string name, string desc);
        void RemoveSubset(IAcSmSubset subset);
        AcSmFileReference GetNewSheetLocation();
        void SetNewSheetLocation(AcSmFileReference fileRef);
    }

    public interface IAcSmSheetSet : IAcSmSubset { }

    public interface IAcSmDatabase : IAcSmComponent
    {
        AcSmSheetSet GetSheetSet();
        string GetFileName();
        void SetFileName(string fileName);
        AcSmLockStatus GetLockStatus();
        void LockDb(object lockObject);
        void UnlockDb(object lockObject, bool commit);
    }

    public interface IAcSmEnumDatabase
    {
        IAcSmDatabase Next();
        void Reset();
    }

    public interface IAcSmSheetSetMgr
    {
        AcSmDatabase CreateDatabase(string filename, string templateFileName, bool bAlwaysCreate);
        AcSmDatabase OpenDatabase(string filename, bool bFailIfAlreadyOpen);
        AcSmDatabase FindOpenDatabase(string filename);
        void Close(IAcSmDatabase db);
        void CloseAll();
        IAcSmEnumDatabase GetDatabaseEnumerator();
    }

    // ---- coclasses

    public class AcSmObjectId : IAcSmObjectId
    {
        private readonly AcSmPersist _obj;
        internal AcSmObjectId(AcSmPersist obj) { _obj = obj; }
        public string GetHandle() => _obj.Handle.ToString("X");
        public IAcSmDatabase GetDatabase() => _obj.GetDatabase();
        public IAcSmPersist GetPersistObject() => _obj;
        public bool IsEqual(IAcSmObjectId id) => id?.GetPersistObject() == _obj;
    }

    public abstract class AcSmPersist : IAcSmPersist
    {
        private static long _nextHandle = 0x100;
        internal readonly long Handle = System.Threading.Interlocked.Increment(ref _nextHandle);
        private IAcSmPersist _owner;
        public virtual string GetTypeName() => GetType().Name;
        public IAcSmPersist GetOwner() => _owner;
        public void SetOwner(IAcSmPersist owner) => _owner = owner;
        public virtual IAcSmDatabase GetDatabase() => (_owner as AcSmPersist)?.GetDatabase() ?? _owner?.GetDatabase();
        public IAcSmObjectId GetObjectId() => new AcSmObjectId(this);
        public void InitNew(IAcSmPersist owner) => _owner = owner;
        /// <summary>
        /// Always false in this stub, whatever has changed; the real library reports true once an
        /// object has been modified since its last save.
        /// </summary>
        public bool GetIsDirty() => false;
    }

    public abstract class AcSmComponent : AcSmPersist, IAcSmComponent
    {
        private string _name = "", _desc = "";
        public string GetName() => _name;
        public void SetName(string name) => _name = name ?? "";
        public string GetDesc() => _desc;
        public void SetDesc(string desc) => _desc = desc ?? "";
    }

    internal sealed class ComponentEnumerator : IAcSmEnumComponent
    {
        private readonly List<IAcSmComponent> _items; private int _i;
        public ComponentEnumerator(IEnumerable<IAcSmComponent> items) { _items = items.ToList(); }
        public IAcSmComponent Next() => _i < _items.Count ? _items[_i++] : null;
        public void Reset() => _i = 0;
    }

    public class AcSmFileReference : AcSmPersist, IAcSmFileReference
    {
        private string _file = "";
        public string GetFileName() => _file;
        public void SetFileName(string fileName) => _file = fileName ?? "";
        public string ResolveFileName() => _file;
    }

    public class AcSmNamedAcDbObjectReference : AcSmFileReference, IAcSmNamedAcDbObjectReference
    {
        private string _name = "";
        public string GetName() => _name;
        public void SetName(string name) => _name = name ?? "";
    }

    public class AcSmAcDbLayoutReference : AcSmNamedAcDbObjectReference, IAcSmAcDbLayoutReference { }
    public class AcSmAcDbViewReference : AcSmNamedAcDbObjectReference, IAcSmAcDbViewReference { }

    public class AcSmSheetView : AcSmComponent, IAcSmSheetView
    {
        private string _number = "", _title = "";
        private AcSmAcDbViewReference _view;
        public string GetNumber() => _number;
        public void SetNumber(string number) => _number = number ?? "";
        public string GetTitle() => _title;
        public void SetTitle(string title) => _title = title ?? "";
        public AcSmAcDbViewReference GetNamedView() => _view;
        public void SetNamedView(AcSmAcDbViewReference view) => _view = view;
    }

    public class AcSmSheetViews : AcSmPersist, IAcSmSheetViews
    {
        internal readonly List<AcSmSheetView> Views = new List<AcSmSheetView>();
        public IAcSmEnumSheetView GetEnumerator() => new ViewEnumerator(Views);
        /// <summary>Does not read the drawing; keeps the views added with AddSheetView.</summary>
        public void Sync(AcSmAcDbLayoutReference layout, object database) { }
        /// <summary>Stand-in only: adds a view (the real library finds them when it syncs with the drawing).</summary>
        public AcSmSheetView AddSheetView(string name, string number, string title)
        {
            var v = new AcSmSheetView();
            v.InitNew(this); v.SetName(name); v.SetNumber(number); v.SetTitle(title);
            Views.Add(v);
            return v;
        }
        private sealed class ViewEnumerator : IAcSmEnumSheetView
        {
            private readonly List<AcSmSheetView> _v; private int _i;
            public ViewEnumerator(List<AcSmSheetView> v) { _v = v.ToList(); }
            public IAcSmSheetView Next() => _i < _v.Count ? _v[_i++] : null;
            public void Reset() => _i = 0;
        }
    }

    public class AcSmSheet : AcSmComponent, IAcSmSheet
    {
        private string _number = "", _title = "";
        private AcSmAcDbLayoutReference _layout;
        private readonly AcSmSheetViews _views = new AcSmSheetViews();
        private bool _doNotPlot;
        public AcSmSheet() { _views.InitNew(this); }
        public string GetNumber() => _number;
        public void SetNumber(string number) => _number = number ?? "";
        public string GetTitle() => _title;
        public void SetTitle(string title) => _title = title ?? "";
        public AcSmAcDbLayoutReference GetLayout() => _layout;
        public void SetLayout(AcSmAcDbLayoutReference layout) => _layout = layout;
        public AcSmSheetViews GetSheetViews() => _views;
        public bool GetDoNotPlot() => _doNotPlot;
        public void SetDoNotPlot(bool doNotPlot) => _doNotPlot = doNotPlot;
    }

    public class AcSmSubset : AcSmComponent, IAcSmSubset
    {
        internal readonly List<IAcSmComponent> Items = new List<IAcSmComponent>();
        private AcSmFileReference _newSheetLocation;

        public IAcSmEnumComponent GetSheetEnumerator() => new ComponentEnumerator(Items);
        public AcSmSheet AddNewSheet(string name, string desc)
        {
            var s = new AcSmSheet();
            s.InitNew(this); s.SetName(name); s.SetDesc(desc);
            return s;
        }
        /// <summary>Makes a sheet for a layout; it joins the subset when inserted.</summary>
        public AcSmSheet ImportSheet(AcSmAcDbLayoutReference layoutRef)
        {
            if (layoutRef == null) throw new ArgumentNullException(nameof(layoutRef));
            var s = new AcSmSheet();
            s.InitNew(this);
            s.SetName(layoutRef.GetName());
            s.SetTitle(layoutRef.GetName());
            s.SetLayout(layoutRef);
            return s;
        }
        public void InsertComponent(IAcSmComponent newSheet, IAcSmComponent beforeComp)
        {
            Items.Remove(newSheet);
            var i = beforeComp == null ? -1 : Items.IndexOf(beforeComp);
            Items.Insert(i < 0 ? 0 : i, newSheet);
            newSheet.SetOwner(this);
        }
        /// <summary>Inserts after <paramref name="afterComp"/>, or at the end when it is Nothing or not in this subset.</summary>
        public void InsertComponentAfter(IAcSmComponent newSheet, IAcSmComponent afterComp)
        {
            Items.Remove(newSheet);
            var i = afterComp == null ? -1 : Items.IndexOf(afterComp);
            if (i < 0) Items.Add(newSheet); else Items.Insert(i + 1, newSheet);
            newSheet.SetOwner(this);
        }
        public void RemoveSheet(IAcSmSheet sheet) => Items.Remove(sheet);
        public AcSmSubset CreateSubset(string name, string desc)
        {
            var s = new AcSmSubset();
            s.InitNew(this); s.SetName(name); s.SetDesc(desc);
            Items.Add(s);
            return s;
        }
        public void RemoveSubset(IAcSmSubset subset) => Items.Remove(subset);
        /// <summary>The folder new sheets go to: the one set, else the owner's folder joined with this subset's name.</summary>
        public AcSmFileReference GetNewSheetLocation()
        {
            if (_newSheetLocation != null) return _newSheetLocation;
            var r = new AcSmFileReference();
            r.InitNew(this);
            var parent = GetOwner() as AcSmSubset;
            var baseDir = parent != null ? parent.GetNewSheetLocation().GetFileName() : Path.GetDirectoryName(GetDatabase()?.GetFileName() ?? "") ?? "";
            r.SetFileName(this is AcSmSheetSet ? baseDir : Path.Combine(baseDir, GetName()));
            return r;
        }
        public void SetNewSheetLocation(AcSmFileReference fileRef) => _newSheetLocation = fileRef;
    }

    public class AcSmSheetSet : AcSmSubset, IAcSmSheetSet
    {
        private readonly AcSmDatabase _db;
        internal AcSmSheetSet(AcSmDatabase db) { _db = db; InitNew(db); }
        public override IAcSmDatabase GetDatabase() => _db;
    }

    public class AcSmDatabase : AcSmComponent, IAcSmDatabase
    {
        private string _file;
        private readonly AcSmSheetSet _sheetSet;
        private AcSmLockStatus _lock = AcSmLockStatus.AcSmLockStatus_UnLocked;
        internal AcSmDatabase(string fileName)
        {
            _file = fileName;
            _sheetSet = new AcSmSheetSet(this);
            _sheetSet.SetName(Path.GetFileNameWithoutExtension(fileName));
            SetName(_sheetSet.GetName());
        }
        public override IAcSmDatabase GetDatabase() => this;
        public AcSmSheetSet GetSheetSet() => _sheetSet;
        public string GetFileName() => _file;
        public void SetFileName(string fileName) => _file = fileName;
        public AcSmLockStatus GetLockStatus() => _lock;
        /// <summary>
        /// lockObject is ignored and only the local lock state is kept, so this stub never reports
        /// the remote, read-only, not-connected or access-denied states that the real library can
        /// return.
        /// </summary>
        public void LockDb(object lockObject)
        {
            if (_lock != AcSmLockStatus.AcSmLockStatus_UnLocked) throw new InvalidOperationException("The sheet set is already locked.");
            _lock = AcSmLockStatus.AcSmLockStatus_Locked_Local;
        }
        /// <summary>
        /// commit and lockObject are ignored, so nothing is saved on unlock. The real library
        /// writes the changes to the sheet set's .dst file when commit is true.
        /// </summary>
        public void UnlockDb(object lockObject, bool commit)
        {
            if (_lock != AcSmLockStatus.AcSmLockStatus_Locked_Local) throw new InvalidOperationException("The sheet set is not locked by this session.");
            _lock = AcSmLockStatus.AcSmLockStatus_UnLocked;
        }
        public IAcSmEnumComponent GetEnumerator() => _sheetSet.GetSheetEnumerator();
    }

    public class AcSmDatabases : IAcSmEnumDatabase
    {
        private readonly List<AcSmDatabase> _dbs; private int _i;
        internal AcSmDatabases(IEnumerable<AcSmDatabase> dbs) { _dbs = dbs.ToList(); }
        public IAcSmDatabase Next() => _i < _dbs.Count ? _dbs[_i++] : null;
        public void Reset() => _i = 0;
    }

    /// <summary>The sheet set manager; every instance sees the same open sheet sets, keyed by .dst path.</summary>
    public class AcSmSheetSetMgr : IAcSmSheetSetMgr
    {
        private static readonly Dictionary<string, AcSmDatabase> Open = new Dictionary<string, AcSmDatabase>(StringComparer.OrdinalIgnoreCase);
        private static string Key(string f) => string.IsNullOrEmpty(f) ? "" : Path.GetFullPath(f);

        /// <summary>
        /// templateFileName is ignored, so nothing is copied from a template as the real library
        /// does, and no .dst file is created on disk.
        /// </summary>
        public AcSmDatabase CreateDatabase(string filename, string templateFileName, bool bAlwaysCreate)
        {
            lock (Open)
            {
                if (Open.TryGetValue(Key(filename), out var db) && !bAlwaysCreate) return db;
                db = new AcSmDatabase(Key(filename));
                Open[Key(filename)] = db;
                return db;
            }
        }
        /// <summary>
        /// The file is never read: any path, existing or not, gives an empty sheet set named after
        /// the file, whereas the real library loads the subsets and sheets stored in the .dst.
        /// </summary>
        public AcSmDatabase OpenDatabase(string filename, bool bFailIfAlreadyOpen)
        {
            lock (Open)
            {
                if (Open.TryGetValue(Key(filename), out var db))
                {
                    if (bFailIfAlreadyOpen) throw new InvalidOperationException("The sheet set is already open.");
                    return db;
                }
                db = new AcSmDatabase(Key(filename));
                Open[Key(filename)] = db;
                return db;
            }
        }
        public AcSmDatabase FindOpenDatabase(string filename)
        {
            lock (Open) return Open.TryGetValue(Key(filename), out var db) ? db : null;
        }
        public void Close(IAcSmDatabase db)
        {
            lock (Open) Open.Remove(Key(db?.GetFileName()));
        }
        public void CloseAll()
        {
            lock (Open) Open.Clear();
        }
        public IAcSmEnumDatabase GetDatabaseEnumerator()
        {
            lock (Open) return new AcSmDatabases(Open.Values);
        }
    }
}
