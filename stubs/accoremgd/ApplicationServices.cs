// Stand-in for accoremgd.dll, namespaces Autodesk.AutoCAD.ApplicationServices(.Core) and Autodesk.AutoCAD.Windows
// (AutoCAD managed API): the application, its documents, document locks, system variables, the user profile,
// and the late-bound COM application (AcadApplication) whose SendCommand records the strings it gets.
using System;
using System.Collections;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.EditorInput;
using Autodesk.AutoCAD.Runtime;
using AcException = Autodesk.AutoCAD.Runtime.Exception;
using Application = Autodesk.AutoCAD.ApplicationServices.Core.Application;

namespace Autodesk.AutoCAD.ApplicationServices
{
    public enum DocumentLockMode { NotLocked = 0, Read = 1, ProtectedAutoWrite = 2, AutoWrite = 4, Write = 8, ExclusiveWrite = 16 }

    public sealed class DocumentLock : IDisposable
    {
        private readonly Document _doc;
        internal DocumentLock(Document doc, DocumentLockMode mode) { _doc = doc; Mode = mode; _doc.LockCount++; }
        public DocumentLockMode Mode { get; }
        private bool _disposed;
        public void Dispose() { if (!_disposed) { _disposed = true; _doc.LockCount--; } }
    }

    public class DocumentBeginCloseEventArgs : EventArgs
    {
        public bool Vetoed { get; private set; }
        public void Veto() { Vetoed = true; }
    }
    public delegate void DocumentBeginCloseEventHandler(object sender, DocumentBeginCloseEventArgs e);

    public class CommandEventArgs : EventArgs
    {
        public CommandEventArgs(string globalCommandName) { GlobalCommandName = globalCommandName; }
        public string GlobalCommandName { get; }
    }
    public delegate void CommandEventHandler(object sender, CommandEventArgs e);

    /// <summary>Document-level transaction manager (the same in-memory transactions as the database's).</summary>
    public class TransactionManager : DatabaseServices.TransactionManager
    {
        internal TransactionManager(Database db) : base(db) { }
    }

    /// <summary>An open drawing: its database, its editor and the command strings sent to it.</summary>
    public class Document : DisposableWrapper
    {
        private readonly Editor _editor;
        internal int LockCount;
        internal Document(Database db, string name, bool readOnly)
        {
            Database = db; Name = name; IsReadOnly = readOnly;
            _editor = new Editor(this);
            TransactionManager = new TransactionManager(db);
            AcadDocument = new AcadDocument(this);
        }
        public Database Database { get; }
        public Editor Editor => _editor;
        public string Name { get; internal set; }
        public bool IsReadOnly { get; }
        public bool IsActive => Application.DocumentManager.MdiActiveDocument == this;
        internal bool Closed;
        public bool IsNamedDrawing => Path.IsPathRooted(Name);
        /// <summary>
        /// Always empty in this stub, unlike AutoCAD, which gives the name of the command running
        /// in the document.
        /// </summary>
        public string CommandInProgress => "";
        public Hashtable UserData { get; } = new Hashtable();
        public TransactionManager TransactionManager { get; }
        /// <summary>
        /// Reports Write whenever any lock is held, whatever mode was asked for, unlike AutoCAD,
        /// which reports the mode actually held; locks here only count up and down and never block
        /// other access.
        /// </summary>
        public DocumentLockMode LockMode() => LockCount > 0 ? DocumentLockMode.Write : DocumentLockMode.NotLocked;
        public DocumentLock LockDocument() => new DocumentLock(this, DocumentLockMode.Write);
        public DocumentLock LockDocument(DocumentLockMode lockMode, string globalCommandName, string localCommandName, bool promptIfFails) => new DocumentLock(this, lockMode);
        public Windows.Window Window { get; } = new Windows.Window();
        /// <summary>The late-bound COM document (SendCommand, Save).</summary>
        public object AcadDocument { get; }
        public object GetAcadDocument() => AcadDocument;

        /// <summary>Stand-in only: every string sent through SendCommand, SendStringToExecute or Editor.Command, in order.</summary>
        public List<string> CommandLog { get; } = new List<string>();

