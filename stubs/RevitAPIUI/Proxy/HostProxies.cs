// Stand-in for the Revit host's internal proxy types (Autodesk.Revit.Proxy.*) that 010's wrappers and
// converters name: plain classes with the members those files call, returning defaults.
#pragma warning disable CS0067, CS0649

namespace Autodesk.Revit.Proxy
{
    internal enum FabricationExportTypeProxy { }
    internal enum FabricationReportTypeProxy { }
}

namespace Autodesk.Revit.Proxy.ApplicationServices
{
    internal class ApplicationProxy : Autodesk.Revit.Proxy.ProxyObject
    {
    }
}

namespace Autodesk.Revit.Proxy.Creation
{
    internal class DocumentProxy : Autodesk.Revit.Proxy.ProxyObject
    {
    }
}

namespace Autodesk.Revit.Proxy.DB
{
    internal class ColorProxy : Autodesk.Revit.Proxy.ProxyObject
    {
    }
    internal enum ConnectorDomainTypeProxy { }
    internal enum ConnectorProfileTypeProxy { }
    internal class DocumentProxy : Autodesk.Revit.Proxy.ProxyObject
    {
    }
    internal class ElementIdProxy : Autodesk.Revit.Proxy.ProxyObject
    {
        public ElementIdProxy(global::Autodesk.Revit.DB.ElementId a0) { }
    }
    internal class ElementProxy : Autodesk.Revit.Proxy.ProxyObject
    {
    }
    internal class ElementTypeProxy : Autodesk.Revit.Proxy.ProxyObject
    {
    }
    internal class ExternalResourceLoadDataProxy : Autodesk.Revit.Proxy.ProxyObject
    {
    }
    internal enum ExternalResourceUIBrowseResultTypeProxy { }
    internal class FabricationItemFileProxy : Autodesk.Revit.Proxy.ProxyObject
    {
    }
    internal class FabricationServiceButtonProxy : Autodesk.Revit.Proxy.ProxyObject
    {
    }
    internal class FamilySymbolProxy : Autodesk.Revit.Proxy.ProxyObject
    {
    }
    internal class FormatOptionsProxy : Autodesk.Revit.Proxy.ProxyObject
    {
    }
    internal class ICustomFieldPropertiesBase : Autodesk.Revit.UI.ProxyInterfaceBase
    {
    }
    internal class IOpenFromCloudCallbackBase : Autodesk.Revit.UI.ProxyInterfaceBase
    {
    }
    internal class LinkLoadResultProxy : Autodesk.Revit.Proxy.ProxyObject
    {
    }
    internal class ModelPathProxy : Autodesk.Revit.Proxy.ProxyObject
    {
    }
    internal class OpenOptionsProxy : Autodesk.Revit.Proxy.ProxyObject
    {
    }
    internal class OutlineProxy : Autodesk.Revit.Proxy.ProxyObject
    {
    }
    internal class PlaneProxy : Autodesk.Revit.Proxy.ProxyObject
    {
    }
    internal class PointCloudInstanceProxy : Autodesk.Revit.Proxy.ProxyObject
    {
    }
    internal class PointCloudTypeProxy : Autodesk.Revit.Proxy.ProxyObject
    {
    }
    internal class RectangleProxy : Autodesk.Revit.Proxy.ProxyObject
    {
    }
    internal class ReferenceProxy : Autodesk.Revit.Proxy.ProxyObject
    {
    }
    internal class ScheduleFieldProxy : Autodesk.Revit.Proxy.ProxyObject
    {
    }
    internal enum SectionTypeProxy { }
    internal class TableViewProxy : Autodesk.Revit.Proxy.ProxyObject
    {
    }
    internal class UnitsProxy : Autodesk.Revit.Proxy.ProxyObject
    {
    }
    internal class UpdaterIdProxy : Autodesk.Revit.Proxy.ProxyObject
    {
    }
    internal class ViewProxy : Autodesk.Revit.Proxy.ProxyObject
    {
    }
    internal class XYZProxy : Autodesk.Revit.Proxy.ProxyObject
    {
    }
}

