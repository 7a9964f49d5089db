// Stand-in for the Revit UI API (RevitAPIUI.dll): UIApplication, UIControlledApplication and
// UIDocument, the add-in interfaces (IExternalApplication, IExternalCommand, IExternalEventHandler,
// IExternalCommandAvailability, IDockablePaneProvider), ExternalEvent, RevitCommandId and dockable
// panes. One UI session per process: the events, the registered panes and the pending external
// events are shared by the UIControlledApplication an add-in starts with and the UIApplication its
// commands get. The host hooks RaiseIdling and RaiseDialogBoxShowing stand in for Revit's own loop.
using System;
using System.Collections.Generic;
using System.Linq;
using Autodesk.Revit.ApplicationServices;
using Autodesk.Revit.DB;
using Autodesk.Revit.DB.Events;
using Autodesk.Revit.Proxy.UI;
using Autodesk.Revit.Proxy.UI.Events;
using Autodesk.Revit.UI.Events;

namespace Autodesk.Revit.UI
{
    /// <summary>
    /// Imitates the Revit UI session with no Revit behind it: window handles are IntPtr.Zero, view
    /// refresh, zoom and help calls do nothing, and command lookups accept any non-empty name.
    /// Registered panes and ribbon tabs and panels are kept in static dictionaries. No code here
    /// removes any of them, so they last for the rest of the process.
    /// </summary>
    public enum Result { Failed = -1, Succeeded = 0, Cancelled = 1 }

    public interface IExternalApplication
    {
        Result OnStartup(UIControlledApplication application);
        Result OnShutdown(UIControlledApplication application);
    }

    public interface IExternalCommand
    {
        Result Execute(ExternalCommandData commandData, ref string message, ElementSet elements);
    }

    public interface IExternalCommandAvailability
    {
        bool IsCommandAvailable(UIApplication applicationData, CategorySet selectedCategories);
    }

    public interface IExternalEventHandler
    {
        void Execute(UIApplication app);
        string GetName();
    }

    public interface IDockablePaneProvider
    {
        void SetupDockablePane(DockablePaneProviderData data);
    }

    /// <summary>The state shared by the session's UIControlledApplication and UIApplication objects.</summary>
    internal static class UIHost
    {
        internal static EventHandler<IdlingEventArgs> Idling;
        internal static EventHandler<DialogBoxShowingEventArgs> DialogBoxShowing;
        internal static EventHandler<ViewActivatedEventArgs> ViewActivated;
        internal static EventHandler<DockableFrameVisibilityChangedEventArgs> DockableFrameVisibilityChanged;
        internal static readonly Dictionary<Guid, DockablePane> Panes = new Dictionary<Guid, DockablePane>();
        internal static readonly List<ExternalEvent> Pending = new List<ExternalEvent>();
        internal static readonly List<RevitCommandId> PostedCommands = new List<RevitCommandId>();
        internal static UIDocument ActiveUIDocument;
        internal static readonly Queue<object> Picks = new Queue<object>();

        /// <summary>Raises DialogBoxShowing; returns the result a handler chose, or 0.</summary>
        internal static int RaiseDialogBoxShowing(object sender, DialogBoxShowingEventArgsProxy proxy)
        {
            var args = proxy is TaskDialogShowingEventArgsProxy ? new TaskDialogShowingEventArgs(proxy) : new DialogBoxShowingEventArgs(proxy);
            DialogBoxShowing?.Invoke(sender, args);
            return proxy.Result;
        }
    }

    public class UIControlledApplication
    {
        /// <summary>Made by 010's converters from a host proxy; no application behind it here.</summary>
        internal UIControlledApplication(object proxy) : this(proxy as ControlledApplication) { }

        public UIControlledApplication(ControlledApplication controlledApplication)
        {
            ControlledApplication = controlledApplication;
            // Every add-in gets Guid.Empty here, unlike Revit, which gives the id of the add-in
            // that is running.
            ActiveAddInId = new AddInId(Guid.Empty);
        }

        public ControlledApplication ControlledApplication { get; }
        public AddInId ActiveAddInId { get; set; }
        /// <summary>
        /// Always IntPtr.Zero here; in Revit this is the handle of the main Revit window.
        /// </summary>
        public IntPtr MainWindowHandle => IntPtr.Zero;

