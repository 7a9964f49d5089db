// Stand-in for the Revit UI API (RevitAPIUI.dll) types that 010's files name but do not hold: the
// enums its converters cast, the dialog and data wrappers, the external-server interfaces with their
// wrapper creators, and small helpers. The add-in (013) uses none of them; they hold nothing and
// return defaults.
using System;
using System.Collections.Generic;
using Autodesk.Revit.DB;

namespace Autodesk.Revit.UI
{
    public enum DoubleClickAction { Default, EditFamily, EditType, NoAction }
    public enum DoubleClickTarget { Family, Sketch, ViewOnSheet, Group, Component }
    public enum EditorInteractionType { Dismiss, KeepAlive }
    public enum FaceBasedPlacementType { Default, PlaceOnFace, PlaceOnVerticalFace, PlaceOnWorkPlane }
    public enum SketchGalleryOptions { SGO_Default, SGO_Line, SGO_Rectangle, SGO_Arc3Point }
    public enum SnappingServers { Default }
    public enum ThemeType { Light, Dark }
    public enum ItemSelectionDialogResult { Confirmed, Canceled }
    public enum ScrollbarVisibility { None, Horizontal, Vertical, Both }

    public class ToggleButton : PushButton
    {
        internal ToggleButton(Autodesk.Windows.RibbonButton item, string parentId) : base(item, parentId) { m_ItemType = RibbonItemType.ToggleButton; }
    }

    public class ComboBox : RibbonItem
    {
        internal Dictionary<string, ComboBoxMember> m_ItemsNameDictionary = new Dictionary<string, ComboBoxMember>();
        internal ComboBox(Autodesk.Windows.RibbonItem item, string parentId) : base(item, parentId) { m_ItemType = RibbonItemType.ComboBox; }
    }

    public class TextBox : RibbonItem
    {
        internal TextBox(Autodesk.Windows.RibbonItem item, string parentId) : base(item, parentId) { m_ItemType = RibbonItemType.TextBox; }
        public event EventHandler<Events.TextBoxEnterPressedEventArgs> EnterPressed;
        internal void raiseEnterPressedEvent() => EnterPressed?.Invoke(this, new Events.TextBoxEnterPressedEventArgs());
        internal static TextBox getAPIWrapperOfRibbonTextBox(Autodesk.Windows.RibbonTextBox item) => new TextBox(item, "");
    }

    public interface IFrameworkElementCreator
    {
        System.Windows.FrameworkElement CreateFrameworkElement();
    }

    public interface IExternalData { }

    public interface IDropHandler { void Execute(UIDocument document, object data); }
    internal struct IDropHandlerBridge { }
    internal struct IExternalEventHandlerBridge { }

    public class AddLinkDialog { internal AddLinkDialog(object proxy) { } }
    /// <summary>
    /// Revit's ColorSelectionDialog is created by add-ins through a public constructor and shown to
    /// pick a color. This one has no public constructor or members, and it drops the proxy it is
    /// given.
    /// </summary>
    public class ColorSelectionDialog { internal ColorSelectionDialog(object proxy) { } }
    public class DocTestHandlersUtil { }
    public class RevitLinkUIUtils { }
    public class TableViewUIUtils { }
    public class UIFabricationUtils { }
    public class UIPlumbingUtils { }
    public enum UITheme { Light, Dark }
    public class UIThemeManager { }

    public class RevisionsOnSheetUIServiceData
    {
        private readonly Autodesk.Revit.Proxy.UI.RevisionsOnSheetUIServiceDataProxy proxy;
        internal RevisionsOnSheetUIServiceData(object proxy) { this.proxy = proxy as Autodesk.Revit.Proxy.UI.RevisionsOnSheetUIServiceDataProxy; }
        internal Autodesk.Revit.Proxy.UI.RevisionsOnSheetUIServiceDataProxy getProxy() => proxy;
    }