namespace Autodesk.Revit.Proxy.DB.ExtensibleStorage
{
    internal class EntityProxy : Autodesk.Revit.Proxy.ProxyObject
    {
    }
}

namespace Autodesk.Revit.Proxy.DB.Fabrication
{
    internal class FabricationPartSizeMapProxy : Autodesk.Revit.Proxy.ProxyObject
    {
    }
}

namespace Autodesk.Revit.Proxy.DB.Mechanical
{
    internal class DuctFittingAndAccessoryDataProxy : Autodesk.Revit.Proxy.ProxyObject
    {
    }
}

namespace Autodesk.Revit.Proxy.DB.Plumbing
{
    internal class PipeFittingAndAccessoryDataProxy : Autodesk.Revit.Proxy.ProxyObject
    {
    }
}

namespace Autodesk.Revit.Proxy.Exceptions
{
    internal class ApplicationExceptionProxy : Autodesk.Revit.Proxy.ProxyObject
    {
    }
    internal class ArgumentNullExceptionProxy : System.Exception
    {
        public ArgumentNullExceptionProxy(global::Autodesk.Revit.Proxy.Exceptions.FunctionIdProxy a0, object a1, string a2) { }
    }
    internal enum EditorInteractionTypeProxy { }
    internal class FunctionIdProxy : Autodesk.Revit.Proxy.ProxyObject
    {
        public FunctionIdProxy(string a0, int a1, string a2) { }
    }
}