        /// <summary>
        /// Only appends the string to CommandLog; AutoCAD queues it and runs it as typed input once
        /// the command line is idle.
        /// </summary>
        public void SendStringToExecute(string command, bool activate, bool wrapUpInactiveDoc, bool echoCommand) => CommandLog.Add(command);

        [field: NonSerialized] public event DocumentBeginCloseEventHandler BeginDocumentClose;
        public event CommandEventHandler CommandWillStart;
        public event CommandEventHandler CommandEnded;
        public event CommandEventHandler CommandCancelled;
        internal void RaiseCommandWillStart(string name) => CommandWillStart?.Invoke(this, new CommandEventArgs(name));
        internal void RaiseCommandEnded(string name) => CommandEnded?.Invoke(this, new CommandEventArgs(name));
        internal void RaiseCommandCancelled(string name) => CommandCancelled?.Invoke(this, new CommandEventArgs(name));

        internal bool RaiseBeginClose()
        {
            var e = new DocumentBeginCloseEventArgs();
            BeginDocumentClose?.Invoke(this, e);
            return !e.Vetoed;
        }

        public void CloseAndDiscard() { Application.DocumentManager.Close(this); }
        public void CloseAndSave(string fileName)
        {
            Database.SaveAs(fileName, DwgVersion.Current);
            Name = fileName;
            Application.DocumentManager.Close(this);
        }
        public void Save() => Database.SaveAs(Name, DwgVersion.Current);
        public void UpgradeDocOpen() { }
        public void DowngradeDocOpen(bool bPromptForSave) { }
    }

    public class DocumentCollectionEventArgs : EventArgs
    {
        public DocumentCollectionEventArgs(Document doc) { Document = doc; }
        public Document Document { get; }
    }
    public delegate void DocumentCollectionEventHandler(object sender, DocumentCollectionEventArgs e);

    public class DocumentDestroyedEventArgs : EventArgs
    {
        public DocumentDestroyedEventArgs(string fileName) { FileName = fileName; }
        public string FileName { get; }
    }
    public delegate void DocumentDestroyedEventHandler(object sender, DocumentDestroyedEventArgs e);

    /// <summary>The open documents; opening reads a drawing file written by Database.SaveAs.</summary>
    public class DocumentCollection : IEnumerable
    {
        private readonly List<Document> _docs = new List<Document>();
        private Document _active;
        private int _untitled;

        public event DocumentCollectionEventHandler DocumentCreated;
        public event DocumentCollectionEventHandler DocumentActivated;
        public event DocumentCollectionEventHandler DocumentBecameCurrent;
        public event DocumentCollectionEventHandler DocumentToBeActivated;
        public event DocumentCollectionEventHandler DocumentToBeDestroyed;
        public event DocumentDestroyedEventHandler DocumentDestroyed;
        public event DocumentCollectionEventHandler DocumentLockModeChanged;

        public int Count => _docs.Count;
        /// <summary>
        /// Always false in this stub; AutoCAD gives true when the calling code runs in the
        /// application context rather than in a document's command context.
        /// </summary>
        public bool IsApplicationContext => false;
        public bool DocumentActivationEnabled { get; set; } = true;
        public Document CurrentDocument => _active;
        public Document MdiActiveDocument
        {
            get => _active;
            set
            {
                if (value == _active) return;
                if (value != null && !_docs.Contains(value)) throw new AcException(ErrorStatus.NotFromThisDocument);
                if (value != null) DocumentToBeActivated?.Invoke(this, new DocumentCollectionEventArgs(value));
                _active = value;
                if (value != null)
                {
                    HostApplicationServices.WorkingDatabase = value.Database;
                    DocumentBecameCurrent?.Invoke(this, new DocumentCollectionEventArgs(value));
                    DocumentActivated?.Invoke(this, new DocumentCollectionEventArgs(value));
                }
            }
        }

        public Document GetDocument(Database db) => _docs.FirstOrDefault(d => d.Database == db);

        private Document AddDocument(Database db, string name, bool readOnly)
        {
            var doc = new Document(db, name, readOnly);
            _docs.Add(doc);
            DocumentCreated?.Invoke(this, new DocumentCollectionEventArgs(doc));
            MdiActiveDocument = doc;
            return doc;
        }

