/*
 * Pairs public API types with the proxy types behind them, so that objects can move between the
 * two layers in either direction. Creator methods wrap an existing proxy in a new public object,
 * and Register*Map methods record each public/proxy type pair in PublicAPITypeMap. The Convert*
 * methods translate one value at a time. Value types and strings are copied, enums are cast by
 * number, and public objects are unwrapped to the proxy they hold. Proxy objects, callback
 * interfaces and collections are handed to shared ConvertProxyTo*, ToProxy* and FromProxy* helpers
 * of the same class. Every converter returns void and writes its result through a ref parameter,
 * which the caller must supply.
 */
using System;

#pragma warning disable 108

internal partial class Module1
{
    /// <summary>
    /// Each *_Creator method builds a public object around an existing proxy and returns it as
    /// System.Object. Its signature is the same for every type, so all creators can be called
    /// uniformly.
    /// </summary>
    internal static System.Object RevisionsOnSheetUIServiceData_RevisionsOnSheetUIServiceDataProxy_Creator(System.Object pProxy)
    {
       // The proxy is handed to the public constructor exactly as received. Nothing in this method
       // checks its type or whether it is null, so any such check belongs to the constructor.
       return new Autodesk.Revit.UI.RevisionsOnSheetUIServiceData(pProxy);
    }
    /// <summary>class "RevisionsOnSheetUIServiceData" implementation</summary>
    internal static void RegisterRevisionsOnSheetUIServiceDataMap()
    {
       // Each Register*Map method records which proxy type stands behind a public type in
       // PublicAPITypeMap. The first argument is the public type and the second is the proxy type,
       // and every registration keeps that order.
       System.Type ctrArt = typeof(Autodesk.Revit.Proxy.UI.RevisionsOnSheetUIServiceDataProxy);
       // Both typeof expressions are resolved at compile time. If either type is renamed or
       // removed, the build fails instead of this registration failing at run time.
       PublicAPITypeMap.registerPublicTypeMap(typeof(Autodesk.Revit.UI.RevisionsOnSheetUIServiceData), ctrArt);
    }
    /// <summary>
    /// This creator has the same shape as the others. Its result is typed System.Object, so a
    /// caller that needs a RevitCommandId must cast the returned value.
    /// </summary>
    internal static System.Object RevitCommandId_RevitCommandIdProxy_Creator(System.Object pProxy)
    {
       // The new RevitCommandId keeps a reference to pProxy. It is not looked up in
       // PublicAPITypeMap here; the map only records which type pairs belong together.
       return new Autodesk.Revit.UI.RevitCommandId(pProxy);
    }
    /// <summary>class "RevitCommandId" implementation</summary>
    internal static void RegisterRevitCommandIdMap()
    {
       // ctrArt holds the proxy-side Type, which is passed as the second argument, just as in
       // every other registration.
       System.Type ctrArt = typeof(Autodesk.Revit.Proxy.UI.RevitCommandIdProxy);
       PublicAPITypeMap.registerPublicTypeMap(typeof(Autodesk.Revit.UI.RevitCommandId), ctrArt);
    }
    internal static System.Object RibbonButtonOptions_RibbonButtonOptionsProxy_Creator(System.Object pProxy)
    {
       // The result is a fresh wrapper on each call, so calling this twice with the same proxy
       // gives two distinct RibbonButtonOptions objects.
       return new Autodesk.Revit.UI.RibbonButtonOptions(pProxy);
    }
    /// <summary>class "RibbonButtonOptions" implementation</summary>
    internal static void RegisterRibbonButtonOptionsMap()
    {
       System.Type ctrArt = typeof(Autodesk.Revit.Proxy.UI.RibbonButtonOptionsProxy);
       PublicAPITypeMap.registerPublicTypeMap(typeof(Autodesk.Revit.UI.RibbonButtonOptions), ctrArt);
    }
    /// <summary>class "RevitLinkUIUtils" implementation</summary>
    internal static void RegisterRevitLinkUIUtilsMap()
    {
       // RevitLinkUIUtils gets a type mapping but has no _Creator method beside it, so only the
       // type pairing is recorded for it.
       System.Type ctrArt = typeof(Autodesk.Revit.Proxy.UI.RevitLinkUIUtilsProxy);
       PublicAPITypeMap.registerPublicTypeMap(typeof(Autodesk.Revit.UI.RevitLinkUIUtils), ctrArt);
    }
    internal static System.Object SelectableInViewFilter_SelectableInViewFilterProxy_Creator(System.Object pProxy)
    {
       // The public type sits in the Selection sub-namespace, and the registration below uses the
       // matching Selection namespace on the proxy side. Both qualified names must be kept in step
       // if either one moves.
       return new Autodesk.Revit.UI.Selection.SelectableInViewFilter(pProxy);
    }
    /// <summary>class "SelectableInViewFilter" implementation</summary>
    internal static void RegisterSelectableInViewFilterMap()
    {
       // The proxy Type comes from the Proxy.UI.Selection namespace, which mirrors the namespace
       // of the public filter type.
       System.Type ctrArt = typeof(Autodesk.Revit.Proxy.UI.Selection.SelectableInViewFilterProxy);
       PublicAPITypeMap.registerPublicTypeMap(typeof(Autodesk.Revit.UI.Selection.SelectableInViewFilter), ctrArt);
    }
    internal static System.Object SelectionChangedEventArgs_SelectionChangedEventArgsProxy_Creator(System.Object pProxy)
    {
       // Event-argument objects are built from a proxy in the same way as data objects. The proxy
       // is wrapped, not copied.
       return new Autodesk.Revit.UI.Events.SelectionChangedEventArgs(pProxy);
    }
    /// <summary>class "SelectionChangedEventArgs" implementation</summary>
    internal static void RegisterSelectionChangedEventArgsMap()
    {
       // Event-argument types live under Events on both sides, and this pairing keeps the two
       // namespaces matched.
       System.Type ctrArt = typeof(Autodesk.Revit.Proxy.UI.Events.SelectionChangedEventArgsProxy);
       PublicAPITypeMap.registerPublicTypeMap(typeof(Autodesk.Revit.UI.Events.SelectionChangedEventArgs), ctrArt);
    }
    internal static System.Object SelectionUIOptions_SelectionUIOptionsProxy_Creator(System.Object pProxy)
    {
       // SelectionUIOptions is constructed around the given proxy. Any setting read through the
       // wrapper therefore reflects that proxy's state.
       return new Autodesk.Revit.UI.SelectionUIOptions(pProxy);
    }
    /// <summary>class "SelectionUIOptions" implementation</summary>
    internal static void RegisterSelectionUIOptionsMap()
    {
       System.Type ctrArt = typeof(Autodesk.Revit.Proxy.UI.SelectionUIOptionsProxy);
       PublicAPITypeMap.registerPublicTypeMap(typeof(Autodesk.Revit.UI.SelectionUIOptions), ctrArt);
    }
    internal static System.Object SiteLinkerUIData_SiteLinkerUIDataProxy_Creator(System.Object pProxy)
    {
       // The creator wraps the proxy and returns the public SiteLinkerUIData typed as object, like
       // every other creator.
       return new Autodesk.Revit.UI.SiteLinkerUIData(pProxy);
    }
    /// <summary>class "SiteLinkerUIData" implementation</summary>
    internal static void RegisterSiteLinkerUIDataMap()
    {
       System.Type ctrArt = typeof(Autodesk.Revit.Proxy.UI.SiteLinkerUIDataProxy);
       PublicAPITypeMap.registerPublicTypeMap(typeof(Autodesk.Revit.UI.SiteLinkerUIData), ctrArt);
    }
    internal static System.Object SnappingServiceData_SnappingServiceDataProxy_Creator(System.Object pProxy)
    {
       // SnappingServiceData is built from the proxy that is passed in, and no other state is
       // involved.
       return new Autodesk.Revit.UI.SnappingServiceData(pProxy);
    }
    /// <summary>class "SnappingServiceData" implementation</summary>
    internal static void RegisterSnappingServiceDataMap()
    {
       System.Type ctrArt = typeof(Autodesk.Revit.Proxy.UI.SnappingServiceDataProxy);
       PublicAPITypeMap.registerPublicTypeMap(typeof(Autodesk.Revit.UI.SnappingServiceData), ctrArt);
    }
    /// <summary>class "TableViewUIUtils" implementation</summary>
    internal static void RegisterTableViewUIUtilsMap()
    {
       // TableViewUIUtils, like RevitLinkUIUtils, is registered without a creator alongside it.
       System.Type ctrArt = typeof(Autodesk.Revit.Proxy.UI.TableViewUIUtilsProxy);
       PublicAPITypeMap.registerPublicTypeMap(typeof(Autodesk.Revit.UI.TableViewUIUtils), ctrArt);
    }
    internal static System.Object TemporaryGraphicsCommandData_TemporaryGraphicsCommandDataProxy_Creator(System.Object pProxy)
    {
       // The new TemporaryGraphicsCommandData wraps pProxy. Callers receive it as object.
       return new Autodesk.Revit.UI.TemporaryGraphicsCommandData(pProxy);
    }
    /// <summary>class "TemporaryGraphicsCommandData" implementation</summary>
    internal static void RegisterTemporaryGraphicsCommandDataMap()
    {
       System.Type ctrArt = typeof(Autodesk.Revit.Proxy.UI.TemporaryGraphicsCommandDataProxy);
       PublicAPITypeMap.registerPublicTypeMap(typeof(Autodesk.Revit.UI.TemporaryGraphicsCommandData), ctrArt);
    }
    internal static System.Object TextEditorOptions_TextEditorOptionsProxy_Creator(System.Object pProxy)
    {
       // This creator wraps the proxy in a public TextEditorOptions object.
       return new Autodesk.Revit.UI.TextEditorOptions(pProxy);
    }
    /// <summary>class "TextEditorOptions" implementation</summary>
    internal static void RegisterTextEditorOptionsMap()
    {
       System.Type ctrArt = typeof(Autodesk.Revit.Proxy.UI.TextEditorOptionsProxy);
       PublicAPITypeMap.registerPublicTypeMap(typeof(Autodesk.Revit.UI.TextEditorOptions), ctrArt);
    }
    internal static System.Object ThemeChangedEventArgs_ThemeChangedEventArgsProxy_Creator(System.Object pProxy)
    {
       // The wrapper for ThemeChangedEventArgs is built here. The theme value it carries is
       // converted later, through ConvertProxyUIThemeToPublic.
       return new Autodesk.Revit.UI.Events.ThemeChangedEventArgs(pProxy);
    }
    /// <summary>class "ThemeChangedEventArgs" implementation</summary>
    internal static void RegisterThemeChangedEventArgsMap()
    {
       System.Type ctrArt = typeof(Autodesk.Revit.Proxy.UI.Events.ThemeChangedEventArgsProxy);
       PublicAPITypeMap.registerPublicTypeMap(typeof(Autodesk.Revit.UI.Events.ThemeChangedEventArgs), ctrArt);
    }
    internal static System.Object ThinLinesOptions_ThinLinesOptionsProxy_Creator(System.Object pProxy)
    {
       // This creator wraps the proxy in a public ThinLinesOptions object.
       return new Autodesk.Revit.UI.ThinLinesOptions(pProxy);
    }
    /// <summary>class "ThinLinesOptions" implementation</summary>
    internal static void RegisterThinLinesOptionsMap()
    {
       System.Type ctrArt = typeof(Autodesk.Revit.Proxy.UI.ThinLinesOptionsProxy);
       PublicAPITypeMap.registerPublicTypeMap(typeof(Autodesk.Revit.UI.ThinLinesOptions), ctrArt);
    }
    internal static System.Object TransferringProjectStandardsEventArgs_TransferringProjectStandardsEventArgsProxy_Creator(System.Object pProxy)
    {
       // The Transferring creator is separate from the Transferred creator, and each is registered
       // against its own proxy type.
       return new Autodesk.Revit.UI.Events.TransferringProjectStandardsEventArgs(pProxy);
    }
    /// <summary>class "TransferringProjectStandardsEventArgs" implementation</summary>
    internal static void RegisterTransferringProjectStandardsEventArgsMap()
    {
       System.Type ctrArt = typeof(Autodesk.Revit.Proxy.UI.Events.TransferringProjectStandardsEventArgsProxy);
       PublicAPITypeMap.registerPublicTypeMap(typeof(Autodesk.Revit.UI.Events.TransferringProjectStandardsEventArgs), ctrArt);
    }
    internal static System.Object TransferredProjectStandardsEventArgs_TransferredProjectStandardsEventArgsProxy_Creator(System.Object pProxy)
    {
       // This is the counterpart of the Transferring creator above. The two types must not be
       // swapped in either the creator or the registration.
       return new Autodesk.Revit.UI.Events.TransferredProjectStandardsEventArgs(pProxy);
    }
    /// <summary>class "TransferredProjectStandardsEventArgs" implementation</summary>
    internal static void RegisterTransferredProjectStandardsEventArgsMap()
    {
       System.Type ctrArt = typeof(Autodesk.Revit.Proxy.UI.Events.TransferredProjectStandardsEventArgsProxy);
       PublicAPITypeMap.registerPublicTypeMap(typeof(Autodesk.Revit.UI.Events.TransferredProjectStandardsEventArgs), ctrArt);
    }
    /// <summary>
    /// Resolves the proxy-side callback for a public IOpenFromCloudCallback, leaving pProxy null
    /// when the input is null. The three branches are checked in order, and the null test must come
    /// first because the other two branches dereference pPublic.
    /// </summary>
    internal static void ToProxyOpenFromCloudCallback(Autodesk.Revit.DB.IOpenFromCloudCallback pPublic, ref Autodesk.Revit.Proxy.DB.IOpenFromCloudCallbackBase pProxy)
    {
      if (null == pPublic)
      {
        pProxy = null;
      }
      else
      if (pPublic is Autodesk.Revit.DB.IOpenFromCloudCallbackProxy)
      {
        // The preceding "is" test has already passed, so this "as" cannot yield null and cvol can
        // be dereferenced directly.
        Autodesk.Revit.DB.IOpenFromCloudCallbackProxy cvol = pPublic as Autodesk.Revit.DB.IOpenFromCloudCallbackProxy;
        // A public object that already wraps a proxy callback returns that callback itself. No new
        // managed wrapper is created, so the proxy identity is kept on the round trip.
        pProxy = cvol.getProxyAsIOpenFromCloudCallbackBase();
      }
      else
      {
        // Any other implementation, such as a callback written by an add-in, gets a managed
        // wrapper from the creator map, keyed by the public interface type. The result is taken
        // with "as", so pProxy comes out null rather than throwing if the created wrapper is not
        // an IOpenFromCloudCallbackBase.
        pProxy = MapOfManagedWrapperCreators.createManagedWrapper((object)pPublic, typeof(Autodesk.Revit.DB.IOpenFromCloudCallback)) as Autodesk.Revit.Proxy.DB.IOpenFromCloudCallbackBase;
      }
    }
    /// <summary>
    /// UIApplication is wrapped around the proxy on each call, so repeated calls give separate
    /// wrapper objects over the same proxy.
    /// </summary>
    internal static System.Object UIApplication_UIApplicationProxy_Creator(System.Object pProxy)
    {
       // The proxy is passed as System.Object, so the UIApplication constructor receives it
       // without any cast at this point.
       return new Autodesk.Revit.UI.UIApplication(pProxy);
    }
    /// <summary>class "UIApplication" implementation</summary>
    internal static void RegisterUIApplicationMap()
    {
       System.Type ctrArt = typeof(Autodesk.Revit.Proxy.UI.UIApplicationProxy);
       PublicAPITypeMap.registerPublicTypeMap(typeof(Autodesk.Revit.UI.UIApplication), ctrArt);
    }
    internal static System.Object UIDocument_UIDocumentProxy_Creator(System.Object pProxy)
    {
       // UIDocument is created around the proxy it is given. Whether it matches a UIDocumentProxy
       // is not checked here.
       return new Autodesk.Revit.UI.UIDocument(pProxy);
    }
    /// <summary>class "UIDocument" implementation</summary>
    internal static void RegisterUIDocumentMap()
    {
       System.Type ctrArt = typeof(Autodesk.Revit.Proxy.UI.UIDocumentProxy);
       PublicAPITypeMap.registerPublicTypeMap(typeof(Autodesk.Revit.UI.UIDocument), ctrArt);
    }
    /// <summary>class "UIFabricationUtils" implementation</summary>
    internal static void RegisterUIFabricationUtilsMap()
    {
       // UIFabricationUtils is registered as a pair only, with no creator beside it.
       System.Type ctrArt = typeof(Autodesk.Revit.Proxy.UI.UIFabricationUtilsProxy);
       PublicAPITypeMap.registerPublicTypeMap(typeof(Autodesk.Revit.UI.UIFabricationUtils), ctrArt);
    }
    /// <summary>class "UIPlumbingUtils" implementation</summary>
    internal static void RegisterUIPlumbingUtilsMap()
    {
       // UIPlumbingUtils is also a pair-only registration.
       System.Type ctrArt = typeof(Autodesk.Revit.Proxy.UI.UIPlumbingUtilsProxy);
       PublicAPITypeMap.registerPublicTypeMap(typeof(Autodesk.Revit.UI.UIPlumbingUtils), ctrArt);
    }
    internal static System.Object UISaveAsOptions_UISaveAsOptionsProxy_Creator(System.Object pProxy)
    {
       // This creator wraps the proxy in a public UISaveAsOptions object.
       return new Autodesk.Revit.UI.UISaveAsOptions(pProxy);
    }
    /// <summary>class "UISaveAsOptions" implementation</summary>
    internal static void RegisterUISaveAsOptionsMap()
    {
       System.Type ctrArt = typeof(Autodesk.Revit.Proxy.UI.UISaveAsOptionsProxy);
       PublicAPITypeMap.registerPublicTypeMap(typeof(Autodesk.Revit.UI.UISaveAsOptions), ctrArt);
    }
    internal static System.Object UIView_UIViewProxy_Creator(System.Object pProxy)
    {
       // Each call creates a new UIView wrapper around the given proxy.
       return new Autodesk.Revit.UI.UIView(pProxy);
    }
    /// <summary>class "UIView" implementation</summary>
    internal static void RegisterUIViewMap()
    {
       System.Type ctrArt = typeof(Autodesk.Revit.Proxy.UI.UIViewProxy);
       PublicAPITypeMap.registerPublicTypeMap(typeof(Autodesk.Revit.UI.UIView), ctrArt);
    }
    internal static System.Object UserInterfaceOptionsChangedEventArgs_UserInterfaceOptionsChangedEventArgsProxy_Creator(System.Object pProxy)
    {
       // This creator wraps the proxy for the options-changed event arguments.
       return new Autodesk.Revit.UI.Events.UserInterfaceOptionsChangedEventArgs(pProxy);
    }
    /// <summary>class "UserInterfaceOptionsChangedEventArgs" implementation</summary>
    internal static void RegisterUserInterfaceOptionsChangedEventArgsMap()
    {
       System.Type ctrArt = typeof(Autodesk.Revit.Proxy.UI.Events.UserInterfaceOptionsChangedEventArgsProxy);
       PublicAPITypeMap.registerPublicTypeMap(typeof(Autodesk.Revit.UI.Events.UserInterfaceOptionsChangedEventArgs), ctrArt);
    }
    internal static System.Object ViewActivatedEventArgs_ViewActivatedEventArgsProxy_Creator(System.Object pProxy)
    {
       // ViewActivated and ViewActivating below are separate types, each with its own creator and
       // proxy mapping.
       return new Autodesk.Revit.UI.Events.ViewActivatedEventArgs(pProxy);
    }
    /// <summary>class "ViewActivatedEventArgs" implementation</summary>
    internal static void RegisterViewActivatedEventArgsMap()
    {
       System.Type ctrArt = typeof(Autodesk.Revit.Proxy.UI.Events.ViewActivatedEventArgsProxy);
       PublicAPITypeMap.registerPublicTypeMap(typeof(Autodesk.Revit.UI.Events.ViewActivatedEventArgs), ctrArt);
    }
    internal static System.Object ViewActivatingEventArgs_ViewActivatingEventArgsProxy_Creator(System.Object pProxy)
    {
       // This creator wraps the proxy for the view-activating event arguments.
       return new Autodesk.Revit.UI.Events.ViewActivatingEventArgs(pProxy);
    }
    /// <summary>class "ViewActivatingEventArgs" implementation</summary>
    internal static void RegisterViewActivatingEventArgsMap()
    {
       System.Type ctrArt = typeof(Autodesk.Revit.Proxy.UI.Events.ViewActivatingEventArgsProxy);
       PublicAPITypeMap.registerPublicTypeMap(typeof(Autodesk.Revit.UI.Events.ViewActivatingEventArgs), ctrArt);
    }
    internal static System.Object ViewSheetSetUI_ViewSheetSetUIProxy_Creator(System.Object pProxy)
    {
       // ViewSheetSetUI and ViewSheetSetUIData are distinct pairs. Each is registered with its own
       // proxy type.
       return new Autodesk.Revit.UI.ViewSheetSetUI(pProxy);
    }
    /// <summary>class "ViewSheetSetUI" implementation</summary>
    internal static void RegisterViewSheetSetUIMap()
    {
       System.Type ctrArt = typeof(Autodesk.Revit.Proxy.UI.ViewSheetSetUIProxy);
       PublicAPITypeMap.registerPublicTypeMap(typeof(Autodesk.Revit.UI.ViewSheetSetUI), ctrArt);
    }
    internal static System.Object ViewSheetSetUIData_ViewSheetSetUIDataProxy_Creator(System.Object pProxy)
    {
       // This creator wraps the proxy in a public ViewSheetSetUIData object.
       return new Autodesk.Revit.UI.ViewSheetSetUIData(pProxy);
    }
    /// <summary>class "ViewSheetSetUIData" implementation</summary>
    internal static void RegisterViewSheetSetUIDataMap()
    {
       System.Type ctrArt = typeof(Autodesk.Revit.Proxy.UI.ViewSheetSetUIDataProxy);
       PublicAPITypeMap.registerPublicTypeMap(typeof(Autodesk.Revit.UI.ViewSheetSetUIData), ctrArt);
    }
    /// <summary>
    /// The Int32, String, IntPtr and Guid converters copy the value across unchanged. They exist
    /// only so every type has a converter of the same shape, with a source argument and a ref
    /// result.
    /// </summary>
    internal static void ConvertProxyIntToPublic(System.Int32 pProxyObj, ref System.Int32 pPublicObj)
    {
       // For example, 42 goes in and 42 comes out. No range check is needed because both sides are
       // Int32.
       pPublicObj = pProxyObj;
    }
    /// <summary>
    /// Enum conversions are plain numeric casts in both directions, so they depend on the public
    /// and proxy enums declaring the same underlying values. An unmatched value still casts without
    /// error and simply has no named member.
    /// </summary>
    internal static void ConvertPublicUIThemeToProxy(Autodesk.Revit.UI.UITheme pPublicObj, ref Autodesk.Revit.Proxy.UI.UIThemeProxy pProxyObj)
    {
       // The cast keeps the number and ignores the name. A public member whose value is 1 becomes
       // whichever proxy member is declared as 1, even if that member has a different name.
       pProxyObj = (Autodesk.Revit.Proxy.UI.UIThemeProxy)pPublicObj;
    }
    /// <summary>
    /// String references are passed through as they are, and a null string stays null.
    /// </summary>
    internal static void ConvertProxyStringToPublic(System.String pProxyObj, ref System.String pPublicObj)
    {
       // Strings are immutable, so sharing one reference means neither side can change the other's
       // text.
       pPublicObj = pProxyObj;
    }
    internal static void ConvertProxyColorToPublic(Autodesk.Revit.Proxy.DB.ColorProxy pProxyObj, ref Autodesk.Revit.DB.Color pPublicObj)
    {
       // The public Color is produced by ConvertProxyToColor. What happens on a null proxy is
       // decided there, not here.
       ConvertProxyToColor(pProxyObj, ref pPublicObj);
    }
    internal static void ConvertProxyUIThemeToPublic(Autodesk.Revit.Proxy.UI.UIThemeProxy pProxyObj, ref Autodesk.Revit.UI.UITheme pPublicObj)
    {
       // This is the reverse of ConvertPublicUIThemeToProxy. Casting a value to the proxy enum and
       // back returns the same number.
       pPublicObj = (Autodesk.Revit.UI.UITheme)pProxyObj;
    }
    /// <summary>
    /// Color is reached through the APIObject base to get its proxy. The "as" cast yields null if
    /// that proxy is not a ColorProxy, rather than throwing.
    /// </summary>
    internal static void ConvertPublicColorToProxy(Autodesk.Revit.DB.Color pPublicObj, ref Autodesk.Revit.Proxy.DB.ColorProxy pProxyObj)
    {
      if (null == pPublicObj)
      {
        pProxyObj = null;
      }
      else
      {
        // If Color hides getProxy with its own member, the upcast to APIObject makes this call
        // resolve to the APIObject version.
        pProxyObj = ((Autodesk.Revit.DB.APIObject)pPublicObj).getProxy() as Autodesk.Revit.Proxy.DB.ColorProxy;
      }
    }
    internal static void ConvertProxyItemSelectionDialogResultToPublic(Autodesk.Revit.Proxy.UI.ItemSelectionDialogResultProxy pProxyObj, ref Autodesk.Revit.UI.ItemSelectionDialogResult pPublicObj)
    {
       // The dialog result is cast by value, so it has no null case. Every proxy value yields some
       // public value.
       pPublicObj = (Autodesk.Revit.UI.ItemSelectionDialogResult)pProxyObj;
    }
    /// <summary>
    /// Public-to-proxy object conversions map null to null and otherwise unwrap the proxy the
    /// public object holds. The direct cast throws InvalidCastException if the stored proxy has an
    /// unexpected type.
    /// </summary>
    internal static void ConvertPublicContextMenuToProxy(Autodesk.Revit.UI.ContextMenu pPublicObj, ref Autodesk.Revit.Proxy.UI.ContextMenuProxy pProxyObj)
    {
      if (pPublicObj == null)
      {
        pProxyObj = null;
      }
      else
      {
        // getProxy is called on ContextMenu directly, without a base cast as in the Color and View
        // converters. It resolves to whichever getProxy ContextMenu exposes.
        pProxyObj = (Autodesk.Revit.Proxy.UI.ContextMenuProxy)pPublicObj.getProxy();
      }
    }
    internal static void ConvertPublicMenuItemToProxy(Autodesk.Revit.UI.MenuItem pPublicObj, ref Autodesk.Revit.Proxy.UI.MenuItemProxy pProxyObj)
    {
      if (pPublicObj == null)
      {
        pProxyObj = null;
      }
      else
      {
        // This follows the same rule as ContextMenu: null maps to null, and otherwise the stored
        // proxy must be a MenuItemProxy or the cast throws.
        pProxyObj = (Autodesk.Revit.Proxy.UI.MenuItemProxy)pPublicObj.getProxy();
      }
    }
    /// <summary>
    /// Proxy-to-public object conversions are handed to a shared ConvertProxyTo* routine. Null
    /// handling and construction of the public object happen there, not here.
    /// </summary>
    internal static void ConvertProxyContextMenuManagerToPublic(Autodesk.Revit.Proxy.UI.ContextMenuManagerProxy pProxyObj, ref Autodesk.Revit.UI.ContextMenuManager pPublicObj)
    {
      ConvertProxyToContextMenuManager(pProxyObj, ref pPublicObj);
    }
    /// <summary>
    /// Callback interfaces go through a dedicated routine, because the public value may be an
    /// add-in implementation that has no proxy of its own yet.
    /// </summary>
    internal static void ConvertPublicContextMenuCreatorToProxy(Autodesk.Revit.UI.IContextMenuCreator pPublicObj, ref Autodesk.Revit.Proxy.UI.IContextMenuCreatorBase pProxyObj)
    {
       ConvertContextMenuCreatorToProxy(pPublicObj, ref pProxyObj);
    }
    internal static void ConvertPublicIntToProxy(System.Int32 pPublicObj, ref System.Int32 pProxyObj)
    {
       // This is the mirror of ConvertProxyIntToPublic, a plain Int32 copy in the public-to-proxy
       // direction.
       pProxyObj = pPublicObj;
    }
    internal static void ConvertPublicDocumentToProxy(Autodesk.Revit.DB.Document pPublicObj, ref Autodesk.Revit.Proxy.DB.DocumentProxy pProxyObj)
    {
      if (null == pPublicObj)
      {
        pProxyObj = null;
      }
      else
      {
        // A null document stays null. This lets an optional Document argument pass through without
        // a proxy.
        pProxyObj = (Autodesk.Revit.Proxy.DB.DocumentProxy)pPublicObj.getProxy();
      }
    }
    internal static void ConvertProxyDockablePaneIdToPublic(Autodesk.Revit.Proxy.UI.DockablePaneIdProxy pProxyObj, ref Autodesk.Revit.UI.DockablePaneId pPublicObj)
    {
      // The public DockablePaneId is built by ConvertProxyToDockablePaneId, which also decides
      // what a null proxy becomes.
      ConvertProxyToDockablePaneId(pProxyObj, ref pPublicObj);
    }
    internal static void ConvertProxyDockPositionToPublic(Autodesk.Revit.Proxy.UI.DockPositionProxy pProxyObj, ref Autodesk.Revit.UI.DockPosition pPublicObj)
    {
       // This method and the next are inverses. A DockPosition converted to proxy and back keeps
       // its numeric value.
       pPublicObj = (Autodesk.Revit.UI.DockPosition)pProxyObj;
    }
    internal static void ConvertPublicDockPositionToProxy(Autodesk.Revit.UI.DockPosition pPublicObj, ref Autodesk.Revit.Proxy.UI.DockPositionProxy pProxyObj)
    {
       // This is the public-to-proxy cast for DockPosition. Values without a matching proxy member
       // still pass through.
       pProxyObj = (Autodesk.Revit.Proxy.UI.DockPositionProxy)pPublicObj;
    }
    internal static void ConvertProxyRectangleToPublic(Autodesk.Revit.Proxy.DB.RectangleProxy pProxyObj, ref Autodesk.Revit.DB.Rectangle pPublicObj)
    {
       // Proxy rectangles become public Rectangle objects through ConvertProxyToRectangle.
       ConvertProxyToRectangle(pProxyObj, ref pPublicObj);
    }
    internal static void ConvertPublicRectangleToProxy(Autodesk.Revit.DB.Rectangle pPublicObj, ref Autodesk.Revit.Proxy.DB.RectangleProxy pProxyObj)
    {
      if (pPublicObj == null)
      {
        pProxyObj = null;
      }
      else
      {
        // Rectangle uses the checked cast, so a stored proxy of another type throws
        // InvalidCastException instead of becoming null.
        pProxyObj = (Autodesk.Revit.Proxy.DB.RectangleProxy)pPublicObj.getProxy();
      }
    }
    internal static void ConvertPublicDockablePaneToProxy(Autodesk.Revit.UI.DockablePane pPublicObj, ref Autodesk.Revit.Proxy.UI.DockablePaneProxy pProxyObj)
    {
      if (pPublicObj == null)
      {
        pProxyObj = null;
      }
      else
      {
        // A null pane maps to null. Any other pane must hold a DockablePaneProxy.
        pProxyObj = (Autodesk.Revit.Proxy.UI.DockablePaneProxy)pPublicObj.getProxy();
      }
    }
    internal static void ConvertProxyDoubleClickOptionsToPublic(Autodesk.Revit.Proxy.UI.DoubleClickOptionsProxy pProxyObj, ref Autodesk.Revit.UI.DoubleClickOptions pPublicObj)
    {
      // DoubleClickOptions are only converted from proxy to public in this method. The work is
      // done by ConvertProxyToDoubleClickOptions.
      ConvertProxyToDoubleClickOptions(pProxyObj, ref pPublicObj);
    }
    internal static void ConvertPublicDoubleClickTargetToProxy(Autodesk.Revit.UI.DoubleClickTarget pPublicObj, ref Autodesk.Revit.Proxy.UI.DoubleClickTargetProxy pProxyObj)
    {
       // DoubleClickTarget is converted only in the public-to-proxy direction, by a numeric cast.
       pProxyObj = (Autodesk.Revit.Proxy.UI.DoubleClickTargetProxy)pPublicObj;
    }
    internal static void ConvertProxyDoubleClickActionToPublic(Autodesk.Revit.Proxy.UI.DoubleClickActionProxy pProxyObj, ref Autodesk.Revit.UI.DoubleClickAction pPublicObj)
    {
       // This method and the next form a matched pair of numeric casts for DoubleClickAction.
       pPublicObj = (Autodesk.Revit.UI.DoubleClickAction)pProxyObj;
    }
    internal static void ConvertPublicDoubleClickActionToProxy(Autodesk.Revit.UI.DoubleClickAction pPublicObj, ref Autodesk.Revit.Proxy.UI.DoubleClickActionProxy pProxyObj)
    {
       // This is the public-to-proxy half of the DoubleClickAction pair.
       pProxyObj = (Autodesk.Revit.Proxy.UI.DoubleClickActionProxy)pPublicObj;
    }
    internal static void ConvertProxyEntityToPublic(Autodesk.Revit.Proxy.DB.ExtensibleStorage.EntityProxy pProxyObj, ref Autodesk.Revit.DB.ExtensibleStorage.Entity pPublicObj)
    {
      // The helper name carries the ExtensibleStorage qualifier, but it takes the same
      // proxy-and-ref arguments as the other ConvertProxyTo* routines.
      ConvertProxyToExtensibleStorageEntity(pProxyObj, ref pPublicObj);
    }
    internal static void ConvertPublicEntityToProxy(Autodesk.Revit.DB.ExtensibleStorage.Entity pPublicObj, ref Autodesk.Revit.Proxy.DB.ExtensibleStorage.EntityProxy pProxyObj)
    {
      if (pPublicObj == null)
      {
        pProxyObj = null;
      }
      else
      {
        // Entity is unwrapped with the checked cast, so only an EntityProxy is accepted.
        pProxyObj = (Autodesk.Revit.Proxy.DB.ExtensibleStorage.EntityProxy)pPublicObj.getProxy();
      }
    }
    internal static void ConvertProxyDuctFittingAndAccessoryDataToPublic(Autodesk.Revit.Proxy.DB.Mechanical.DuctFittingAndAccessoryDataProxy pProxyObj, ref Autodesk.Revit.DB.Mechanical.DuctFittingAndAccessoryData pPublicObj)
    {
      // Duct fitting data is converted only from proxy to public, through
      // ConvertProxyToDuctFittingAndAccessoryData.
      ConvertProxyToDuctFittingAndAccessoryData(pProxyObj, ref pPublicObj);
    }
    internal static void ConvertProxyUnitsToPublic(Autodesk.Revit.Proxy.DB.UnitsProxy pProxyObj, ref Autodesk.Revit.DB.Units pPublicObj)
    {
      // The proxy Units object becomes a public Units object through ConvertProxyToUnits.
      ConvertProxyToUnits(pProxyObj, ref pPublicObj);
    }
    /// <summary>
    /// Collection converters create a fresh tag object each time, which selects the matching
    /// overload of the generic helper: list, set or dictionary. The element conversion itself is
    /// done inside that helper.
    /// </summary>
    internal static void ConvertProxyPressureDropUIDataItemListToPublic(System.Collections.Generic.IList<Autodesk.Revit.Proxy.UI.Mechanical.DuctFittingAndAccessoryPressureDropUIDataItemProxy> pProxyObj, ref System.Collections.Generic.IList<Autodesk.Revit.UI.Mechanical.DuctFittingAndAccessoryPressureDropUIDataItem> pPublicObj)
    {
       _api_publictype_tag_ilist genHelper = new _api_publictype_tag_ilist();
       // pPublicObj is passed by ref, so the helper can replace the whole list. Callers should
       // read the variable after the call instead of keeping an earlier list reference.
       FromProxyDuctFittingPressureDropItems(pProxyObj, ref pPublicObj, genHelper);
    }
    /// <summary>
    /// Dictionaries are converted key by key and value by value into public ElementId pairs.
    /// Whether entries that become duplicate keys are merged or rejected is decided by
    /// FromProxyElementIdDictionary.
    /// </summary>
    internal static void ConvertProxyElementIdDictionaryToPublic(System.Collections.Generic.IDictionary<Autodesk.Revit.Proxy.DB.ElementIdProxy, Autodesk.Revit.Proxy.DB.ElementIdProxy> pProxyObj, ref System.Collections.Generic.IDictionary<Autodesk.Revit.DB.ElementId, Autodesk.Revit.DB.ElementId> pPublicObj)
    {
       _api_publictype_tag_idictionary genHelper = new _api_publictype_tag_idictionary();
       FromProxyElementIdDictionary(pProxyObj, ref pPublicObj, genHelper);
    }
    /// <summary>
    /// This is the only ElementId set converter here that runs in the public-to-proxy direction. It
    /// is used for set arguments passed into the application.
    /// </summary>
    internal static void ConvertPublicElementIdSetToProxy(System.Collections.Generic.ISet<Autodesk.Revit.DB.ElementId> pPublicObj, ref System.Collections.Generic.ISet<Autodesk.Revit.Proxy.DB.ElementIdProxy> pProxyObj)
    {
       _api_publictype_tag_iset genHelper = new _api_publictype_tag_iset();
       ToProxyElementIdSet(pPublicObj, ref pProxyObj, genHelper);
    }
    internal static void ConvertProxyElementIdSetToPublic(System.Collections.Generic.ISet<Autodesk.Revit.Proxy.DB.ElementIdProxy> pProxyObj, ref System.Collections.Generic.ISet<Autodesk.Revit.DB.ElementId> pPublicObj)
    {
       _api_publictype_tag_iset genHelper = new _api_publictype_tag_iset();
       // This is the mirror of ConvertPublicElementIdSetToProxy. It uses the same set tag, with
       // FromProxyElementIdSet for the opposite direction.
       FromProxyElementIdSet(pProxyObj, ref pPublicObj, genHelper);
    }
    internal static void ConvertProxyFabricationPartBrowserOperationToPublic(Autodesk.Revit.Proxy.UI.Events.FabricationPartBrowserOperationProxy pProxyObj, ref Autodesk.Revit.UI.Events.FabricationPartBrowserOperation pPublicObj)
    {
       // The browser operation enum is cast by number from proxy to public only.
       pPublicObj = (Autodesk.Revit.UI.Events.FabricationPartBrowserOperation)pProxyObj;
    }
    internal static void ConvertProxyElementIdIntDictionaryToPublic(System.Collections.Generic.IDictionary<Autodesk.Revit.Proxy.DB.ElementIdProxy, System.Int32> pProxyObj, ref System.Collections.Generic.IDictionary<Autodesk.Revit.DB.ElementId, System.Int32> pPublicObj)
    {
       _api_publictype_tag_idictionary genHelper = new _api_publictype_tag_idictionary();
       // Only the keys change type, from ElementIdProxy to ElementId. The Int32 values have the
       // same type on both sides.
       FromProxyElementIdIntDictionary(pProxyObj, ref pPublicObj, genHelper);
    }
    internal static void ConvertProxyIntSetToPublic(System.Collections.Generic.ISet<System.Int32> pProxyObj, ref System.Collections.Generic.ISet<System.Int32> pPublicObj)
    {
       _api_publictype_tag_iset genHelper = new _api_publictype_tag_iset();
       // Int32 needs no element conversion, yet the set still goes through FromProxyIntSet rather
       // than a direct assignment. The result therefore comes from that helper.
       FromProxyIntSet(pProxyObj, ref pPublicObj, genHelper);
    }
    /// <summary>
    /// Nested collections have their own helper, because each value is itself a set that must be
    /// converted element by element.
    /// </summary>
    internal static void ConvertProxyElementIdSetDictionaryToPublic(System.Collections.Generic.IDictionary<Autodesk.Revit.Proxy.DB.ElementIdProxy, System.Collections.Generic.ISet<Autodesk.Revit.Proxy.DB.ElementIdProxy>> pProxyObj, ref System.Collections.Generic.IDictionary<Autodesk.Revit.DB.ElementId, System.Collections.Generic.ISet<Autodesk.Revit.DB.ElementId>> pPublicObj)
    {
       _api_publictype_tag_idictionary genHelper = new _api_publictype_tag_idictionary();
       FromProxyElementIdSetDictionary(pProxyObj, ref pPublicObj, genHelper);
    }
    internal static void ConvertProxyFabricationPartSizeMapSetDictionaryToPublic(System.Collections.Generic.IDictionary<Autodesk.Revit.Proxy.DB.Fabrication.FabricationPartSizeMapProxy, System.Collections.Generic.ISet<Autodesk.Revit.Proxy.DB.Fabrication.FabricationPartSizeMapProxy>> pProxyObj, ref System.Collections.Generic.IDictionary<Autodesk.Revit.DB.Fabrication.FabricationPartSizeMap, System.Collections.Generic.ISet<Autodesk.Revit.DB.Fabrication.FabricationPartSizeMap>> pPublicObj)
    {
       _api_publictype_tag_idictionary genHelper = new _api_publictype_tag_idictionary();
       // This has the same nested shape as the ElementId set dictionary, with
       // FabricationPartSizeMap as both the key type and the set element type.
       FromProxyPartSizeMapSetDictionary(pProxyObj, ref pPublicObj, genHelper);
    }
    internal static void ConvertProxyConnectorDomainTypeToPublic(Autodesk.Revit.Proxy.DB.ConnectorDomainTypeProxy pProxyObj, ref Autodesk.Revit.DB.ConnectorDomainType pPublicObj)
    {
       // The connector domain type is cast by number from proxy to public.
       pPublicObj = (Autodesk.Revit.DB.ConnectorDomainType)pProxyObj;
    }
    internal static void ConvertProxyConnectorProfileTypeSetToPublic(System.Collections.Generic.ISet<Autodesk.Revit.Proxy.DB.ConnectorProfileTypeProxy> pProxyObj, ref System.Collections.Generic.ISet<Autodesk.Revit.DB.ConnectorProfileType> pPublicObj)
    {
       _api_publictype_tag_iset genHelper = new _api_publictype_tag_iset();
       // This is a set of enum values. The set tag selects the ISet overload of
       // FromProxyConnectorProfileTypeSet.
       FromProxyConnectorProfileTypeSet(pProxyObj, ref pPublicObj, genHelper);
    }
    internal static void ConvertProxyFabricationPartSizeMapSetToPublic(System.Collections.Generic.ISet<Autodesk.Revit.Proxy.DB.Fabrication.FabricationPartSizeMapProxy> pProxyObj, ref System.Collections.Generic.ISet<Autodesk.Revit.DB.Fabrication.FabricationPartSizeMap> pPublicObj)
    {
       _api_publictype_tag_iset genHelper = new _api_publictype_tag_iset();
       // The set tag selects the ISet overload for part size maps.
       FromProxyPartSizeMapSet(pProxyObj, ref pPublicObj, genHelper);
    }
    /// <summary>
    /// A View is unwrapped through the Element base. The "as" cast gives null instead of throwing
    /// if the element's proxy is not a ViewProxy.
    /// </summary>
    internal static void ConvertPublicViewToProxy(Autodesk.Revit.DB.View pPublicObj, ref Autodesk.Revit.Proxy.DB.ViewProxy pProxyObj)
    {
      if (pPublicObj == null)
      {
        pProxyObj = null;
      }
      else
      {
        // The upcast to Element has the same effect as the APIObject cast for Color: it picks the
        // base getProxy if View hides that member.
        pProxyObj = ((Autodesk.Revit.DB.Element)pPublicObj).getProxy() as Autodesk.Revit.Proxy.DB.ViewProxy;
      }
    }
    internal static void ConvertProxyModelPathToPublic(Autodesk.Revit.Proxy.DB.ModelPathProxy pProxyObj, ref Autodesk.Revit.DB.ModelPath pPublicObj)
    {
      // Model paths are converted from proxy to public by ConvertProxyToModelPath.
      ConvertProxyToModelPath(pProxyObj, ref pPublicObj);
    }
    internal static void ConvertProxyContextMenuToPublic(Autodesk.Revit.Proxy.UI.ContextMenuProxy pProxyObj, ref Autodesk.Revit.UI.ContextMenu pPublicObj)
    {
      // This is the reverse of ConvertPublicContextMenuToProxy. Here the public object is produced
      // by ConvertProxyToContextMenu.
      ConvertProxyToContextMenu(pProxyObj, ref pPublicObj);
    }
    internal static void ConvertPublicCustomFieldPropertiesToProxy(Autodesk.Revit.DB.ICustomFieldProperties pPublicObj, ref Autodesk.Revit.Proxy.DB.ICustomFieldPropertiesBase pProxyObj)
    {
      // Custom field properties are a callback interface, so they go through
      // ConvertCustomFieldPropertiesToProxy, like the context menu creator, instead of a direct
      // unwrap.
      ConvertCustomFieldPropertiesToProxy(pPublicObj, ref pProxyObj);
    }
    internal static void ConvertPublicScheduleFieldToProxy(Autodesk.Revit.DB.ScheduleField pPublicObj, ref Autodesk.Revit.Proxy.DB.ScheduleFieldProxy pProxyObj)
    {
      if (pPublicObj == null)
      {
        pProxyObj = null;
      }
      else
      {
        // ScheduleField uses the checked cast: null maps to null, and any other stored proxy type
        // throws.
        pProxyObj = (Autodesk.Revit.Proxy.DB.ScheduleFieldProxy)pPublicObj.getProxy();
      }
    }
    /// <summary>
    /// "Nint" names the IntPtr converters. The handle value is copied bit for bit, and a zero
    /// handle passes through as zero.
    /// </summary>
    internal static void ConvertPublicNintToProxy(System.IntPtr pPublicObj, ref System.IntPtr pProxyObj)
    {
       pProxyObj = pPublicObj;
    }
    internal static void ConvertProxyCustomFieldPropertiesToPublic(Autodesk.Revit.Proxy.DB.ICustomFieldPropertiesBase pProxyObj, ref Autodesk.Revit.DB.ICustomFieldProperties pPublicObj)
    {
      // This is the proxy-to-public direction of the custom field callback, with
      // ConvertCustomFieldPropertiesToPublic giving back the public interface.
      ConvertCustomFieldPropertiesToPublic(pProxyObj, ref pPublicObj);
    }
    internal static void ConvertPublicGuidToProxy(System.Guid pPublicObj, ref System.Guid pProxyObj)
    {
       // Guid is a struct, so this assignment copies the whole value and the two sides share
       // nothing afterwards.
       pProxyObj = pPublicObj;
    }
    internal static void ConvertProxyScheduleFieldToPublic(Autodesk.Revit.Proxy.DB.ScheduleFieldProxy pProxyObj, ref Autodesk.Revit.DB.ScheduleField pPublicObj)
    {
      // The proxy ScheduleField is turned into a public one by ConvertProxyToScheduleField.
      ConvertProxyToScheduleField(pProxyObj, ref pPublicObj);
    }
    internal static void ConvertProxyNintToPublic(System.IntPtr pProxyObj, ref System.IntPtr pPublicObj)
    {
       // This is the reverse of ConvertPublicNintToProxy, a plain copy of the handle value.
       pPublicObj = pProxyObj;
    }
    /// <summary>
    /// The UI data objects follow the same rule as the others. Null maps to null, and anything else
    /// unwraps its own proxy with a checked cast.
    /// </summary>
    internal static void ConvertPublicPressureDropUIDataToProxy(Autodesk.Revit.UI.Mechanical.DuctFittingAndAccessoryPressureDropUIData pPublicObj, ref Autodesk.Revit.Proxy.UI.Mechanical.DuctFittingAndAccessoryPressureDropUIDataProxy pProxyObj)
    {
      if (pPublicObj == null)
      {
        pProxyObj = null;
      }
      else
      {
        pProxyObj = (Autodesk.Revit.Proxy.UI.Mechanical.DuctFittingAndAccessoryPressureDropUIDataProxy)pPublicObj.getProxy();
      }
    }
    internal static void ConvertProxyPressureDropUIDataToPublic(Autodesk.Revit.Proxy.UI.Mechanical.DuctFittingAndAccessoryPressureDropUIDataProxy pProxyObj, ref Autodesk.Revit.UI.Mechanical.DuctFittingAndAccessoryPressureDropUIData pPublicObj)
    {
      // The public pressure-drop data is produced by ConvertProxyToDuctPressureDropUIData.
      ConvertProxyToDuctPressureDropUIData(pProxyObj, ref pPublicObj);
    }
    internal static void ConvertPublicLoadCombinationUIDataToProxy(Autodesk.Revit.UI.Electrical.ElectricalAnalyticalLoadCombinationUIData pPublicObj, ref Autodesk.Revit.Proxy.UI.Electrical.ElectricalAnalyticalLoadCombinationUIDataProxy pProxyObj)
    {
      if (pPublicObj == null)
      {
        pProxyObj = null;
      }
      else
      {
        // The load combination data must hold an ElectricalAnalyticalLoadCombinationUIDataProxy,
        // or the cast throws.
        pProxyObj = (Autodesk.Revit.Proxy.UI.Electrical.ElectricalAnalyticalLoadCombinationUIDataProxy)pPublicObj.getProxy();
      }
    }
    internal static void ConvertProxyLoadCombinationUIDataToPublic(Autodesk.Revit.Proxy.UI.Electrical.ElectricalAnalyticalLoadCombinationUIDataProxy pProxyObj, ref Autodesk.Revit.UI.Electrical.ElectricalAnalyticalLoadCombinationUIData pPublicObj)
    {
      // Proxy load combination data becomes public data through
      // ConvertProxyToLoadCombinationUIData.
      ConvertProxyToLoadCombinationUIData(pProxyObj, ref pPublicObj);
    }
    internal static void ConvertPublicLoadSetUIDataToProxy(Autodesk.Revit.UI.Electrical.ElectricalAnalyticalLoadSetUIData pPublicObj, ref Autodesk.Revit.Proxy.UI.Electrical.ElectricalAnalyticalLoadSetUIDataProxy pProxyObj)
    {
      if (pPublicObj == null)
      {
        pProxyObj = null;
      }
      else
      {
        // Load set data follows the same rule as load combination data, with its own proxy type.
        pProxyObj = (Autodesk.Revit.Proxy.UI.Electrical.ElectricalAnalyticalLoadSetUIDataProxy)pPublicObj.getProxy();
      }
    }
    internal static void ConvertProxyLoadSetUIDataToPublic(Autodesk.Revit.Proxy.UI.Electrical.ElectricalAnalyticalLoadSetUIDataProxy pProxyObj, ref Autodesk.Revit.UI.Electrical.ElectricalAnalyticalLoadSetUIData pPublicObj)
    {
      // ConvertProxyToLoadSetUIData builds the public load set data from the proxy.
      ConvertProxyToLoadSetUIData(pProxyObj, ref pPublicObj);
    }
    /// <summary>
    /// Lists of external-resource load data are converted in both directions, and each direction
    /// has its own helper.
    /// </summary>
    internal static void ConvertPublicExternalResourceLoadDataListToProxy(System.Collections.Generic.IList<Autodesk.Revit.DB.ExternalResourceLoadData> pPublicObj, ref System.Collections.Generic.IList<Autodesk.Revit.Proxy.DB.ExternalResourceLoadDataProxy> pProxyObj)
    {
       _api_publictype_tag_ilist genHelper = new _api_publictype_tag_ilist();
       ToProxyExternalResourceLoadDataList(pPublicObj, ref pProxyObj, genHelper);
    }
    /// <summary>
    /// The browse-result enum is converted in both directions by casting, so it keeps the same
    /// value-matching rule as the other enums.
    /// </summary>
    internal static void ConvertPublicBrowseResultTypeToProxy(Autodesk.Revit.DB.ExternalResourceUIBrowseResultType pPublicObj, ref Autodesk.Revit.Proxy.DB.ExternalResourceUIBrowseResultTypeProxy pProxyObj)
    {
       pProxyObj = (Autodesk.Revit.Proxy.DB.ExternalResourceUIBrowseResultTypeProxy)pPublicObj;
    }
    internal static void ConvertProxyExternalResourceLoadDataListToPublic(System.Collections.Generic.IList<Autodesk.Revit.Proxy.DB.ExternalResourceLoadDataProxy> pProxyObj, ref System.Collections.Generic.IList<Autodesk.Revit.DB.ExternalResourceLoadData> pPublicObj)
    {
       _api_publictype_tag_ilist genHelper = new _api_publictype_tag_ilist();
       // This is the reverse of ConvertPublicExternalResourceLoadDataListToProxy. It uses the same
       // list tag with FromProxyExternalResourceLoadDataList.
       FromProxyExternalResourceLoadDataList(pProxyObj, ref pPublicObj, genHelper);
    }
    internal static void ConvertProxyBrowseResultTypeToPublic(Autodesk.Revit.Proxy.DB.ExternalResourceUIBrowseResultTypeProxy pProxyObj, ref Autodesk.Revit.DB.ExternalResourceUIBrowseResultType pPublicObj)
    {
       // This is the proxy-to-public cast for the browse-result enum, the inverse of the cast
       // above.
       pPublicObj = (Autodesk.Revit.DB.ExternalResourceUIBrowseResultType)pProxyObj;
    }
    internal static void ConvertProxyElementIdListToPublic(System.Collections.Generic.IList<Autodesk.Revit.Proxy.DB.ElementIdProxy> pProxyObj, ref System.Collections.Generic.IList<Autodesk.Revit.DB.ElementId> pPublicObj)
    {
       _api_publictype_tag_ilist genHelper = new _api_publictype_tag_ilist();
       // The list tag selects the IList overload of FromProxyElementIdList, which fills
       // pPublicObj.
       FromProxyElementIdList(pProxyObj, ref pPublicObj, genHelper);
    }
    internal static void ConvertPublicIfcExternalServiceUIDataToProxy(Autodesk.Revit.UI.IFCExternalServiceUIData pPublicObj, ref Autodesk.Revit.Proxy.UI.IFCExternalServiceUIDataProxy pProxyObj)
    {
      if (pPublicObj == null)
      {
        pProxyObj = null;
      }
      else
      {
        // IFC service data must hold an IFCExternalServiceUIDataProxy, or the checked cast throws.
        pProxyObj = (Autodesk.Revit.Proxy.UI.IFCExternalServiceUIDataProxy)pPublicObj.getProxy();
      }
    }
    internal static void ConvertProxyIfcExternalServiceUIDataToPublic(Autodesk.Revit.Proxy.UI.IFCExternalServiceUIDataProxy pProxyObj, ref Autodesk.Revit.UI.IFCExternalServiceUIData pPublicObj)
    {
      // The public IFC service data is built by ConvertProxyToIFCExternalServiceUIData.
      ConvertProxyToIFCExternalServiceUIData(pProxyObj, ref pPublicObj);
    }
    internal static void ConvertPublicMacroManagerUIDataToProxy(Autodesk.Revit.UI.MacroManagerUIData pPublicObj, ref Autodesk.Revit.Proxy.UI.MacroManagerUIDataProxy pProxyObj)
    {
      if (pPublicObj == null)
      {
        pProxyObj = null;
      }
      else
      {
        // The macro manager data follows the same null-or-unwrap rule as the other UI data
        // objects.
        pProxyObj = (Autodesk.Revit.Proxy.UI.MacroManagerUIDataProxy)pPublicObj.getProxy();
      }
    }
    internal static void ConvertProxyMacroManagerUIDataToPublic(Autodesk.Revit.Proxy.UI.MacroManagerUIDataProxy pProxyObj, ref Autodesk.Revit.UI.MacroManagerUIData pPublicObj)
    {
      // ConvertProxyToMacroManagerUIData supplies the public object, and its null handling applies
      // here.
      ConvertProxyToMacroManagerUIData(pProxyObj, ref pPublicObj);
    }
}
#pragma warning restore 108