        public event EventHandler<IdlingEventArgs> Idling { add => UIHost.Idling += value; remove => UIHost.Idling -= value; }
        public event EventHandler<DialogBoxShowingEventArgs> DialogBoxShowing { add => UIHost.DialogBoxShowing += value; remove => UIHost.DialogBoxShowing -= value; }
        public event EventHandler<ViewActivatedEventArgs> ViewActivated { add => UIHost.ViewActivated += value; remove => UIHost.ViewActivated -= value; }
        public event EventHandler<DockableFrameVisibilityChangedEventArgs> DockableFrameVisibilityChanged { add => UIHost.DockableFrameVisibilityChanged += value; remove => UIHost.DockableFrameVisibilityChanged -= value; }

        public void CreateRibbonTab(string tabName) => UIApplication.CreateTab(tabName);
        public RibbonPanel CreateRibbonPanel(string panelName) => UIApplication.CreatePanel(Tab.AddIns, panelName);
        public RibbonPanel CreateRibbonPanel(Tab tab, string panelName) => UIApplication.CreatePanel(tab, panelName);
        public RibbonPanel CreateRibbonPanel(string tabName, string panelName) => UIApplication.CreatePanel(tabName, panelName);
        public List<RibbonPanel> GetRibbonPanels() => GetRibbonPanels(Tab.AddIns);
        public List<RibbonPanel> GetRibbonPanels(Tab tab) => UIApplication.PanelsOf(UIApplication.TargetTab(tab));
        public List<RibbonPanel> GetRibbonPanels(string tabName) => UIApplication.PanelsOf(UIApplication.TargetTab(tabName));

        /// <summary>Registers a pane; the provider sets it up at once.</summary>
        public void RegisterDockablePane(DockablePaneId id, string title, IDockablePaneProvider provider)
        {
            if (UIHost.Panes.ContainsKey(id.Guid)) throw new Autodesk.Revit.Exceptions.InvalidOperationException("A pane with this id is already registered.");
            var data = new DockablePaneProviderData();
            provider.SetupDockablePane(data);
            UIHost.Panes[id.Guid] = new DockablePane(id, title, data);
        }
        public DockablePane GetDockablePane(DockablePaneId id) => UIApplication.FindPane(id);
    }

    public partial class UIApplication : IDisposable
    {
        internal static readonly Dictionary<string, Dictionary<string, RibbonPanel>> RibbonItemDictionary = NewRibbonDictionary();
        private readonly UIApplicationProxy proxy = new UIApplicationProxy();

        public UIApplication(Application application) { Application = application; }
        /// <summary>Made by 010's converters from a host proxy; no application behind it here.</summary>
        internal UIApplication(object proxy) : this(proxy as Application) { }

        public Application Application { get; }
        public ControlledApplication ControlledApplication => new ControlledApplication(Application);
        public AddInId ActiveAddInId { get; set; } = new AddInId(Guid.Empty);
        /// <summary>
        /// Always IntPtr.Zero here, as in UIControlledApplication, unlike Revit.
        /// </summary>
        public IntPtr MainWindowHandle => IntPtr.Zero;
        public bool IsValidObject => true;
        public UIDocument ActiveUIDocument => UIHost.ActiveUIDocument != null && UIHost.ActiveUIDocument.Document.IsValidObject ? UIHost.ActiveUIDocument : null;

        public event EventHandler<IdlingEventArgs> Idling { add => UIHost.Idling += value; remove => UIHost.Idling -= value; }
        public event EventHandler<DialogBoxShowingEventArgs> DialogBoxShowing { add => UIHost.DialogBoxShowing += value; remove => UIHost.DialogBoxShowing -= value; }
        public event EventHandler<ViewActivatedEventArgs> ViewActivated { add => UIHost.ViewActivated += value; remove => UIHost.ViewActivated -= value; }
        public event EventHandler<DockableFrameVisibilityChangedEventArgs> DockableFrameVisibilityChanged { add => UIHost.DockableFrameVisibilityChanged += value; remove => UIHost.DockableFrameVisibilityChanged -= value; }