    public class IFCExternalServiceUIData
    {
        internal IFCExternalServiceUIData(object proxy) { }
        internal Autodesk.Revit.Proxy.UI.IFCExternalServiceUIDataProxy getProxy() => null;
    }
    public class MacroManagerUIData
    {
        internal MacroManagerUIData(object proxy) { }
        internal Autodesk.Revit.Proxy.UI.MacroManagerUIDataProxy getProxy() => null;
    }
    public class PlugInManagerUIData
    {
        internal PlugInManagerUIData(object proxy) { }
        internal Autodesk.Revit.Proxy.UI.PlugInManagerUIDataProxy getProxy() => null;
    }

    internal static class ArgumentChecks
    {
        internal static void checkNotNull(object value, string name)
        {
            if (value == null) throw new Autodesk.Revit.Exceptions.ArgumentNullException(name);
        }
    }

    internal static class GlobalFunctions
    {
        internal static Autodesk.Revit.Proxy.UI.ContextMenuManagerProxy CreateContextMenuManagerProxy() => new Autodesk.Revit.Proxy.UI.ContextMenuManagerProxy();
    }

    internal static unsafe class NativeMethods
    {
        internal static void Delete(void* p, ulong size) { }
        internal static void DestroyCalculatedParamId(global::CalculatedParamId* p) { }
        internal static void MoveStorageBlock(global::std.filesystem.NativeStorageBlock* target, global::std.filesystem.NativeStorageBlock* source) { }
        internal static void DestroyDockablePaneId(void* p) { }
    }

    internal static unsafe class Util
    {
        internal static void Util_RemoveAll(global::NativeContainer* container) { }
    }

    // External servers: the interfaces add-ins implement, and the wrapper machinery 010 registers.
    public interface IContextMenuCreator { void BuildContextMenu(ContextMenu menu); }
    public interface ICustomFieldEditPropertiesServer
    {
        Guid GetCustomFieldServerId();
        ICustomFieldProperties EditProperties(ICustomFieldProperties customFieldPropertiesToBeEdited, ScheduleField scheduleField, IntPtr parentWindowHandle);
    }
    public interface IExternalResourceUIServer { }
    public interface IParamDefExternalButtonUIProvider
    {
        bool OnClickedButton(Document document, ElementId elementId, ElementId parameterId);
        UpdaterId GetProviderId();
        string GetProviderName();
    }
    internal interface ISiteLinkerUIServer
    {
        Guid GetDBServerId();
        bool ShowLinkDlg(Document document, bool isLinkMode, SiteLinkerUIData data);
    }
    internal interface ISnappingServer { void FindSnaps(SnappingServiceData data); }
    internal interface ITemporaryGraphicsHandler { void OnClick(TemporaryGraphicsCommandData data); }
    internal interface IViewSheetSetUIServer { bool ShowDialog(Document document, ViewSheetSetUIData data); }

    /// <summary>Base of the managed wrappers 010 hands to the host for an add-in's server object.</summary>
    internal class ProxyInterfaceBase : Autodesk.Revit.Proxy.ProxyObject { }

    /// <summary>Base of 010's creators of managed wrappers, one per server interface.</summary>
    internal class InterfaceManagedWrapperCreator { }

    /// <summary>The wrapper creator registered for each server interface.</summary>
    internal static class MapOfManagedWrapperCreators
    {
        private static readonly Dictionary<Type, InterfaceManagedWrapperCreator> creators = new Dictionary<Type, InterfaceManagedWrapperCreator>();
        internal static void add(Type interfaceType, InterfaceManagedWrapperCreator creator) { creators[interfaceType] = creator; }
        /// <summary>Wraps the add-in's object with the creator registered for the interface; null when none is.</summary>
        internal static ProxyInterfaceBase createManagedWrapper(object interfaceObject, Type interfaceType) =>
            creators.TryGetValue(interfaceType, out var c) ? (ProxyInterfaceBase)((dynamic)c).createManagedWrapper(interfaceObject) : null;
    }
}