        /// <summary>A new drawing (from a template written by SaveAs, or the default drawing).</summary>
        public Document Add(string templateFileName)
        {
            var db = new Database(true, false);
            if (!string.IsNullOrEmpty(templateFileName) && File.Exists(templateFileName))
            {
                db = new Database(false, false);
                db.ReadDwgFile(templateFileName, FileOpenMode.OpenForReadAndAllShare, false, null);
            }
            return AddDocument(db, "Drawing" + (++_untitled) + ".dwg", false);
        }
        public Document AppendDocument(string templateFileName) => Add(templateFileName);

        public Document Open(string fileName) => Open(fileName, false, null);
        public Document Open(string fileName, bool forReadOnly) => Open(fileName, forReadOnly, null);
        public Document Open(string fileName, bool forReadOnly, string password)
        {
            var open = _docs.FirstOrDefault(d => string.Equals(Path.GetFullPath(d.Name), Path.GetFullPath(fileName), StringComparison.OrdinalIgnoreCase));
            if (open != null) { MdiActiveDocument = open; return open; }
            var db = new Database(false, false);
            db.ReadDwgFile(fileName, FileOpenMode.OpenForReadAndAllShare, false, password);
            return AddDocument(db, fileName, forReadOnly);
        }

        internal void Close(Document doc)
        {
            if (!_docs.Contains(doc)) return;
            if (!doc.RaiseBeginClose()) return;
            DocumentToBeDestroyed?.Invoke(this, new DocumentCollectionEventArgs(doc));
            _docs.Remove(doc);
            doc.Closed = true;
            if (_active == doc)
            {
                _active = null;
                MdiActiveDocument = _docs.LastOrDefault();
                if (_active == null) HostApplicationServices.WorkingDatabase = null;
            }
            DocumentDestroyed?.Invoke(this, new DocumentDestroyedEventArgs(doc.Name));
        }

        public void CloseAll() { foreach (var d in _docs.ToList()) Close(d); }

        /// <summary>
        /// Both run the callback at once on the calling thread; AutoCAD defers it to the
        /// application context or the command context.
        /// </summary>
        public void ExecuteInApplicationContext(Action<object> callback, object data) => callback(data);
        public System.Threading.Tasks.Task ExecuteInCommandContextAsync(Func<object, System.Threading.Tasks.Task> callback, object data) => callback(data);

        public IEnumerator GetEnumerator() => _docs.ToList().GetEnumerator();
    }

    public class SystemVariableChangedEventArgs : EventArgs
    {
        public SystemVariableChangedEventArgs(string name, bool changed) { Name = name; Changed = changed; }
        public string Name { get; }
        public bool Changed { get; }
    }
    public delegate void SystemVariableChangedEventHandler(object sender, SystemVariableChangedEventArgs e);

    public class SystemVariableChangingEventArgs : EventArgs
    {
        public SystemVariableChangingEventArgs(string name) { Name = name; }
        public string Name { get; }
    }
    public delegate void SystemVariableChangingEventHandler(object sender, SystemVariableChangingEventArgs e);

    public class BeginDoubleClickEventArgs : EventArgs
    {
        public BeginDoubleClickEventArgs(Geometry.Point3d location) { Location = location; }
        public Geometry.Point3d Location { get; }
    }
    public delegate void BeginDoubleClickEventHandler(object sender, BeginDoubleClickEventArgs e);

    /// <summary>A section of the AutoCAD user profile (kept in memory).</summary>
    public interface IConfigurationSection : IDisposable
    {
        IConfigurationSection CreateSubsection(string name);
        IConfigurationSection OpenSubsection(string name);
        bool ContainsSubsection(string name);
        void DeleteSubsection(string name);
        bool ContainsProperty(string name);
        object ReadProperty(string name, object defaultValue);
        void WriteProperty(string name, object value);
        void DeleteProperty(string name);
        string Name { get; }
        IEnumerable<string> ChildrenNames { get; }
        IEnumerable<string> PropertyNames { get; }
    }