        internal UIApplicationProxy getProxyAsUIApplicationProxy() => proxy;

        /// <summary>Opens the document (or takes an open one of that path) and makes it the active one.</summary>
        public UIDocument OpenAndActivateDocument(string fileName)
        {
            var doc = Application.Documents.Cast<Document>().FirstOrDefault(d => string.Equals(d.PathName, fileName, StringComparison.OrdinalIgnoreCase))
                      ?? Application.OpenDocumentFile(fileName);
            return Activate(doc);
        }
        public UIDocument OpenAndActivateDocument(ModelPath modelPath, OpenOptions openOptions, bool detachAndPrompt) =>
            OpenAndActivateDocument(ModelPathUtils.ConvertModelPathToUserVisiblePath(modelPath));
        public UIDocument OpenAndActivateDocument(ModelPath modelPath, OpenOptions openOptions, bool detachAndPrompt, IOpenFromCloudCallback openFromCloudCallback) =>
            OpenAndActivateDocument(modelPath, openOptions, detachAndPrompt);

        /// <summary>Makes the document the active one (host hook: a host that made its own document uses it).</summary>
        public UIDocument Activate(Document doc)
        {
            Application.AddDocument(doc);
            UIHost.ActiveUIDocument = new UIDocument(doc);
            return UIHost.ActiveUIDocument;
        }

        public DockablePane GetDockablePane(DockablePaneId id) => FindPane(id);
        internal static DockablePane FindPane(DockablePaneId id) =>
            UIHost.Panes.TryGetValue(id.Guid, out var p) ? p : throw new Autodesk.Revit.Exceptions.InvalidOperationException("The pane is not registered.");

        /// <summary>Host hook for running an add-in command, as Revit does when its button is pressed.</summary>
        public Result RunCommand(IExternalCommand command, out string message)
        {
            message = "";
            var data = new ExternalCommandData { Application = this, View = ActiveUIDocument?.ActiveView, JournalData = new Dictionary<string, string>() };
            return command.Execute(data, ref message, new ElementSet());
        }

        /// <summary>
        /// Host hook for the user at the prompts: what the next Pick calls get, in order (an element for
        /// PickObject, elements for PickObjects and PickElementsByRectangle, an XYZ for PickPoint).
        /// </summary>
        public void QueuePicks(params object[] picks) { foreach (var p in picks) UIHost.Picks.Enqueue(p); }

        /// <summary>Records the command; no host command runs here.</summary>
        public void PostCommand(RevitCommandId commandId) => UIHost.PostedCommands.Add(commandId);

        public void CreateRibbonTab(string tabName) => CreateTab(tabName);
        public RibbonPanel CreateRibbonPanel(string panelName) => CreatePanel(Tab.AddIns, panelName);
        public RibbonPanel CreateRibbonPanel(string tabName, string panelName) => CreatePanel(tabName, panelName);
        public List<RibbonPanel> GetRibbonPanels(string tabName) => UIApplication.PanelsOf(UIApplication.TargetTab(tabName));

        /// <summary>Host hook for Revit's idle time: raises Idling, then runs the external events raised since the last idle.</summary>
        public void RaiseIdling()
        {
            UIHost.Idling?.Invoke(this, new IdlingEventArgs(new IdlingEventArgsProxy()));
            var due = UIHost.Pending.ToList();
            UIHost.Pending.Clear();
            foreach (var e in due) e.Run(this);
        }

        /// <summary>Host hook: activates a view of the active document and raises ViewActivated.</summary>
        public void RaiseViewActivated(View view)
        {
            var doc = view.Document;
            var previous = doc.ActiveView;
            doc.ActiveView = view;
            var args = new ViewActivatedEventArgs(new ViewActivatedEventArgsProxy { Document = doc, CurrentActiveView = view, PreviousActiveView = previous }) { Document = doc };
            UIHost.ViewActivated?.Invoke(this, args);
        }