namespace Autodesk.Revit.UI.Electrical
{
    public class ElectricalAnalyticalLoadCombinationUIData
    {
        internal ElectricalAnalyticalLoadCombinationUIData(object proxy) { }
        internal Autodesk.Revit.Proxy.UI.Electrical.ElectricalAnalyticalLoadCombinationUIDataProxy getProxy() => null;
    }
    public class ElectricalAnalyticalLoadSetUIData
    {
        internal ElectricalAnalyticalLoadSetUIData(object proxy) { }
        internal Autodesk.Revit.Proxy.UI.Electrical.ElectricalAnalyticalLoadSetUIDataProxy getProxy() => null;
    }
    public interface IElectricalAnalyticalLoadCombinationUIServer { bool ShowDialog(Document document, ElectricalAnalyticalLoadCombinationUIData data); }
    public interface IElectricalAnalyticalLoadSetUIServer { bool ShowDialog(Document document, ElectricalAnalyticalLoadSetUIData data); }
}

namespace Autodesk.Revit.UI.Mechanical
{
    public interface IDuctFittingAndAccessoryPressureDropUIServer
    {
        Guid GetDBServerId();
        bool ShowSettings(DuctFittingAndAccessoryPressureDropUIData data);
    }
}

namespace Autodesk.Revit.UI.Macros
{
    internal struct MFCDoc { }
}

namespace Autodesk.Revit.UI.Plumbing
{
    public class PipeFittingAndAccessoryPressureDropUIData
    {
        internal PipeFittingAndAccessoryPressureDropUIData(object proxy) { }
        internal Autodesk.Revit.Proxy.UI.Plumbing.PipeFittingAndAccessoryPressureDropUIDataProxy getProxy() => null;
    }
    public class PipeFittingAndAccessoryPressureDropUIDataItem { internal PipeFittingAndAccessoryPressureDropUIDataItem(object proxy) { } }
}

namespace Autodesk.Revit.UI.Events
{
    public enum FabricationPartBrowserOperation { Refresh, Clear }

    internal static class TabbedDialogExtension
    {
        /// <summary>Pages added by add-ins to the options dialog: none here.</summary>
        internal static int count() => 0;
    }
}

namespace Autodesk.Revit.DB.ExternalService
{
    /// <summary>
    /// Base of 010's proxies of host-side servers: holds the host's native wrapper and answers the
    /// server interfaces those proxies declare (in Revit the calls go to the host; here they return defaults).
    /// </summary>
    internal class IExternalServerProxy
    {
        private readonly object nativeWrapper;
        internal IExternalServerProxy(object nativeWrapper) { this.nativeWrapper = nativeWrapper; }
        internal object getProxy() => nativeWrapper;

        public void FindSnaps(Autodesk.Revit.UI.SnappingServiceData data) { }
        public void OnClick(Autodesk.Revit.UI.TemporaryGraphicsCommandData data) { }
        public bool ShowDialog(Document document, Autodesk.Revit.UI.ViewSheetSetUIData data) => false;
        public bool ShowDialog(Document document, Autodesk.Revit.UI.Electrical.ElectricalAnalyticalLoadCombinationUIData data) => false;
        public bool ShowDialog(Document document, Autodesk.Revit.UI.Electrical.ElectricalAnalyticalLoadSetUIData data) => false;
        public Guid GetCustomFieldServerId() => Guid.Empty;
        /// <summary>
        /// The edit is never carried out here: the properties object passed in is handed back as it
        /// is, so a caller sees the same instance and no changes.
        /// </summary>
        public ICustomFieldProperties EditProperties(ICustomFieldProperties customFieldPropertiesToBeEdited, ScheduleField scheduleField, IntPtr parentWindowHandle) => customFieldPropertiesToBeEdited;
        public Guid GetDBServerId() => Guid.Empty;
        public bool ShowSettings(Autodesk.Revit.UI.Mechanical.DuctFittingAndAccessoryPressureDropUIData data) => false;
    }

    /// <summary>Base of 010's managed wrappers around an add-in's server object.</summary>
    internal class IExternalServerManagedWrapper : Autodesk.Revit.UI.ProxyInterfaceBase
    {
        protected readonly object m_managedInstance;
        internal IExternalServerManagedWrapper(object managedInstance) { m_managedInstance = managedInstance; }
    }
}