    internal sealed class ConfigurationSection : IConfigurationSection
    {
        private readonly Dictionary<string, ConfigurationSection> _children = new Dictionary<string, ConfigurationSection>(StringComparer.OrdinalIgnoreCase);
        private readonly Dictionary<string, object> _props = new Dictionary<string, object>(StringComparer.OrdinalIgnoreCase);
        public ConfigurationSection(string name) { Name = name; }
        public string Name { get; }
        public IConfigurationSection CreateSubsection(string name)
        {
            if (!_children.TryGetValue(name, out var c)) { c = new ConfigurationSection(name); _children[name] = c; }
            return c;
        }
        public IConfigurationSection OpenSubsection(string name) =>
            _children.TryGetValue(name, out var c) ? c : throw new AcException(ErrorStatus.KeyNotFound, name);
        public bool ContainsSubsection(string name) => _children.ContainsKey(name);
        public void DeleteSubsection(string name) => _children.Remove(name);
        public bool ContainsProperty(string name) => _props.ContainsKey(name);
        public object ReadProperty(string name, object defaultValue) => _props.TryGetValue(name, out var v) ? v : defaultValue;
        public void WriteProperty(string name, object value) => _props[name] = value;
        public void DeleteProperty(string name) => _props.Remove(name);
        public IEnumerable<string> ChildrenNames => _children.Keys.ToList();
        public IEnumerable<string> PropertyNames => _props.Keys.ToList();
        public void Dispose() { }
    }

    public sealed class UserConfigurationManager
    {
        private readonly ConfigurationSection _profile = new ConfigurationSection("Profile");
        private readonly ConfigurationSection _global = new ConfigurationSection("Global");
        public IConfigurationSection OpenCurrentProfile() => _profile;
        public IConfigurationSection OpenGlobalSection() => _global;
        public IConfigurationSection OpenDialogSection(object dialog) => _profile.CreateSubsection("Dialogs").CreateSubsection(dialog?.GetType().FullName ?? "");
    }

    public sealed class LongTransactionManager
    {
        public ObjectId CurrentLongTransactionFor(Document doc) => ObjectId.Null;
    }

    /// <summary>The late-bound COM document: SendCommand records its string, Save writes the drawing.</summary>
    public sealed class AcadDocument
    {
        private readonly Document _doc;
        internal AcadDocument(Document doc) { _doc = doc; }
        public string Name => Path.GetFileName(_doc.Name);
        public string FullName => _doc.Name;
        public string Path2 => Path.GetDirectoryName(_doc.Name);
        public bool Saved => !_doc.Database.Modified;
        /// <summary>
        /// Only records the string in the document's CommandLog; the COM SendCommand in AutoCAD
        /// runs it on the command line.
        /// </summary>
        public void SendCommand(string Command) => _doc.CommandLog.Add(Command);
        public void Save() => _doc.Save();
        public void SaveAs(string FullFileName) { _doc.Database.SaveAs(FullFileName, DwgVersion.Current); _doc.Name = FullFileName; }
        public void Close(bool SaveChanges = false) { if (SaveChanges) _doc.Save(); _doc.CloseAndDiscard(); }
        public void Regen(int WhichViewports) { }
        public object Database => _doc.Database;
    }

    /// <summary>The late-bound COM application object.</summary>
    public sealed class AcadApplication
    {
        public object ActiveDocument => Application.DocumentManager.MdiActiveDocument?.AcadDocument
                                        ?? throw new AcException(ErrorStatus.NoDocument);
        public bool Visible { get; set; } = true;
        public string Version => Application.Version.ToString();
        public int ZoomCount { get; private set; }
        /// <summary>
        /// Only counts calls in ZoomCount; the AutoCAD COM methods change the view of the active
        /// viewport.
        /// </summary>
        public void ZoomExtents() { ZoomCount++; }
        public void ZoomAll() { ZoomCount++; }
        public void Update() { }
        /// <summary>
        /// Does nothing here; the COM Quit in AutoCAD closes the application.
        /// </summary>
        public void Quit() { }
        public object Documents => Application.DocumentManager;
    }
}

namespace Autodesk.AutoCAD.ApplicationServices.Core
{
    using Autodesk.AutoCAD.Windows;