        // The ribbon: tabs by id, each with its panels by name.
        private static Dictionary<string, Dictionary<string, RibbonPanel>> NewRibbonDictionary()
        {
            var d = new Dictionary<string, Dictionary<string, RibbonPanel>>();
            foreach (Autodesk.Windows.RibbonTab t in UIFramework.RevitRibbonControl.RibbonControl.Tabs)
                d[t.Id] = new Dictionary<string, RibbonPanel>();
            return d;
        }

        internal static void CreateTab(string tabName)
        {
            if (string.IsNullOrEmpty(tabName)) throw new Autodesk.Revit.Exceptions.ArgumentException("The tab name is empty.", "tabName");
            if (RibbonItemDictionary.ContainsKey(tabName)) throw new Autodesk.Revit.Exceptions.ArgumentException("A tab with this name already exists.", "tabName");
            UIFramework.RevitRibbonControl.RibbonControl.Tabs.Add(new Autodesk.Windows.RibbonTab { Id = tabName, Name = tabName, Title = tabName });
            RibbonItemDictionary[tabName] = new Dictionary<string, RibbonPanel>();
        }

        // The lookups of 010's Module1 (GetTargetTab, GetRibbonPanelsForTab, VerifyPanelNameExclusive), written
        // here: Mono cannot load Module1 (its function-pointer fields abort the runtime). Only Add-Ins and
        // Analyze are Tab values; by name, those two give no tab (null), any other name must be a created tab.
        internal static Autodesk.Windows.RibbonTab TargetTab(Tab tab) =>
            tab == Tab.AddIns || tab == Tab.Analyze ? UIFramework.RevitRibbonControl.RibbonControl.FindTab(tab == Tab.AddIns ? "Add-Ins" : "Analyze")
            : throw new Autodesk.Revit.Exceptions.ArgumentException("Unexpected tab", "tab");

        internal static Autodesk.Windows.RibbonTab TargetTab(string tabName)
        {
            if (tabName == null) throw new Autodesk.Revit.Exceptions.ArgumentNullException("tabName");
            if (tabName == "Add-Ins" || tabName == "Analyze") return null;
            return RibbonItemDictionary.ContainsKey(tabName) ? UIFramework.RevitRibbonControl.RibbonControl.FindTab(tabName)
                : throw new Autodesk.Revit.Exceptions.ArgumentException("Unexpected tab.", "tabName");
        }

        internal static List<RibbonPanel> PanelsOf(Autodesk.Windows.RibbonTab tab) => tab == null ? null : RibbonItemDictionary[tab.Id].Values.ToList();

        internal static RibbonPanel CreatePanel(Tab tab, string panelName) => AddPanel(TargetTab(tab), panelName);
        internal static RibbonPanel CreatePanel(string tabName, string panelName) =>
            tabName == "Add-Ins" || tabName == "Analyze" ? AddPanel(UIFramework.RevitRibbonControl.RibbonControl.FindTab(tabName), panelName) : AddPanel(TargetTab(tabName), panelName);

        private static RibbonPanel AddPanel(Autodesk.Windows.RibbonTab tab, string panelName)
        {
            if (RibbonItemDictionary[tab.Id].ContainsKey(panelName))
                throw new Autodesk.Revit.Exceptions.ArgumentException("The panel with name " + panelName + " already exists!", "newPanelName");
            var source = new Autodesk.Windows.RibbonPanelSource { Id = tab.Id + "%" + panelName, Name = panelName, Title = panelName };
            var panel = new Autodesk.Windows.RibbonPanel { Source = source };
            tab.Panels.Add(panel);
            var p = new RibbonPanel(panel, tab.Id);
            RibbonItemDictionary[tab.Id][panelName] = p;
            return p;
        }

        internal static void ReleaseUIApplicationSingleton() { }

        internal enum CommandEventType { BeforeExecuted, Executed, CanExecute }
        private static readonly Dictionary<(string, CommandEventType), Delegate> commandEvents = new Dictionary<(string, CommandEventType), Delegate>();
        internal void registerCommandEvent(RevitCommandId id, CommandEventType type, Delegate handler)
        {
            commandEvents.TryGetValue((id.Name, type), out var d);
            commandEvents[(id.Name, type)] = Delegate.Combine(d, handler);
        }
        internal void unRegisterCommandEvent(RevitCommandId id, CommandEventType type, Delegate handler)
        {
            if (commandEvents.TryGetValue((id.Name, type), out var d)) commandEvents[(id.Name, type)] = Delegate.Remove(d, handler);
        }