namespace Autodesk.Revit.Proxy.UI
{
    internal class AddLinkDialogProxy : Autodesk.Revit.Proxy.ProxyObject
    {
    }
    internal class ColorSelectionDialogProxy : Autodesk.Revit.Proxy.ProxyObject
    {
    }
    internal class CommandMenuItemProxy : Autodesk.Revit.Proxy.ProxyObject
    {
    }
    internal class ContextMenuManagerProxy : Autodesk.Revit.Proxy.ProxyObject
    {
    }
    internal class ContextMenuProxy : Autodesk.Revit.Proxy.ProxyObject
    {
    }
    internal class DockablePaneProxy : Autodesk.Revit.Proxy.ProxyObject
    {
    }
    internal class DockablePaneStateProxy : Autodesk.Revit.Proxy.ProxyObject
    {
        public long getNativeObjectAsDockablePaneState() { return default; }
    }
    internal enum DockPositionProxy { }
    internal class DocTestHandlersUtilProxy : Autodesk.Revit.Proxy.ProxyObject
    {
    }
    internal enum DoubleClickActionProxy { }
    internal class DoubleClickOptionsProxy : Autodesk.Revit.Proxy.ProxyObject
    {
    }
    internal enum DoubleClickTargetProxy { }
    internal class ExternalCommandsDataProxy : Autodesk.Revit.Proxy.ProxyObject
    {
    }
    internal enum FaceBasedPlacementTypeProxy { }
    internal class FamilyInstancePlacingArgsProxy : Autodesk.Revit.Proxy.ProxyObject
    {
    }
    internal class FedRampSupportServiceProxy : Autodesk.Revit.Proxy.ProxyObject
    {
    }
    internal class FileDialogProxy : Autodesk.Revit.Proxy.ProxyObject
    {
    }
    internal class FileSaveDialogProxy : FileDialogProxy
    {
    }
    internal class FilterDialogProxy : Autodesk.Revit.Proxy.ProxyObject
    {
    }
    internal class IContextMenuCreatorBase : Autodesk.Revit.UI.ProxyInterfaceBase
    {
    }
    internal interface ICustomFieldEditPropertiesServerBase
    {
    }
    internal class ICustomFieldEditPropertiesServerNativeWrapper : Autodesk.Revit.Proxy.ProxyObject
    {
    }
    internal class IExternalResourceUIServerNativeWrapper : Autodesk.Revit.Proxy.ProxyObject
    {
    }
    internal class IFCExternalServiceUIDataProxy : Autodesk.Revit.Proxy.ProxyObject
    {
    }
    internal class IParamDefExternalButtonUIProviderBase : Autodesk.Revit.UI.ProxyInterfaceBase
    {
    }
    internal enum ItemSelectionDialogResultProxy { }
    internal class MacroManagerUIDataProxy : Autodesk.Revit.Proxy.ProxyObject
    {
    }
    internal class MacroManagerUIProxy : Autodesk.Revit.Proxy.ProxyObject
    {
    }
    internal class MenuItemProxy : Autodesk.Revit.Proxy.ProxyObject
    {
    }
    internal class ParamDefExternalButtonUIProviderRegistryProxy : Autodesk.Revit.Proxy.ProxyObject
    {
    }
    internal class PlugInManagerUIDataProxy : Autodesk.Revit.Proxy.ProxyObject
    {
    }
    internal class PlugInManagerUIProxy : Autodesk.Revit.Proxy.ProxyObject
    {
    }
    internal class ProjectBrowserItemInfoProxy : Autodesk.Revit.Proxy.ProxyObject
    {
    }
    internal class ProjectBrowserOptionsProxy : Autodesk.Revit.Proxy.ProxyObject
    {
    }
    internal class PromptForFamilyInstancePlacementOptionsProxy : Autodesk.Revit.Proxy.ProxyObject
    {
        public dynamic Duplicate() { return default; }
    }
    internal class RevisionsOnSheetUIServiceDataProxy : Autodesk.Revit.Proxy.ProxyObject
    {
    }
    internal class RevitCommandIdProxy : Autodesk.Revit.Proxy.ProxyObject
    {
    }
    internal class RevitFileInfoProxy : Autodesk.Revit.Proxy.ProxyObject
    {
    }
    internal class RevitLinkUIUtilsProxy : Autodesk.Revit.Proxy.ProxyObject
    {
    }
    internal class RibbonButtonOptionsProxy : Autodesk.Revit.Proxy.ProxyObject
    {
    }
    internal class SelectionUIOptionsProxy : Autodesk.Revit.Proxy.ProxyObject
    {
    }
    internal class SeparatorItemProxy : Autodesk.Revit.Proxy.ProxyObject
    {
    }
    internal class SiteLinkerUIDataProxy : Autodesk.Revit.Proxy.ProxyObject
    {
    }
    internal enum SketchGalleryOptionsProxy { }
    internal enum SnappingServersProxy { }
    internal class SnappingServiceDataProxy : Autodesk.Revit.Proxy.ProxyObject
    {
    }
    internal class SubMenuItemProxy : Autodesk.Revit.Proxy.ProxyObject
    {
    }
    internal class TableViewUIUtilsProxy : Autodesk.Revit.Proxy.ProxyObject
    {
    }
    internal class TemporaryGraphicsCommandDataProxy : Autodesk.Revit.Proxy.ProxyObject
    {
    }
    internal class TextEditorOptionsProxy : Autodesk.Revit.Proxy.ProxyObject
    {
    }
    internal enum ThemeTypeProxy { }
    internal class ThinLinesOptionsProxy : Autodesk.Revit.Proxy.ProxyObject
    {
    }
    internal class UIControlledApplicationProxy : Autodesk.Revit.Proxy.ProxyObject
    {
    }
    internal class UIDocumentProxy : Autodesk.Revit.Proxy.ProxyObject
    {
    }
    internal class UIFabricationUtilsProxy : Autodesk.Revit.Proxy.ProxyObject
    {
    }
    internal class UIPlumbingUtilsProxy : Autodesk.Revit.Proxy.ProxyObject
    {
    }
    internal class UISaveAsOptionsProxy : Autodesk.Revit.Proxy.ProxyObject
    {
    }
    internal class UIThemeManagerProxy : Autodesk.Revit.Proxy.ProxyObject
    {
    }
    internal enum UIThemeProxy { }
    internal class ViewSheetSetUIDataProxy : Autodesk.Revit.Proxy.ProxyObject
    {
    }
    internal class ViewSheetSetUIProxy : Autodesk.Revit.Proxy.ProxyObject
    {
    }
    internal class DocTranslateUIUtilProxy : Autodesk.Revit.Proxy.ProxyObject
    {
    }
    internal class ElemAttribDialogUtilProxy : Autodesk.Revit.Proxy.ProxyObject
    {
    }
    internal class FileOpenDialogProxy : Autodesk.Revit.Proxy.ProxyObject
    {
    }
    internal class ICustomFieldPropertiesProxy : Autodesk.Revit.Proxy.ProxyObject
    {
        public ICustomFieldPropertiesProxy(global::ICustomFieldPropertiesNativeWrapper a0) { }
        public ICustomFieldPropertiesBase getProxyAsICustomFieldPropertiesBase() { return default; }
    }
    internal class LicensingUtilsProxy : Autodesk.Revit.Proxy.ProxyObject
    {
    }
    internal class PointCloudSnappingUtilitiesProxy : Autodesk.Revit.Proxy.ProxyObject
    {
    }
    internal class ProjectBrowserDataProviderProxy : Autodesk.Revit.Proxy.ProxyObject
    {
    }
    internal class RecentFileProviderProxy : Autodesk.Revit.Proxy.ProxyObject
    {
    }
    internal interface ISiteLinkerUIServerBase { }
    internal interface ISnappingServerBase { }
    internal interface ITemporaryGraphicsHandlerBase { }
    internal interface IViewSheetSetUIServerBase { }
    internal class IContextMenuCreatorNativeWrapper : IContextMenuCreatorBase { }
    internal class IParamDefExternalButtonUIProviderNativeWrapper : IParamDefExternalButtonUIProviderBase { }
    internal class ISnappingServerNativeWrapper : Autodesk.Revit.Proxy.ProxyObject { }
    internal class ITemporaryGraphicsHandlerNativeWrapper : Autodesk.Revit.Proxy.ProxyObject { }
    internal class IViewSheetSetUIServerNativeWrapper : Autodesk.Revit.Proxy.ProxyObject { }
}

