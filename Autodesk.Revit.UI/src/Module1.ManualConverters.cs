/*
 * Moves Revit objects between the proxy layer and the public API, in both directions, and hands
 * each result back through a ref parameter instead of a return value. Public-to-proxy conversions
 * ask the public object for its proxy with getProxy. Proxy-to-public conversions look up a creator
 * delegate in PublicAPIRuntimeMap and invoke it on the proxy. Lists, sets and dictionaries are
 * rebuilt entry by entry with the element conversion written inline, enums are converted by a
 * numeric cast, and the event-argument converters pass their work to matching ToPublic helpers.
 * Each converter that tests its input maps null to null, and none of the methods reads a field of
 * its own.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Runtime.CompilerServices;
using System.Windows.Automation;
using System.Collections;

using Autodesk.Revit;
using Autodesk.Revit.UI;
using Autodesk.Revit.Proxy;
using Autodesk.Revit.DB;

using RevitAPIHelper;

internal partial class Module1
{
    //This file contains converter manually implemented in c# to convert the data types not automatically supported in the proxy
    //Note that some data types (like string) do not need a converter
    //These converters supports all data types of the public/proxy layer (e.g.: ElementProxy to Element, IList etc.)
    internal static void ConvertProxyToDisplayingOptionsDialogArgs(global::Autodesk.Revit.Proxy.UI.Events.DisplayingOptionsDialogEventArgsProxy pProxyObj, ref global::Autodesk.Revit.UI.Events.DisplayingOptionsDialogEventArgs pPublicObj, _api_publictype_tag_commontype tag)
    {
        // DisplayingOptionsDialogEventArgsToPublic builds the public object. Passing pPublicObj on
        // by ref lets that helper's assignment reach the caller directly, so this method adds no
        // null handling of its own.
        DisplayingOptionsDialogEventArgsToPublic(pProxyObj, ref pPublicObj);
    }
    internal static void ConvertProxyToDockableFrameVisibilityArgs(global::Autodesk.Revit.Proxy.UI.Events.DockableFrameVisibilityChangedEventArgsProxy pProxyObj, ref global::Autodesk.Revit.UI.Events.DockableFrameVisibilityChangedEventArgs pPublicObj, _api_publictype_tag_commontype tag)
    {
        // This is a one-line forward. Whatever DockableFrameVisibilityChangedEventArgsToPublic
        // leaves in pPublicObj is what the caller sees, and a ref argument that the helper never
        // assigns keeps the caller's original value.
        DockableFrameVisibilityChangedEventArgsToPublic(pProxyObj, ref pPublicObj);
    }
    internal static void ConvertProxyToDockableFrameFocusArgs(global::Autodesk.Revit.Proxy.UI.Events.DockableFrameFocusChangedEventArgsProxy pProxyObj, ref global::Autodesk.Revit.UI.Events.DockableFrameFocusChangedEventArgs pPublicObj, _api_publictype_tag_commontype tag)
    {
        DockableFrameFocusChangedEventArgsToPublic(pProxyObj, ref pPublicObj);
    }
    internal static void ConvertProxyToFabricationPartBrowserArgs(global::Autodesk.Revit.Proxy.UI.Events.FabricationPartBrowserChangedEventArgsProxy pProxyObj, ref global::Autodesk.Revit.UI.Events.FabricationPartBrowserChangedEventArgs pPublicObj, _api_publictype_tag_commontype tag)
    {
        FabricationPartBrowserChangedEventArgsToPublic(pProxyObj, ref pPublicObj);
    }
    internal static void ConvertProxyToExternalDataManagerArgs(global::Autodesk.Revit.Proxy.UI.Events.ExternalDataManagerChangedEventArgsProxy pProxyObj, ref global::Autodesk.Revit.UI.Events.ExternalDataManagerChangedEventArgs pPublicObj, _api_publictype_tag_commontype tag)
    {
        ExternalDataManagerChangedEventArgsToPublic(pProxyObj, ref pPublicObj);
    }
    internal static void ConvertProxyToTransferringStandardsArgs(global::Autodesk.Revit.Proxy.UI.Events.TransferringProjectStandardsEventArgsProxy pProxyObj, ref global::Autodesk.Revit.UI.Events.TransferringProjectStandardsEventArgs pPublicObj, _api_publictype_tag_commontype tag)
    {
        TransferringProjectStandardsEventArgsToPublic(pProxyObj, ref pPublicObj);
    }
    internal static void ConvertProxyToTransferredStandardsArgs(global::Autodesk.Revit.Proxy.UI.Events.TransferredProjectStandardsEventArgsProxy pProxyObj, ref global::Autodesk.Revit.UI.Events.TransferredProjectStandardsEventArgs pPublicObj, _api_publictype_tag_commontype tag)
    {
        TransferredProjectStandardsEventArgsToPublic(pProxyObj, ref pPublicObj);
    }
    internal static void ConvertProxyToSelectionChangedArgs(global::Autodesk.Revit.Proxy.UI.Events.SelectionChangedEventArgsProxy pProxyObj, ref global::Autodesk.Revit.UI.Events.SelectionChangedEventArgs pPublicObj, _api_publictype_tag_commontype tag)
    {
        SelectionChangedEventArgsToPublic(pProxyObj, ref pPublicObj);
    }
    internal static void ConvertProxyToThemeChangedArgs(global::Autodesk.Revit.Proxy.UI.Events.ThemeChangedEventArgsProxy pProxyObj, ref global::Autodesk.Revit.UI.Events.ThemeChangedEventArgs pPublicObj, _api_publictype_tag_commontype tag)
    {
        ThemeChangedEventArgsToPublic(pProxyObj, ref pPublicObj);
    }
    internal static void ConvertProxyToUserInterfaceOptionsArgs(global::Autodesk.Revit.Proxy.UI.Events.UserInterfaceOptionsChangedEventArgsProxy pProxyObj, ref global::Autodesk.Revit.UI.Events.UserInterfaceOptionsChangedEventArgs pPublicObj, _api_publictype_tag_commontype tag)
    {
        UserInterfaceOptionsChangedEventArgsToPublic(pProxyObj, ref pPublicObj);
    }
    internal static void ConvertProxyToRecentPinStatusArgs(global::Autodesk.Revit.Proxy.UI.Events.RecentPinStatusChangedEventArgsProxy pProxyObj, ref global::Autodesk.Revit.UI.Events.RecentPinStatusChangedEventArgs pPublicObj, _api_publictype_tag_commontype tag)
    {
        RecentPinStatusChangedEventArgsToPublic(pProxyObj, ref pPublicObj);
    }
    internal static void ConvertProxyToProjectVisibilityOptionsArgs(global::Autodesk.Revit.Proxy.UI.Events.ProjectVisibilityOptionsChangedEventArgsProxy pProxyObj, ref global::Autodesk.Revit.UI.Events.ProjectVisibilityOptionsChangedEventArgs pPublicObj, _api_publictype_tag_commontype tag)
    {
        ProjectVisibilityOptionsChangedEventArgsToPublic(pProxyObj, ref pPublicObj);
    }
    /// <summary>
    /// Each event-argument converter in this group, down to this one, is a single forwarding call
    /// that passes the target by ref. The proxy argument reaches the helper unchecked, so handling
    /// a null proxy is left to the helper.
    /// </summary>
    internal static void ConvertProxyToMacroUpdatedArgs(global::Autodesk.Revit.Proxy.UI.Events.MacroUpdatedEventArgsProxy pProxyObj, ref global::Autodesk.Revit.UI.Events.MacroUpdatedEventArgs pPublicObj, _api_publictype_tag_commontype tag)
    {
        MacroUpdatedEventArgsToPublic(pProxyObj, ref pPublicObj);
    }
    internal static void ConvertFamilySymbolToProxy(global::Autodesk.Revit.DB.FamilySymbol pPublicObj, ref global::Autodesk.Revit.Proxy.DB.FamilySymbolProxy pProxyObj, _api_publictype_tag_commontype tag)
    {
        if (pPublicObj == null)
        {
            pProxyObj = null;
        }
        else
        {
            // getProxy is called on the object viewed as an Element, and its result is narrowed
            // with as. A proxy that is not a FamilySymbolProxy therefore becomes null instead of
            // raising InvalidCastException, so a null result can mean either no symbol or a proxy
            // of another kind.
            pProxyObj = ((global::Autodesk.Revit.DB.Element)pPublicObj).getProxy() as global::Autodesk.Revit.Proxy.DB.FamilySymbolProxy;
        }
    }
    internal static void ConvertProxyListToSketchGalleryOptions(global::System.Collections.Generic.IList<global::Autodesk.Revit.Proxy.UI.SketchGalleryOptionsProxy> proxyList, ref global::System.Collections.Generic.IList<global::Autodesk.Revit.UI.SketchGalleryOptions> publicList, _api_publictype_tag_ilist tag)
    {
        if (proxyList == null)
        {
            publicList = null;
        }
        else
        {
            // Capacity is preset to the source count so the backing array is allocated once. The
            // result is a new List, so later adds or removals on proxyList do not show up in
            // publicList.
            publicList = new global::System.Collections.Generic.List<global::Autodesk.Revit.UI.SketchGalleryOptions>(proxyList.Count);
            foreach (global::Autodesk.Revit.Proxy.UI.SketchGalleryOptionsProxy proxy_i in proxyList)
            {
                // Each entry goes through an explicit cast to the public type, which keeps order
                // and count; three proxies in give three options out, at indexes 0 to 2. Entries
                // are cast without a null test, unlike the ElementId conversions further down.
                publicList.Add((global::Autodesk.Revit.UI.SketchGalleryOptions)proxy_i);
            }
        }
    }
    internal static void ConvertElementTypeToProxy(global::Autodesk.Revit.DB.ElementType pPublicObj, ref global::Autodesk.Revit.Proxy.DB.ElementTypeProxy pProxyObj, _api_publictype_tag_commontype tag)
    {
        if (pPublicObj == null)
        {
            pProxyObj = null;
        }
        else
        {
            // The narrowing works as it does for FamilySymbol: the Element-level proxy is narrowed
            // to ElementTypeProxy, and any other proxy kind gives null.
            pProxyObj = ((global::Autodesk.Revit.DB.Element)pPublicObj).getProxy() as global::Autodesk.Revit.Proxy.DB.ElementTypeProxy;
        }
    }
    internal static void ConvertSaveAsOptionsToProxy(global::Autodesk.Revit.UI.UISaveAsOptions pPublicObj, ref global::Autodesk.Revit.Proxy.UI.UISaveAsOptionsProxy pProxyObj, _api_publictype_tag_commontype tag)
    {
        if (pPublicObj == null)
        {
            pProxyObj = null;
        }
        else
        {
            // getProxy here already returns a type that can be assigned to UISaveAsOptionsProxy
            // without a cast, so no narrowing step is needed.
            pProxyObj = pPublicObj.getProxy();
        }
    }
    internal static void ConvertProxyListToFaceBasedPlacementTypes(global::System.Collections.Generic.IList<global::Autodesk.Revit.Proxy.UI.FaceBasedPlacementTypeProxy> proxyList, ref global::System.Collections.Generic.IList<global::Autodesk.Revit.UI.FaceBasedPlacementType> publicList, _api_publictype_tag_ilist tag)
    {
        if (proxyList == null)
        {
            publicList = null;
        }
        else
        {
            // An empty proxyList gives an empty but non-null list, which callers can tell apart
            // from the null result for a null input.
            publicList = new global::System.Collections.Generic.List<global::Autodesk.Revit.UI.FaceBasedPlacementType>(proxyList.Count);
            foreach (global::Autodesk.Revit.Proxy.UI.FaceBasedPlacementTypeProxy proxy_i in proxyList)
            {
                // The cast keeps positions: entry i of the proxy list becomes entry i of the
                // public list.
                publicList.Add((global::Autodesk.Revit.UI.FaceBasedPlacementType)proxy_i);
            }
        }
    }
    internal static void ConvertFabricationServiceButtonToProxy(global::Autodesk.Revit.DB.FabricationServiceButton pPublicObj, ref global::Autodesk.Revit.Proxy.DB.FabricationServiceButtonProxy pProxyObj, _api_publictype_tag_commontype tag)
    {
        if (pPublicObj == null)
        {
            pProxyObj = null;
        }
        else
        {
            // A null button gives a null proxy. Otherwise the button's own proxy is handed back
            // with no further conversion.
            pProxyObj = pPublicObj.getProxy();
        }
    }
    internal static void ConvertFabricationItemFileToProxy(global::Autodesk.Revit.DB.FabricationItemFile pPublicObj, ref global::Autodesk.Revit.Proxy.DB.FabricationItemFileProxy pProxyObj, _api_publictype_tag_commontype tag)
    {
        if (pPublicObj == null)
        {
            pProxyObj = null;
        }
        else
        {
            // Item files follow the same direct getProxy path as fabrication service buttons.
            pProxyObj = pPublicObj.getProxy();
        }
    }
    internal static void ConvertElementIdListToProxy(global::System.Collections.Generic.IList<global::Autodesk.Revit.DB.ElementId> publicList, ref global::System.Collections.Generic.IList<global::Autodesk.Revit.Proxy.DB.ElementIdProxy> proxyList, _api_publictype_tag_ilist tag)
    {
        if (publicList == null)
        {
            proxyList = null;
        }
        else
        {
            // The output list is sized from publicList and filled in the same order, so index i of
            // the proxy list always matches index i of the input.
            proxyList = new global::System.Collections.Generic.List<global::Autodesk.Revit.Proxy.DB.ElementIdProxy>(publicList.Count);
            foreach (global::Autodesk.Revit.DB.ElementId public_i in publicList)
            {
                global::Autodesk.Revit.Proxy.DB.ElementIdProxy proxy_i = null;
                // Null entries are kept as null placeholders instead of being dropped, which
                // preserves that index alignment; for example [id1, null, id2] becomes [p1, null,
                // p2].
                if (public_i == null)
                {
                    proxy_i = null;
                }
                else
                {
                    // This is a direct cast, not as. If getProxy returns something other than an
                    // ElementIdProxy, InvalidCastException is thrown and the conversion of the
                    // whole list stops at that element.
                    proxy_i = (global::Autodesk.Revit.Proxy.DB.ElementIdProxy)public_i.getProxy();
                }
                proxyList.Add(proxy_i);
            }
        }
    }
    internal static void ConvertFabricationReportTypeToProxy(global::Autodesk.Revit.FabricationReportType publicObj, ref global::Autodesk.Revit.Proxy.FabricationReportTypeProxy proxyObj, _api_publictype_tag_enum tag)
    {
        // The enum is converted through its underlying integer, with no check that the value is
        // defined in the proxy enum. Both enums must keep matching member values for the mapping
        // to mean anything, and a value outside the defined members passes through unchanged.
        proxyObj = (global::Autodesk.Revit.Proxy.FabricationReportTypeProxy)publicObj;
    }
    internal static void ConvertFabricationExportTypeToProxy(global::Autodesk.Revit.FabricationExportType publicObj, ref global::Autodesk.Revit.Proxy.FabricationExportTypeProxy proxyObj, _api_publictype_tag_enum tag)
    {
        // The numeric mapping is the same as for the report type: a FabricationExportType member
        // with value 2 becomes whatever FabricationExportTypeProxy defines as 2.
        proxyObj = (global::Autodesk.Revit.Proxy.FabricationExportTypeProxy)publicObj;
    }
    internal static void ConvertStringDictionaryCopy(global::System.Collections.Generic.IDictionary<string, string> proxyDictionary, ref global::System.Collections.Generic.IDictionary<string, string> publicDictionary, _api_publictype_tag_idictionary tag)
    {
        if (proxyDictionary == null)
        {
            publicDictionary = null;
        }
        else
        {
            // The copy is a new Dictionary that uses the default string comparer, so lookups on it
            // are ordinal and case-sensitive whatever comparer proxyDictionary used. Capacity is
            // preset to the source count.
            publicDictionary = new global::System.Collections.Generic.Dictionary<string, string>(proxyDictionary.Count);
            foreach (KeyValuePair<string, string> any_element in proxyDictionary)
            {
                string any_key = any_element.Key;
                string any_value = any_element.Value;
                // Each pair is copied as is, including null values. Keys and values are immutable
                // strings, so the copy shares no mutable state with the source.
                publicDictionary.Add(any_key, any_value);
            }
        }
    }
    internal static void ConvertFormatOptionsToProxy(global::Autodesk.Revit.DB.FormatOptions pPublicObj, ref global::Autodesk.Revit.Proxy.DB.FormatOptionsProxy pProxyObj, _api_publictype_tag_commontype tag)
    {
        if (pPublicObj == null)
        {
            pProxyObj = null;
        }
        else
        {
            // FormatOptions uses the object's own getProxy directly, with null mapped to null.
            pProxyObj = pPublicObj.getProxy();
        }
    }
    internal static void ConvertElementIdDictionaryToProxy(global::System.Collections.Generic.IDictionary<global::Autodesk.Revit.DB.ElementId, global::Autodesk.Revit.DB.ElementId> publicDictionary, ref global::System.Collections.Generic.IDictionary<global::Autodesk.Revit.Proxy.DB.ElementIdProxy, global::Autodesk.Revit.Proxy.DB.ElementIdProxy> proxyDictionary, _api_publictype_tag_idictionary tag)
    {
        if (publicDictionary == null)
        {
            proxyDictionary = null;
        }
        else
        {
            // Capacity is taken from publicDictionary.Count, so one allocation covers every entry.
            proxyDictionary = new global::System.Collections.Generic.Dictionary<global::Autodesk.Revit.Proxy.DB.ElementIdProxy, global::Autodesk.Revit.Proxy.DB.ElementIdProxy>(publicDictionary.Count);
            foreach (KeyValuePair<global::Autodesk.Revit.DB.ElementId, global::Autodesk.Revit.DB.ElementId> public_element in publicDictionary)
            {
                global::Autodesk.Revit.DB.ElementId public_key = public_element.Key;
                global::Autodesk.Revit.Proxy.DB.ElementIdProxy proxy_key = null;
                // Key and value are converted independently, with the same null-to-null rule as
                // the ElementId list converter.
                if (public_key == null)
                {
                    proxy_key = null;
                }
                else
                {
                    proxy_key = (global::Autodesk.Revit.Proxy.DB.ElementIdProxy)public_key.getProxy();
                }
                global::Autodesk.Revit.DB.ElementId public_value = public_element.Value;
                global::Autodesk.Revit.Proxy.DB.ElementIdProxy proxy_value = null;
                if (public_value == null)
                {
                    proxy_value = null;
                }
                else
                {
                    proxy_value = (global::Autodesk.Revit.Proxy.DB.ElementIdProxy)public_value.getProxy();
                }
                // A null proxy key reaches Dictionary.Add, which throws ArgumentNullException. If
                // two different public keys produce proxies that compare equal, Add throws
                // ArgumentException. The input must therefore map to distinct, non-null proxy keys
                // for this loop to finish.
                proxyDictionary.Add(proxy_key, proxy_value);
            }
        }
    }
    internal static void ConvertFabricationPartSizeMapSetToProxy(global::System.Collections.Generic.ISet<global::Autodesk.Revit.DB.Fabrication.FabricationPartSizeMap> publicSet, ref global::System.Collections.Generic.ISet<global::Autodesk.Revit.Proxy.DB.Fabrication.FabricationPartSizeMapProxy> proxySet, _api_publictype_tag_iset tag)
    {
        if (publicSet == null)
        {
            proxySet = null;
        }
        else
        {
            // The HashSet uses the default equality comparer for the proxy type and gets no
            // capacity hint, unlike the list and dictionary converters.
            proxySet = new global::System.Collections.Generic.HashSet<global::Autodesk.Revit.Proxy.DB.Fabrication.FabricationPartSizeMapProxy>();
            foreach (global::Autodesk.Revit.DB.Fabrication.FabricationPartSizeMap public_i in publicSet)
            {
                global::Autodesk.Revit.Proxy.DB.Fabrication.FabricationPartSizeMapProxy proxy_i = null;
                if (public_i == null)
                {
                    proxy_i = null;
                }
                else
                {
                    proxy_i = (global::Autodesk.Revit.Proxy.DB.Fabrication.FabricationPartSizeMapProxy)public_i.getProxy();
                }
                // HashSet.Add ignores an item already present, so proxies that compare equal
                // collapse into one and the result can be smaller than publicSet. One null entry
                // is kept, and the set promises no enumeration order.
                proxySet.Add(proxy_i);
            }
        }
    }
    internal static void ConvertConnectorProfileTypeToProxy(global::Autodesk.Revit.DB.ConnectorProfileType publicObj, ref global::Autodesk.Revit.Proxy.DB.ConnectorProfileTypeProxy proxyObj, _api_publictype_tag_enum tag)
    {
        // This is a numeric cast like the fabrication enums; ConvertProxyToConnectorProfileType
        // reverses it.
        proxyObj = (global::Autodesk.Revit.Proxy.DB.ConnectorProfileTypeProxy)publicObj;
    }
    internal static void CopyDoubleToProxy(double publicObj, ref double proxyObj, _api_publictype_tag_implicit tag)
    {
        // This is a plain value copy: NaN and infinities pass through unchanged, and no unit
        // conversion is applied.
        proxyObj = publicObj;
    }
    internal static void ConvertProxyToColor(global::Autodesk.Revit.Proxy.DB.ColorProxy pProxyObj, ref global::Autodesk.Revit.DB.Color pPublicObj)
    {
        if (pProxyObj == null)
        {
            pPublicObj = null;
        }
        else
        {
            // The creator delegate is looked up in PublicAPIRuntimeMap for this proxy object.
            // Invoking it builds the public Color; this method does not construct one itself.
            PublicAPICreator creator = PublicAPIRuntimeMap.getPublicAPICreator(pProxyObj);
            // If no creator is found, the method returns without assigning, so pPublicObj keeps
            // the value the caller passed in. A caller that passes null in sees null both for a
            // null proxy and for a missing creator.
            if (creator is not null)
            {
                // as gives null, rather than throwing, when the creator builds an object that is
                // not a Color.
                pPublicObj = creator(pProxyObj) as global::Autodesk.Revit.DB.Color;
            }
        }
    }
    internal static void ConvertColorToProxy(global::Autodesk.Revit.DB.Color pPublicObj, ref global::Autodesk.Revit.Proxy.DB.ColorProxy pProxyObj)
    {
        if (pPublicObj == null)
        {
            pProxyObj = null;
        }
        else
        {
            // getProxy is called on the object viewed as an APIObject, and the result is narrowed
            // with as, so a proxy of another type becomes null.
            pProxyObj = ((global::Autodesk.Revit.DB.APIObject)pPublicObj).getProxy() as global::Autodesk.Revit.Proxy.DB.ColorProxy;
        }
    }
    internal static void ConvertContextMenuToProxy(global::Autodesk.Revit.UI.ContextMenu pPublicObj, ref global::Autodesk.Revit.Proxy.UI.ContextMenuProxy pProxyObj)
    {
        if (pPublicObj == null)
        {
            pProxyObj = null;
        }
        else
        {
            // ConvertProxyToContextMenu further down goes the other way, through the runtime map.
            pProxyObj = pPublicObj.getProxy();
        }
    }
    internal static void ConvertMenuItemToProxy(global::Autodesk.Revit.UI.MenuItem pPublicObj, ref global::Autodesk.Revit.Proxy.UI.MenuItemProxy pProxyObj)
    {
        if (pPublicObj == null)
        {
            pProxyObj = null;
        }
        else
        {
            // Menu items convert by their own getProxy, with null kept as null.
            pProxyObj = pPublicObj.getProxy();
        }
    }
    internal static void ConvertProxyToContextMenuManager(global::Autodesk.Revit.Proxy.UI.ContextMenuManagerProxy pProxyObj, ref global::Autodesk.Revit.UI.ContextMenuManager pPublicObj)
    {
        if (pProxyObj == null)
        {
            pPublicObj = null;
        }
        else
        {
            // The path is the same lookup-and-invoke used for Color, and the creator's result is
            // narrowed to ContextMenuManager. No ContextMenuManager-to-proxy converter appears
            // alongside it.
            PublicAPICreator creator = PublicAPIRuntimeMap.getPublicAPICreator(pProxyObj);
            if (creator is not null)
            {
                pPublicObj = creator(pProxyObj) as global::Autodesk.Revit.UI.ContextMenuManager;
            }
        }
    }
    internal static void ConvertDocumentToProxy(global::Autodesk.Revit.DB.Document pPublicObj, ref global::Autodesk.Revit.Proxy.DB.DocumentProxy pProxyObj)
    {
        if (pPublicObj == null)
        {
            pProxyObj = null;
        }
        else
        {
            // The document's own getProxy is called each time; nothing is cached here, so every
            // call asks the document again.
            pProxyObj = pPublicObj.getProxy();
        }
    }
    internal static void ConvertProxyToDockablePaneId(global::Autodesk.Revit.Proxy.UI.DockablePaneIdProxy pProxyObj, ref global::Autodesk.Revit.UI.DockablePaneId pPublicObj)
    {
        if (pProxyObj == null)
        {
            pPublicObj = null;
        }
        else
        {
            // A missing creator leaves the caller's DockablePaneId untouched, as in the other
            // runtime-map converters.
            PublicAPICreator creator = PublicAPIRuntimeMap.getPublicAPICreator(pProxyObj);
            if (creator is not null)
            {
                pPublicObj = creator(pProxyObj) as global::Autodesk.Revit.UI.DockablePaneId;
            }
        }
    }
    internal static void ConvertProxyToRectangle(global::Autodesk.Revit.Proxy.DB.RectangleProxy pProxyObj, ref global::Autodesk.Revit.DB.Rectangle pPublicObj)
    {
        if (pProxyObj == null)
        {
            pPublicObj = null;
        }
        else
        {
            // This is paired with ConvertRectangleToProxy just below, so a Rectangle can cross in
            // both directions with the same null-to-null rule on each side.
            PublicAPICreator creator = PublicAPIRuntimeMap.getPublicAPICreator(pProxyObj);
            if (creator is not null)
            {
                pPublicObj = creator(pProxyObj) as global::Autodesk.Revit.DB.Rectangle;
            }
        }
    }
    internal static void ConvertRectangleToProxy(global::Autodesk.Revit.DB.Rectangle pPublicObj, ref global::Autodesk.Revit.Proxy.DB.RectangleProxy pProxyObj)
    {
        if (pPublicObj == null)
        {
            pProxyObj = null;
        }
        else
        {
            // The reverse of the Rectangle lookup above: no runtime map is involved, only the
            // object's getProxy.
            pProxyObj = pPublicObj.getProxy();
        }
    }
    internal static void ConvertDockablePaneToProxy(global::Autodesk.Revit.UI.DockablePane pPublicObj, ref global::Autodesk.Revit.Proxy.UI.DockablePaneProxy pProxyObj)
    {
        if (pPublicObj == null)
        {
            pProxyObj = null;
        }
        else
        {
            // Dockable panes convert by getProxy; their identifiers come back through
            // ConvertProxyToDockablePaneId.
            pProxyObj = pPublicObj.getProxy();
        }
    }
    internal static void ConvertProxyToDoubleClickOptions(global::Autodesk.Revit.Proxy.UI.DoubleClickOptionsProxy pProxyObj, ref global::Autodesk.Revit.UI.DoubleClickOptions pPublicObj)
    {
        if (pProxyObj == null)
        {
            pPublicObj = null;
        }
        else
        {
            // A creator that returns an object of another type gives null here through as.
            PublicAPICreator creator = PublicAPIRuntimeMap.getPublicAPICreator(pProxyObj);
            if (creator is not null)
            {
                pPublicObj = creator(pProxyObj) as global::Autodesk.Revit.UI.DoubleClickOptions;
            }
        }
    }
    internal static void ConvertProxyToExtensibleStorageEntity(global::Autodesk.Revit.Proxy.DB.ExtensibleStorage.EntityProxy pProxyObj, ref global::Autodesk.Revit.DB.ExtensibleStorage.Entity pPublicObj)
    {
        if (pProxyObj == null)
        {
            pPublicObj = null;
        }
        else
        {
            // This is paired with ConvertExtensibleStorageEntityToProxy below. The public Entity
            // is produced by the registered creator, not copied field by field.
            PublicAPICreator creator = PublicAPIRuntimeMap.getPublicAPICreator(pProxyObj);
            if (creator is not null)
            {
                pPublicObj = creator(pProxyObj) as global::Autodesk.Revit.DB.ExtensibleStorage.Entity;
            }
        }
    }
    internal static void ConvertExtensibleStorageEntityToProxy(global::Autodesk.Revit.DB.ExtensibleStorage.Entity pPublicObj, ref global::Autodesk.Revit.Proxy.DB.ExtensibleStorage.EntityProxy pProxyObj)
    {
        if (pPublicObj == null)
        {
            pProxyObj = null;
        }
        else
        {
            // The Entity's own proxy is returned, with null mapped to null.
            pProxyObj = pPublicObj.getProxy();
        }
    }
    internal static void ConvertProxyToDuctFittingAndAccessoryData(global::Autodesk.Revit.Proxy.DB.Mechanical.DuctFittingAndAccessoryDataProxy pProxyObj, ref global::Autodesk.Revit.DB.Mechanical.DuctFittingAndAccessoryData pPublicObj)
    {
        if (pProxyObj == null)
        {
            pPublicObj = null;
        }
        else
        {
            // DuctFittingAndAccessoryData is only converted toward the public side in this set of
            // converters.
            PublicAPICreator creator = PublicAPIRuntimeMap.getPublicAPICreator(pProxyObj);
            if (creator is not null)
            {
                pPublicObj = creator(pProxyObj) as global::Autodesk.Revit.DB.Mechanical.DuctFittingAndAccessoryData;
            }
        }
    }
    internal static void ConvertProxyToUnits(global::Autodesk.Revit.Proxy.DB.UnitsProxy pProxyObj, ref global::Autodesk.Revit.DB.Units pPublicObj)
    {
        if (pProxyObj == null)
        {
            pPublicObj = null;
        }
        else
        {
            // Units are rebuilt by the creator registered for this proxy object. With no creator,
            // pPublicObj keeps its incoming value.
            PublicAPICreator creator = PublicAPIRuntimeMap.getPublicAPICreator(pProxyObj);
            if (creator is not null)
            {
                pPublicObj = creator(pProxyObj) as global::Autodesk.Revit.DB.Units;
            }
        }
    }
    internal static void ConvertProxyToDuctPressureDropUIDataItem(global::Autodesk.Revit.Proxy.UI.Mechanical.DuctFittingAndAccessoryPressureDropUIDataItemProxy pProxyObj, ref global::Autodesk.Revit.UI.Mechanical.DuctFittingAndAccessoryPressureDropUIDataItem pPublicObj, _api_publictype_tag_commontype tag)
    {
        // This forwards to DuctPressureDropUIDataItemToPublic with the target passed by ref, like
        // the event-argument converters at the top.
        DuctPressureDropUIDataItemToPublic(pProxyObj, ref pPublicObj);
    }
    internal static void ConvertProxyToFabricationPartSizeMap(global::Autodesk.Revit.Proxy.DB.Fabrication.FabricationPartSizeMapProxy pProxyObj, ref global::Autodesk.Revit.DB.Fabrication.FabricationPartSizeMap pPublicObj, _api_publictype_tag_commontype tag)
    {
        // This handles a single size map toward the public side; the set converter above handles
        // the opposite direction for whole sets.
        FabricationPartSizeMapToPublic(pProxyObj, ref pPublicObj);
    }
    internal static void ConvertProxyToConnectorProfileType(global::Autodesk.Revit.Proxy.DB.ConnectorProfileTypeProxy proxyObj, ref global::Autodesk.Revit.DB.ConnectorProfileType publicObj, _api_publictype_tag_enum tag)
    {
        // This is the inverse of ConvertConnectorProfileTypeToProxy. A round trip through both
        // returns the original value, because each step only reinterprets the same integer.
        publicObj = (global::Autodesk.Revit.DB.ConnectorProfileType)proxyObj;
    }
    internal static void ConvertViewToProxy(global::Autodesk.Revit.DB.View pPublicObj, ref global::Autodesk.Revit.Proxy.DB.ViewProxy pProxyObj)
    {
        if (pPublicObj == null)
        {
            pProxyObj = null;
        }
        else
        {
            // The Element-level proxy is narrowed to ViewProxy with as, so a non-view proxy gives
            // null.
            pProxyObj = ((global::Autodesk.Revit.DB.Element)pPublicObj).getProxy() as global::Autodesk.Revit.Proxy.DB.ViewProxy;
        }
    }
    internal static void ConvertProxyToModelPath(global::Autodesk.Revit.Proxy.DB.ModelPathProxy pProxyObj, ref global::Autodesk.Revit.DB.ModelPath pPublicObj)
    {
        if (pProxyObj == null)
        {
            pPublicObj = null;
        }
        else
        {
            // ModelPath uses the runtime-map creator, narrowed with as.
            PublicAPICreator creator = PublicAPIRuntimeMap.getPublicAPICreator(pProxyObj);
            if (creator is not null)
            {
                pPublicObj = creator(pProxyObj) as global::Autodesk.Revit.DB.ModelPath;
            }
        }
    }
    internal static void ConvertProxyToContextMenu(global::Autodesk.Revit.Proxy.UI.ContextMenuProxy pProxyObj, ref global::Autodesk.Revit.UI.ContextMenu pPublicObj)
    {
        if (pProxyObj == null)
        {
            pPublicObj = null;
        }
        else
        {
            // This is the reverse of ConvertContextMenuToProxy: a public ContextMenu comes only
            // from a registered creator.
            PublicAPICreator creator = PublicAPIRuntimeMap.getPublicAPICreator(pProxyObj);
            if (creator is not null)
            {
                pPublicObj = creator(pProxyObj) as global::Autodesk.Revit.UI.ContextMenu;
            }
        }
    }
    internal static void ConvertScheduleFieldToProxy(global::Autodesk.Revit.DB.ScheduleField pPublicObj, ref global::Autodesk.Revit.Proxy.DB.ScheduleFieldProxy pProxyObj)
    {
        if (pPublicObj == null)
        {
            pProxyObj = null;
        }
        else
        {
            // ScheduleField to proxy uses getProxy directly; ConvertProxyToScheduleField right
            // after is its inverse.
            pProxyObj = pPublicObj.getProxy();
        }
    }
    internal static void ConvertProxyToScheduleField(global::Autodesk.Revit.Proxy.DB.ScheduleFieldProxy pProxyObj, ref global::Autodesk.Revit.DB.ScheduleField pPublicObj)
    {
        if (pProxyObj == null)
        {
            pPublicObj = null;
        }
        else
        {
            // The field object is rebuilt through the creator, so a field converted to proxy and
            // back can be a different instance from the original.
            PublicAPICreator creator = PublicAPIRuntimeMap.getPublicAPICreator(pProxyObj);
            if (creator is not null)
            {
                pPublicObj = creator(pProxyObj) as global::Autodesk.Revit.DB.ScheduleField;
            }
        }
    }
    internal static void ConvertDuctPressureDropUIDataToProxy(global::Autodesk.Revit.UI.Mechanical.DuctFittingAndAccessoryPressureDropUIData pPublicObj, ref global::Autodesk.Revit.Proxy.UI.Mechanical.DuctFittingAndAccessoryPressureDropUIDataProxy pProxyObj)
    {
        if (pPublicObj == null)
        {
            pProxyObj = null;
        }
        else
        {
            // The duct pressure-drop UI data is sent to the proxy side through its own getProxy.
            pProxyObj = pPublicObj.getProxy();
        }
    }
    internal static void ConvertProxyToDuctPressureDropUIData(global::Autodesk.Revit.Proxy.UI.Mechanical.DuctFittingAndAccessoryPressureDropUIDataProxy pProxyObj, ref global::Autodesk.Revit.UI.Mechanical.DuctFittingAndAccessoryPressureDropUIData pPublicObj)
    {
        if (pProxyObj == null)
        {
            pPublicObj = null;
        }
        else
        {
            // The return path uses the runtime map; a null proxy and a missing creator are handled
            // as in the Color converter.
            PublicAPICreator creator = PublicAPIRuntimeMap.getPublicAPICreator(pProxyObj);
            if (creator is not null)
            {
                pPublicObj = creator(pProxyObj) as global::Autodesk.Revit.UI.Mechanical.DuctFittingAndAccessoryPressureDropUIData;
            }
        }
    }
    internal static void ConvertLoadCombinationUIDataToProxy(global::Autodesk.Revit.UI.Electrical.ElectricalAnalyticalLoadCombinationUIData pPublicObj, ref global::Autodesk.Revit.Proxy.UI.Electrical.ElectricalAnalyticalLoadCombinationUIDataProxy pProxyObj)
    {
        if (pPublicObj == null)
        {
            pProxyObj = null;
        }
        else
        {
            // The load-combination UI data converts by getProxy, with null mapped to null.
            pProxyObj = pPublicObj.getProxy();
        }
    }
    internal static void ConvertProxyToLoadCombinationUIData(global::Autodesk.Revit.Proxy.UI.Electrical.ElectricalAnalyticalLoadCombinationUIDataProxy pProxyObj, ref global::Autodesk.Revit.UI.Electrical.ElectricalAnalyticalLoadCombinationUIData pPublicObj)
    {
        if (pProxyObj == null)
        {
            pPublicObj = null;
        }
        else
        {
            // The public load-combination data is produced by the registered creator and narrowed
            // with as.
            PublicAPICreator creator = PublicAPIRuntimeMap.getPublicAPICreator(pProxyObj);
            if (creator is not null)
            {
                pPublicObj = creator(pProxyObj) as global::Autodesk.Revit.UI.Electrical.ElectricalAnalyticalLoadCombinationUIData;
            }
        }
    }
    internal static void ConvertLoadSetUIDataToProxy(global::Autodesk.Revit.UI.Electrical.ElectricalAnalyticalLoadSetUIData pPublicObj, ref global::Autodesk.Revit.Proxy.UI.Electrical.ElectricalAnalyticalLoadSetUIDataProxy pProxyObj)
    {
        if (pPublicObj == null)
        {
            pProxyObj = null;
        }
        else
        {
            // The load-set UI data uses the same getProxy path as the load-combination data above.
            pProxyObj = pPublicObj.getProxy();
        }
    }
    internal static void ConvertProxyToLoadSetUIData(global::Autodesk.Revit.Proxy.UI.Electrical.ElectricalAnalyticalLoadSetUIDataProxy pProxyObj, ref global::Autodesk.Revit.UI.Electrical.ElectricalAnalyticalLoadSetUIData pPublicObj)
    {
        if (pProxyObj == null)
        {
            pPublicObj = null;
        }
        else
        {
            // The creator's result is narrowed to ElectricalAnalyticalLoadSetUIData; an object of
            // another type gives null.
            PublicAPICreator creator = PublicAPIRuntimeMap.getPublicAPICreator(pProxyObj);
            if (creator is not null)
            {
                pPublicObj = creator(pProxyObj) as global::Autodesk.Revit.UI.Electrical.ElectricalAnalyticalLoadSetUIData;
            }
        }
    }
    internal static void ConvertExternalResourceLoadDataToProxy(global::Autodesk.Revit.DB.ExternalResourceLoadData pPublicObj, ref global::Autodesk.Revit.Proxy.DB.ExternalResourceLoadDataProxy pProxyObj, _api_publictype_tag_commontype tag)
    {
        if (pPublicObj == null)
        {
            pProxyObj = null;
        }
        else
        {
            // Toward the proxy, this converter tests for null itself. The opposite direction below
            // forwards to ExternalResourceLoadDataToPublic instead.
            pProxyObj = pPublicObj.getProxy();
        }
    }
    internal static void ConvertProxyToExternalResourceLoadData(global::Autodesk.Revit.Proxy.DB.ExternalResourceLoadDataProxy pProxyObj, ref global::Autodesk.Revit.DB.ExternalResourceLoadData pPublicObj, _api_publictype_tag_commontype tag)
    {
        // The proxy is passed on unchecked, and pPublicObj is passed by ref, so the helper's
        // assignment is what the caller receives.
        ExternalResourceLoadDataToPublic(pProxyObj, ref pPublicObj);
    }
    internal static void ConvertIFCExternalServiceUIDataToProxy(global::Autodesk.Revit.UI.IFCExternalServiceUIData pPublicObj, ref global::Autodesk.Revit.Proxy.UI.IFCExternalServiceUIDataProxy pProxyObj)
    {
        if (pPublicObj == null)
        {
            pProxyObj = null;
        }
        else
        {
            // IFC service UI data converts by getProxy, with null mapped to null.
            pProxyObj = pPublicObj.getProxy();
        }
    }
    internal static void ConvertProxyToIFCExternalServiceUIData(global::Autodesk.Revit.Proxy.UI.IFCExternalServiceUIDataProxy pProxyObj, ref global::Autodesk.Revit.UI.IFCExternalServiceUIData pPublicObj)
    {
        if (pProxyObj == null)
        {
            pPublicObj = null;
        }
        else
        {
            PublicAPICreator creator = PublicAPIRuntimeMap.getPublicAPICreator(pProxyObj);
            if (creator is not null)
            {
                // If the registered creator builds something other than IFCExternalServiceUIData,
                // as yields null.
                pPublicObj = creator(pProxyObj) as global::Autodesk.Revit.UI.IFCExternalServiceUIData;
            }
        }
    }
    internal static void ConvertMacroManagerUIDataToProxy(global::Autodesk.Revit.UI.MacroManagerUIData pPublicObj, ref global::Autodesk.Revit.Proxy.UI.MacroManagerUIDataProxy pProxyObj)
    {
        if (pPublicObj == null)
        {
            pProxyObj = null;
        }
        else
        {
            // Macro manager UI data goes to the proxy side through its own getProxy.
            pProxyObj = pPublicObj.getProxy();
        }
    }
    internal static void ConvertProxyToMacroManagerUIData(global::Autodesk.Revit.Proxy.UI.MacroManagerUIDataProxy pProxyObj, ref global::Autodesk.Revit.UI.MacroManagerUIData pPublicObj)
    {
        if (pProxyObj == null)
        {
            pPublicObj = null;
        }
        else
        {
            PublicAPICreator creator = PublicAPIRuntimeMap.getPublicAPICreator(pProxyObj);
            if (creator is not null)
            {
                // Toward the public side, the object comes from the runtime-map creator, and a
                // missing creator leaves pPublicObj as passed.
                pPublicObj = creator(pProxyObj) as global::Autodesk.Revit.UI.MacroManagerUIData;
            }
        }
    }
    internal static void ConvertPipePressureDropUIDataToProxy(global::Autodesk.Revit.UI.Plumbing.PipeFittingAndAccessoryPressureDropUIData pPublicObj, ref global::Autodesk.Revit.Proxy.UI.Plumbing.PipeFittingAndAccessoryPressureDropUIDataProxy pProxyObj)
    {
        if (pPublicObj == null)
        {
            pProxyObj = null;
        }
        else
        {
            // Pipe pressure-drop UI data converts like the duct version: the object's getProxy
            // result is assigned, and a null input gives a null proxy.
            pProxyObj = pPublicObj.getProxy();
        }
    }

}