        public void Dispose() { }
    }

    public class UIDocument : IDisposable
    {
        public UIDocument(Document document) { Document = document; Selection = new Selection.Selection(this); }
        /// <summary>Made by 010's converters from a host proxy; no document behind it here.</summary>
        internal UIDocument(object proxy) : this(proxy as Document) { }
        /// <summary>Made by 010's macro helper from a native document; no document behind it here.</summary>
        internal unsafe UIDocument(Autodesk.Revit.UI.Macros.MFCDoc* nativeDocument) : this((Document)null) { }

        public Document Document { get; }
        public UIApplication Application => new UIApplication(Document.Application);
        public Selection.Selection Selection { get; }
        public bool IsValidObject => Document.IsValidObject;

        public View ActiveView
        {
            get => Document.ActiveView;
            set => Application.RaiseViewActivated(value);
        }

        /// <summary>
        /// These do nothing here, unlike Revit, where they redraw the views or bring the given
        /// elements into view.
        /// </summary>
        public void RefreshActiveView() { }
        public void UpdateAllOpenViews() { }
        public void ShowElements(ElementId elementId) { }
        public void ShowElements(Element element) { }
        public void ShowElements(ICollection<ElementId> elementIds) { }

        /// <summary>The open views: the active view of the document, if any.</summary>
        public IList<UIView> GetOpenUIViews() =>
            Document.ActiveView == null ? new List<UIView>() : new List<UIView> { new UIView(new UIViewProxy { ViewId = Document.ActiveView.Id, Document = Document }) };

        /// <summary>Activates the view (in Revit, after the API call returns).</summary>
        public void RequestViewChange(View view) => Application.RaiseViewActivated(view);

        public bool SaveAndClose() => Document.Close(true);
        public void Dispose() { }
    }

    public partial class UIView
    {
        public ElementId ViewId => getProxyAsUIViewProxy().ViewId;
        public void Close() => getProxyAsUIViewProxy().Close();
    }

    public enum ExternalEventRequest { Accepted, Pending, Denied, TimedOut }

    /// <summary>An event an add-in raises from outside the API context; its handler runs at the next idle.</summary>
    public class ExternalEvent : IDisposable
    {
        private readonly IExternalEventHandler handler;
        private bool disposed;

        private ExternalEvent(IExternalEventHandler handler) { this.handler = handler; }
        /// <summary>Made by 010's converters around a native event; no handler behind it here.</summary>
        internal unsafe ExternalEvent(global::ExternalEvent* nativeEvent, bool owned) { }
        internal unsafe global::ExternalEvent* getNativeObjectAsExternalEvent() => null;

        public static ExternalEvent Create(IExternalEventHandler handler) =>
            new ExternalEvent(handler ?? throw new Autodesk.Revit.Exceptions.ArgumentException("The handler is null.", "handler"));

        public bool IsPending => UIHost.Pending.Contains(this);

        public ExternalEventRequest Raise()
        {
            if (disposed) return ExternalEventRequest.Denied;
            if (IsPending) return ExternalEventRequest.Pending;
            UIHost.Pending.Add(this);
            return ExternalEventRequest.Accepted;
        }

        internal void Run(UIApplication app)
        {
            if (!disposed) handler.Execute(app);
        }

        public void Dispose()
        {
            disposed = true;
            UIHost.Pending.Remove(this);
        }
    }

    public enum PostableCommand { MirrorPickAxis = 32820, MirrorProject = 32900 }

    public class RevitCommandId
    {
        private RevitCommandId(string name, int id) { Name = name; Id = id; }
        /// <summary>Made by 010's converters from a host proxy.</summary>
        internal RevitCommandId(object proxy) : this("", 0) { }
        public string Name { get; }
        public int Id { get; }
        public static RevitCommandId LookupPostableCommandId(PostableCommand postableCommand) => new RevitCommandId("ID_" + postableCommand, (int)postableCommand);
        /// <summary>
        /// Any non-empty name gives an id here, with the name's hash code as Id, unlike Revit,
        /// where a name that is not a known command gives null.
        /// </summary>
        public static RevitCommandId LookupCommandId(string name) => string.IsNullOrEmpty(name) ? null : new RevitCommandId(name, name.GetHashCode());
    }