    /// <summary>The AutoCAD application (documents, system variables, modal windows, idle events).</summary>
    public static class Application
    {
        private static readonly Dictionary<string, object> _sysvars = new Dictionary<string, object>(StringComparer.OrdinalIgnoreCase)
        {
            { "CMDECHO", (short)1 }, { "FILEDIA", (short)1 }, { "CMDDIA", (short)1 }, { "DBLCLKEDIT", (short)1 },
            { "PROJNAVIPALETTESTATE", (short)1 }, { "CLIPROMPTLINES", (short)3 }, { "STATUSBARAUTOWRAP", (short)1 },
            { "CVPORT", (short)2 }, { "PICKFIRST", (short)1 }, { "OSMODE", (short)4133 }, { "ORTHOMODE", (short)0 },
            { "TILEMODE", (short)1 }, { "CTAB", "Model" }, { "ACADVER", "24.3s (LMS Tech)" }, { "SDI", (short)0 },
            { "PROXYNOTICE", (short)1 }, { "XREFNOTIFY", (short)2 }, { "LWDISPLAY", (short)0 }, { "NOMUTT", (short)0 },
            { "BACKGROUNDPLOT", (short)2 }, { "PUBLISHCOLLATE", (short)1 }, { "USERI1", (short)0 }, { "USERS1", "" },
            { "EXPERT", (short)0 }, { "HIGHLIGHT", (short)1 }, { "MEASUREINIT", (short)0 }, { "LOGINNAME", Environment.UserName },
        };

        public static DocumentCollection DocumentManager { get; } = new DocumentCollection();
        public static Version Version { get; } = new Version(24, 3, 0, 0);
        public static Window MainWindow { get; } = new Window { Text = "AutoCAD Architecture" };
        public static UserConfigurationManager UserConfigurationManager { get; } = new UserConfigurationManager();
        public static LongTransactionManager LongTransactionManager { get; } = new LongTransactionManager();
        public static PlottingServices.Publisher Publisher { get; } = new PlottingServices.Publisher();
        public static object AcadApplication { get; } = new AcadApplication();
        /// <summary>
        /// Always true in this stub; AutoCAD gives false while a command or prompt is active.
        /// </summary>
        public static bool IsQuiescent => true;

        public static event EventHandler Idle;
        public static event EventHandler QuitWillStart;
        public static event EventHandler BeginQuit;
        public static event EventHandler EnterModal;
        public static event EventHandler LeaveModal;
        public static event SystemVariableChangedEventHandler SystemVariableChanged;
        public static event SystemVariableChangingEventHandler SystemVariableChanging;
        public static event BeginDoubleClickEventHandler BeginDoubleClick;

        /// <summary>Stand-in only: raises Idle once (the host does this whenever it has nothing to do).</summary>
        public static void RaiseIdle() => Idle?.Invoke(null, EventArgs.Empty);
        /// <summary>Stand-in only: raises QuitWillStart.</summary>
        public static void RaiseQuitWillStart() => QuitWillStart?.Invoke(null, EventArgs.Empty);
        /// <summary>Stand-in only: raises BeginDoubleClick at a point.</summary>
        public static void RaiseBeginDoubleClick(Geometry.Point3d location) => BeginDoubleClick?.Invoke(null, new BeginDoubleClickEventArgs(location));

        public static object GetSystemVariable(string name)
        {
            if (string.Equals(name, "DBMOD", StringComparison.OrdinalIgnoreCase))
                return (short)(DocumentManager.MdiActiveDocument?.Database.Modified == true ? 1 : 0);
            if (string.Equals(name, "DWGNAME", StringComparison.OrdinalIgnoreCase))
                return Path.GetFileName(DocumentManager.MdiActiveDocument?.Name ?? "Drawing1.dwg");
            if (string.Equals(name, "DWGPREFIX", StringComparison.OrdinalIgnoreCase))
            {
                var dir = Path.GetDirectoryName(DocumentManager.MdiActiveDocument?.Name ?? "");
                return string.IsNullOrEmpty(dir) ? "" : dir + Path.DirectorySeparatorChar;
            }
            if (string.Equals(name, "MEASUREMENT", StringComparison.OrdinalIgnoreCase))
                return (short)(HostApplicationServices.WorkingDatabase.Measurement ? 1 : 0);
            if (_sysvars.TryGetValue(name, out var v)) return v;
            throw new AcException(ErrorStatus.InvalidInput, name);
        }