namespace Autodesk.Revit.Proxy.UI.Electrical
{
    internal class ElectricalAnalyticalLoadCombinationUIDataProxy : Autodesk.Revit.Proxy.ProxyObject
    {
    }
    internal class ElectricalAnalyticalLoadSetUIDataProxy : Autodesk.Revit.Proxy.ProxyObject
    {
    }
    internal interface IElectricalAnalyticalLoadCombinationUIServerBase
    {
    }
    internal class IElectricalAnalyticalLoadCombinationUIServerNativeWrapper : Autodesk.Revit.Proxy.ProxyObject
    {
    }
    internal interface IElectricalAnalyticalLoadSetUIServerBase
    {
    }
    internal class IElectricalAnalyticalLoadSetUIServerNativeWrapper : Autodesk.Revit.Proxy.ProxyObject
    {
    }
}

namespace Autodesk.Revit.Proxy.UI.Events
{
    internal class ApplicationClosingEventArgsProxy : Autodesk.Revit.Proxy.ProxyObject
    {
    }
    internal class BeforeExecutedEventArgsProxy : Autodesk.Revit.Proxy.ProxyObject
    {
    }
    internal class CanExecuteEventArgsProxy : Autodesk.Revit.Proxy.ProxyObject
    {
    }
    internal class CommandEventArgsProxy : Autodesk.Revit.Proxy.ProxyObject
    {
    }
    internal class DisplayingOptionsDialogEventArgsProxy : Autodesk.Revit.Proxy.ProxyObject
    {
        public unsafe global::DisplayingOptionsDialogEventArgs* getNativeObjectAsDisplayingOptionsDialogEventArgs() { return default; }
    }
    internal class DockableFrameFocusChangedEventArgsProxy : Autodesk.Revit.Proxy.ProxyObject
    {
    }
    internal class ExecutedEventArgsProxy : Autodesk.Revit.Proxy.ProxyObject
    {
    }
    internal class ExternalDataManagerChangedEventArgsProxy : Autodesk.Revit.Proxy.ProxyObject
    {
    }
    internal class FabricationPartBrowserChangedEventArgsProxy : Autodesk.Revit.Proxy.ProxyObject
    {
    }
    internal enum FabricationPartBrowserOperationProxy { }
    internal class FormulaEditingEventArgsProxy : Autodesk.Revit.Proxy.ProxyObject
    {
    }
    internal class MacroUpdatedEventArgsProxy : Autodesk.Revit.Proxy.ProxyObject
    {
    }
    internal class ProjectVisibilityOptionsChangedEventArgsProxy : Autodesk.Revit.Proxy.ProxyObject
    {
    }
    internal class RecentPinStatusChangedEventArgsProxy : Autodesk.Revit.Proxy.ProxyObject
    {
    }
    internal class SelectionChangedEventArgsProxy : Autodesk.Revit.Proxy.ProxyObject
    {
    }
    internal class ThemeChangedEventArgsProxy : Autodesk.Revit.Proxy.ProxyObject
    {
    }
    internal class TransferredProjectStandardsEventArgsProxy : Autodesk.Revit.Proxy.ProxyObject
    {
    }
    internal class TransferringProjectStandardsEventArgsProxy : Autodesk.Revit.Proxy.ProxyObject
    {
    }
    internal class UserInterfaceOptionsChangedEventArgsProxy : Autodesk.Revit.Proxy.ProxyObject
    {
    }
    internal class ViewActivatingEventArgsProxy : Autodesk.Revit.Proxy.ProxyObject
    {
    }
}