    public enum DockPosition { Top = 0, Bottom = 1, Left = 2, Right = 3, Floating = 4, Tabbed = 5 }

    public class DockablePaneState
    {
        public DockablePaneState() { }
        /// <summary>Made by 010's converters from a host proxy.</summary>
        internal DockablePaneState(object proxy) { }
        public DockablePaneState(DockablePaneState other) { DockPosition = other.DockPosition; TabBehind = other.TabBehind; }
        public DockPosition DockPosition { get; set; } = DockPosition.Tabbed;
        public DockablePaneId TabBehind { get; set; }
    }

    /// <summary>A registered pane; showing or hiding it raises DockableFrameVisibilityChanged.</summary>
    public class DockablePane : IDisposable
    {
        private bool shown;
        /// <summary>Made by 010's converters from a host proxy.</summary>
        internal DockablePane(object proxy) : this(null, "", new DockablePaneProviderData()) { }
        internal DockablePane(DockablePaneId id, string title, DockablePaneProviderData data)
        {
            Id = id; this.title = title; Data = data; shown = data.VisibleByDefault;
        }
        private readonly string title;
        public DockablePaneId Id { get; }
        internal DockablePaneProviderData Data { get; }
        public bool IsValidObject => true;
        public string GetTitle() => title;
        public bool IsShown() => shown;
        public void Show() => SetShown(true);
        public void Hide() => SetShown(false);
        private void SetShown(bool value)
        {
            if (shown == value) return;
            shown = value;
            UIHost.DockableFrameVisibilityChanged?.Invoke(this, new DockableFrameVisibilityChangedEventArgs(new DockableFrameVisibilityChangedEventArgsProxy { PaneId = Id, DockableFrameShown = value }));
        }
        public void Dispose() { }
    }

    public enum ContextualHelpType { Url = 1, ChmFile = 2, Help = 3, ContextId = 4 }

    public class ContextualHelp
    {
        public ContextualHelp(ContextualHelpType helpType, string helpPath) { HelpType = helpType; HelpPath = helpPath; }
        public ContextualHelpType HelpType { get; set; }
        public string HelpPath { get; set; }
        /// <summary>
        /// Does nothing here, unlike Revit, where it opens the help this object points to.
        /// </summary>
        public void Launch() { }
    }

    /// <summary>A WPF preview of a view; nothing is rendered here.</summary>
    public class PreviewControl : System.Windows.Controls.ContentControl, IDisposable
    {
        public PreviewControl(Document document, ElementId viewId) { UIDocument = new UIDocument(document); ViewId = viewId; }
        public UIDocument UIDocument { get; }
        public ElementId ViewId { get; }
        public void Dispose() { }
    }
}

namespace Autodesk.Revit.UI.Events
{
    public partial class DialogBoxShowingEventArgs
    {
        public string DialogId => getProxyAsDialogBoxShowingEventArgsProxy().DialogId;
        public string Message => getProxyAsDialogBoxShowingEventArgsProxy().Message;
        public bool OverrideResult(int resultCode)
        {
            var p = getProxyAsDialogBoxShowingEventArgsProxy();
            if (p.Result != 0) return false;
            p.Result = resultCode;
            return true;
        }
    }

    public partial class ViewActivatedEventArgs
    {
        public View CurrentActiveView => getProxyAsViewActivatedEventArgsProxy().CurrentActiveView;
        public View PreviousActiveView => getProxyAsViewActivatedEventArgsProxy().PreviousActiveView;
    }

    public partial class DockableFrameVisibilityChangedEventArgs
    {
        public DockablePaneId PaneId => getProxyAsDockableFrameVisibilityChangedEventArgsProxy().PaneId;
        public bool DockableFrameShown => getProxyAsDockableFrameVisibilityChangedEventArgsProxy().DockableFrameShown;
    }
}