        /// <summary>
        /// Accepts any name and any value type and adds unknown names to the table, where AutoCAD
        /// throws for unknown or read-only variables and for values of the wrong type; a value set
        /// for DBMOD, DWGNAME, DWGPREFIX or MEASUREMENT is stored but never read back, since
        /// GetSystemVariable computes those.
        /// </summary>
        public static void SetSystemVariable(string name, object value)
        {
            SystemVariableChanging?.Invoke(null, new SystemVariableChangingEventArgs(name));
            var changed = !_sysvars.TryGetValue(name, out var old) || !Equals(old, value);
            _sysvars[name] = value;
            SystemVariableChanged?.Invoke(null, new SystemVariableChangedEventArgs(name, changed));
        }

        /// <summary>Stand-in only: the messages shown by ShowAlertDialog.</summary>
        public static List<string> Alerts { get; } = new List<string>();
        public static void ShowAlertDialog(string message) => Alerts.Add(message);

        public static bool? ShowModalWindow(System.Windows.Window formToShow) => ShowModalWindow(IntPtr.Zero, formToShow, true);
        public static bool? ShowModalWindow(IntPtr owner, System.Windows.Window formToShow) => ShowModalWindow(owner, formToShow, true);
        /// <summary>
        /// The owner handle and persistSizeAndPosition are ignored and the window shows with no
        /// owner; AutoCAD parents it to its main window and, when asked, keeps its size and
        /// position.
        /// </summary>
        public static bool? ShowModalWindow(IntPtr owner, System.Windows.Window formToShow, bool persistSizeAndPosition)
        {
            EnterModal?.Invoke(null, EventArgs.Empty);
            try { return formToShow.ShowDialog(); }
            finally { LeaveModal?.Invoke(null, EventArgs.Empty); }
        }
        public static void ShowModelessWindow(System.Windows.Window formToShow) => formToShow.Show();
        public static void ShowModelessWindow(IntPtr owner, System.Windows.Window formToShow) => formToShow.Show();
        public static void ShowModelessWindow(IntPtr owner, System.Windows.Window formToShow, bool persistSizeAndPosition) => formToShow.Show();
        public static System.Windows.Forms.DialogResult ShowModalDialog(System.Windows.Forms.Form formToShow) => formToShow.ShowDialog();
        public static System.Windows.Forms.DialogResult ShowModalDialog(System.Windows.Forms.IWin32Window owner, System.Windows.Forms.Form formToShow) => formToShow.ShowDialog(owner);
        public static System.Windows.Forms.DialogResult ShowModalDialog(System.Windows.Forms.IWin32Window owner, System.Windows.Forms.Form formToShow, bool persistSizeAndPosition) => formToShow.ShowDialog(owner);
        public static void ShowModelessDialog(System.Windows.Forms.Form formToShow) => formToShow.Show();
        public static void ShowModelessDialog(System.Windows.Forms.IWin32Window owner, System.Windows.Forms.Form formToShow) => formToShow.Show(owner);
        public static void UpdateScreen() { }
        /// <summary>
        /// Only raises QuitWillStart; BeginQuit is not raised and the session does not end, as it
        /// does when AutoCAD quits.
        /// </summary>
        public static void Quit() => QuitWillStart?.Invoke(null, EventArgs.Empty);
    }
}

namespace Autodesk.AutoCAD.Windows
{
    using System.Drawing;


    /// <summary>A window of the host (main window, palettes).</summary>
    public class Window : DisposableWrapper
    {
        /// <summary>
        /// Always IntPtr.Zero because no native window exists; AutoCAD gives the real window
        /// handle.
        /// </summary>
        public IntPtr Handle { get; } = IntPtr.Zero;
        public string Text { get; set; } = "";
        public virtual bool Visible { get; set; }
        public Size Size { get; set; } = new Size(300, 400);
        public Point Location { get; set; }
        public System.Windows.Forms.FormWindowState WindowState { get; set; }
        public System.Windows.Size DeviceIndependentSize { get => new System.Windows.Size(Size.Width, Size.Height); set => Size = new Size((int)value.Width, (int)value.Height); }
        public System.Windows.Point DeviceIndependentLocation { get => new System.Windows.Point(Location.X, Location.Y); set => Location = new Point((int)value.X, (int)value.Y); }
        public void Focus() { }
        public void Close() { Visible = false; }
        public Icon Icon { get; set; }
    }
}