namespace Autodesk.Revit.Proxy.UI.Mechanical
{
    internal class DuctFittingAndAccessoryPressureDropUIDataItemProxy : Autodesk.Revit.Proxy.ProxyObject
    {
    }
    internal class DuctFittingAndAccessoryPressureDropUIDataProxy : Autodesk.Revit.Proxy.ProxyObject
    {
    }
    internal interface IDuctFittingAndAccessoryPressureDropUIServerBase
    {
    }
    internal class IDuctFittingAndAccessoryPressureDropUIServerNativeWrapper : Autodesk.Revit.Proxy.ProxyObject
    {
    }
}

namespace Autodesk.Revit.Proxy.UI.Plumbing
{
    internal class PipeFittingAndAccessoryPressureDropUIDataItemProxy : Autodesk.Revit.Proxy.ProxyObject
    {
    }
    internal class PipeFittingAndAccessoryPressureDropUIDataProxy : Autodesk.Revit.Proxy.ProxyObject
    {
    }
}

namespace Autodesk.Revit.Proxy.UI.Selection
{
    internal class SelectableInViewFilterProxy : Autodesk.Revit.Proxy.ProxyObject
    {
    }
    internal class SelectionProxy : Autodesk.Revit.Proxy.ProxyObject
    {
    }
}

namespace Autodesk.Revit.DB
{
    internal class IOpenFromCloudCallbackProxy
    {
        public global::Autodesk.Revit.Proxy.DB.IOpenFromCloudCallbackBase getProxyAsIOpenFromCloudCallbackBase() { return default; }
    }
}

namespace Autodesk.RevitAddIns
{
    internal class RevitAddInApplication : RevitAddInItem
    {
    }
    internal class RevitAddInCommand : RevitAddInItem
    {
    }
    /// <summary>
    /// This stub's RevitAddInItem has no members and is internal. The public RevitAddInItem in
    /// RevitAddInUtility is a public class that carries add-in manifest data such as Name, Assembly
    /// and FullClassName. Those values cannot be read through these stub classes or through
    /// RevitAddInApplication and RevitAddInCommand derived from it.
    /// </summary>
    internal class RevitAddInItem
    {
    }
    internal enum WarningType { FileDoesNotExist, InvalidApplication, ApplicationNotInitialized, ApplicationTooNew, InvalidCommand, CommandNotInitialized, CommandError, CommandTooNew, FailedException, InvalidPage, PageNotInitialized, PermissionDenied, MissingResource, InvalidResource }
}
