/*
 * Converts values between the public Revit API types and their proxy counterparts in both
 * directions, with one static method for each pairing. Every method reads its source by value and
 * writes the result through a ref parameter, followed by a tag argument that the method never
 * reads. Public objects become proxies through their getProxy() call and a cast. Proxies become
 * public objects through ConvertProxyTo… helpers of Module1, and enums move across by numeric
 * cast. Collection methods build a fresh container and pass each element through the same element
 * helpers, and the nested dictionary methods call the set converters in this class for their
 * values.
 */
using Autodesk.Revit.UI;

using System;
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;
using System.Collections;
using System.Collections.Generic;

using Autodesk.Revit.Proxy;

using _api_publictype_tag_commontype = Autodesk.Revit.Proxy._null_type;
using _api_publictype_tag_interface  = Autodesk.Revit.Proxy._null_type;
using _api_publictype_tag_abstract   = Autodesk.Revit.Proxy._null_type;
using _api_publictype_tag_implicit   = Autodesk.Revit.Proxy._null_type;
using _api_publictype_tag_enum       = Autodesk.Revit.Proxy._null_type;
using _api_publictype_tag_list       = Autodesk.Revit.Proxy._null_type;
using _api_publictype_tag_ilist      = Autodesk.Revit.Proxy._null_type;
using _api_publictype_tag_iset       = Autodesk.Revit.Proxy._null_type;
using _api_publictype_tag_dictionary = Autodesk.Revit.Proxy._null_type;
using _api_publictype_tag_idictionary= Autodesk.Revit.Proxy._null_type;

partial class Module1 {
    /// <summary>
    /// Interface conversion is left entirely to ConvertContextMenuCreatorToProxy. This method has
    /// no null check, so whatever that helper does with a null source is what the caller gets.
    /// </summary>
    internal static void ToProxyContextMenuCreator(Autodesk.Revit.UI.IContextMenuCreator pPublicObj, ref Autodesk.Revit.Proxy.UI.IContextMenuCreatorBase pProxyObj, _api_publictype_tag_interface __unnamed002) {
        ConvertContextMenuCreatorToProxy(pPublicObj, ref pProxyObj);
    }

    /// <summary>
    /// Implicit conversions copy the value unchanged, because int has the same representation on
    /// both sides.
    /// </summary>
    internal static void ToProxyInt(int publicObj, ref int proxyObj, _api_publictype_tag_implicit __unnamed002) {
        proxyObj = publicObj;
    }

    /// <summary>
    /// Casting to object before comparing with null makes this a plain reference check, so no
    /// equality operator declared on the type is involved. The explicit cast of the getProxy()
    /// result throws InvalidCastException if that result is some other proxy type.
    /// </summary>
    internal static void ToProxyDocument(Autodesk.Revit.DB.Document pPublicObj, ref Autodesk.Revit.Proxy.DB.DocumentProxy pProxyObj, _api_publictype_tag_commontype __unnamed002) {
        if ((object)pPublicObj == null) {
            pProxyObj = null;
        } else {
            pProxyObj = (Autodesk.Revit.Proxy.DB.DocumentProxy)pPublicObj.getProxy();
        }
    }

    /// <summary>
    /// Delegates to ConvertProxyToDockablePaneId, which decides how a null proxy is handled.
    /// </summary>
    internal static void FromProxyDockablePaneId(Autodesk.Revit.Proxy.UI.DockablePaneIdProxy pProxyObj, ref Autodesk.Revit.UI.DockablePaneId pPublicObj, _api_publictype_tag_commontype __unnamed002) {
        ConvertProxyToDockablePaneId(pProxyObj, ref pPublicObj);
    }

    /// <summary>
    /// An enum cast keeps the underlying number, so this mapping works only while both enums give
    /// the same values to matching members. A number with no member in the target enum is passed
    /// through unchanged rather than rejected.
    /// </summary>
    internal static void FromProxyDockPosition(Autodesk.Revit.Proxy.UI.DockPositionProxy proxyObj, ref Autodesk.Revit.UI.DockPosition publicObj, _api_publictype_tag_enum __unnamed002) {
        publicObj = (Autodesk.Revit.UI.DockPosition)proxyObj;
    }

    /// <summary>
    /// Inverse of FromProxyDockPosition, with the same numeric correspondence between the two
    /// enums.
    /// </summary>
    internal static void ToProxyDockPosition(Autodesk.Revit.UI.DockPosition publicObj, ref Autodesk.Revit.Proxy.UI.DockPositionProxy proxyObj, _api_publictype_tag_enum __unnamed002) {
        proxyObj = (Autodesk.Revit.Proxy.UI.DockPositionProxy)publicObj;
    }

    /// <summary>
    /// Conversion from proxy is handed to ConvertProxyToRectangle, and this wrapper only adapts the
    /// signature to the tagged form.
    /// </summary>
    internal static void FromProxyRectangle(Autodesk.Revit.Proxy.DB.RectangleProxy pProxyObj, ref Autodesk.Revit.DB.Rectangle pPublicObj, _api_publictype_tag_commontype __unnamed002) {
        ConvertProxyToRectangle(pProxyObj, ref pPublicObj);
    }

    /// <summary>
    /// Same pattern as ToProxyDocument: a null public rectangle gives a null proxy, and any other
    /// value returns the proxy that the object itself holds.
    /// </summary>
    internal static void ToProxyRectangle(Autodesk.Revit.DB.Rectangle pPublicObj, ref Autodesk.Revit.Proxy.DB.RectangleProxy pProxyObj, _api_publictype_tag_commontype __unnamed002) {
        if ((object)pPublicObj == null) {
            pProxyObj = null;
        } else {
            pProxyObj = (Autodesk.Revit.Proxy.DB.RectangleProxy)pPublicObj.getProxy();
        }
    }

    /// <summary>
    /// Unlike the (object) checks elsewhere, this compares with == directly, so any equality
    /// operator the DockablePane type declares takes part in the null test.
    /// </summary>
    internal static void ToProxyDockablePane(Autodesk.Revit.UI.DockablePane pPublicObj, ref Autodesk.Revit.Proxy.UI.DockablePaneProxy pProxyObj, _api_publictype_tag_commontype __unnamed002) {
        if (pPublicObj == null) {
            pProxyObj = null;
        } else {
            pProxyObj = (Autodesk.Revit.Proxy.UI.DockablePaneProxy)pPublicObj.getProxy();
        }
    }

    /// <summary>
    /// DoubleClickOptions are rebuilt from the proxy by ConvertProxyToDoubleClickOptions.
    /// </summary>
    internal static void FromProxyDoubleClickOptions(Autodesk.Revit.Proxy.UI.DoubleClickOptionsProxy pProxyObj, ref Autodesk.Revit.UI.DoubleClickOptions pPublicObj, _api_publictype_tag_commontype __unnamed002) {
        ConvertProxyToDoubleClickOptions(pProxyObj, ref pPublicObj);
    }

    /// <summary>
    /// Numeric enum cast from public to proxy. Only this direction is given for DoubleClickTarget.
    /// </summary>
    internal static void ToProxyDoubleClickTarget(Autodesk.Revit.UI.DoubleClickTarget publicObj, ref Autodesk.Revit.Proxy.UI.DoubleClickTargetProxy proxyObj, _api_publictype_tag_enum __unnamed002) {
        proxyObj = (Autodesk.Revit.Proxy.UI.DoubleClickTargetProxy)publicObj;
    }

    /// <summary>
    /// Numeric enum cast, paired with ToProxyDoubleClickAction below so a value survives a round
    /// trip unchanged.
    /// </summary>
    internal static void FromProxyDoubleClickAction(Autodesk.Revit.Proxy.UI.DoubleClickActionProxy proxyObj, ref Autodesk.Revit.UI.DoubleClickAction publicObj, _api_publictype_tag_enum __unnamed002) {
        publicObj = (Autodesk.Revit.UI.DoubleClickAction)proxyObj;
    }

    internal static void ToProxyDoubleClickAction(Autodesk.Revit.UI.DoubleClickAction publicObj, ref Autodesk.Revit.Proxy.UI.DoubleClickActionProxy proxyObj, _api_publictype_tag_enum __unnamed002) {
        proxyObj = (Autodesk.Revit.Proxy.UI.DoubleClickActionProxy)publicObj;
    }

    /// <summary>
    /// Extensible-storage entities come back from proxies through
    /// ConvertProxyToExtensibleStorageEntity.
    /// </summary>
    internal static void FromProxyEntity(Autodesk.Revit.Proxy.DB.ExtensibleStorage.EntityProxy pProxyObj, ref Autodesk.Revit.DB.ExtensibleStorage.Entity pPublicObj, _api_publictype_tag_commontype __unnamed002) {
        ConvertProxyToExtensibleStorageEntity(pProxyObj, ref pPublicObj);
    }

    /// <summary>
    /// Reference null check through object, then getProxy() with an explicit cast that throws on a
    /// proxy of the wrong type.
    /// </summary>
    internal static void ToProxyEntity(Autodesk.Revit.DB.ExtensibleStorage.Entity pPublicObj, ref Autodesk.Revit.Proxy.DB.ExtensibleStorage.EntityProxy pProxyObj, _api_publictype_tag_commontype __unnamed002) {
        if ((object)pPublicObj == null) {
            pProxyObj = null;
        } else {
            pProxyObj = (Autodesk.Revit.Proxy.DB.ExtensibleStorage.EntityProxy)pPublicObj.getProxy();
        }
    }

    /// <summary>
    /// Only the proxy-to-public direction is given for DuctFittingAndAccessoryData, and
    /// ConvertProxyToDuctFittingAndAccessoryData does the work.
    /// </summary>
    internal static void FromProxyDuctFittingAndAccessoryData(Autodesk.Revit.Proxy.DB.Mechanical.DuctFittingAndAccessoryDataProxy pProxyObj, ref Autodesk.Revit.DB.Mechanical.DuctFittingAndAccessoryData pPublicObj, _api_publictype_tag_commontype __unnamed002) {
        ConvertProxyToDuctFittingAndAccessoryData(pProxyObj, ref pPublicObj);
    }

    /// <summary>
    /// Units are rebuilt from the proxy by ConvertProxyToUnits.
    /// </summary>
    internal static void FromProxyUnits(Autodesk.Revit.Proxy.DB.UnitsProxy pProxyObj, ref Autodesk.Revit.DB.Units pPublicObj, _api_publictype_tag_commontype __unnamed002) {
        ConvertProxyToUnits(pProxyObj, ref pPublicObj);
    }

    /// <summary>
    /// A null list gives null, while an empty list gives a new empty list. The result is
    /// preallocated to the source count and keeps the source order. For example, three proxy items
    /// produce a List of three public items, each built by
    /// ConvertProxyToDuctPressureDropUIDataItemCore.
    /// </summary>
    internal static void FromProxyDuctFittingPressureDropItems(System.Collections.Generic.IList<Autodesk.Revit.Proxy.UI.Mechanical.DuctFittingAndAccessoryPressureDropUIDataItemProxy> proxyList, ref System.Collections.Generic.IList<Autodesk.Revit.UI.Mechanical.DuctFittingAndAccessoryPressureDropUIDataItem> publicList, _api_publictype_tag_ilist __unnamed002) {
        if (proxyList == null) {
            publicList = null;
        } else {
            publicList = new System.Collections.Generic.List<Autodesk.Revit.UI.Mechanical.DuctFittingAndAccessoryPressureDropUIDataItem>(proxyList.Count);
            foreach (var oTmp in proxyList) {
                // The default value is overwritten by the core helper through ref before it is
                // added.
                Autodesk.Revit.UI.Mechanical.DuctFittingAndAccessoryPressureDropUIDataItem oTmp2 = default;
                ConvertProxyToDuctPressureDropUIDataItemCore(oTmp, ref oTmp2);
                publicList.Add(oTmp2);
            }
        }
    }

    /// <summary>
    /// Builds a new Dictionary sized to the source count and converts both the key and the value of
    /// each entry with ConvertProxyToElementIdCore.
    /// </summary>
    internal static void FromProxyElementIdDictionary(System.Collections.Generic.IDictionary<Autodesk.Revit.Proxy.DB.ElementIdProxy,Autodesk.Revit.Proxy.DB.ElementIdProxy> proxyDictionary, ref System.Collections.Generic.IDictionary<Autodesk.Revit.DB.ElementId,Autodesk.Revit.DB.ElementId> publicDictionary, _api_publictype_tag_idictionary __unnamed002) {
        if (proxyDictionary == null) {
            publicDictionary = null;
        } else {
            publicDictionary = new Dictionary<Autodesk.Revit.DB.ElementId,Autodesk.Revit.DB.ElementId>(proxyDictionary.Count);
            foreach (KeyValuePair<Autodesk.Revit.Proxy.DB.ElementIdProxy, Autodesk.Revit.Proxy.DB.ElementIdProxy> oTmp in proxyDictionary) {
                Autodesk.Revit.DB.ElementId oTmp2 = default;
                Autodesk.Revit.DB.ElementId oTmp4 = default;
                ConvertProxyToElementIdCore(oTmp.Key, ref oTmp2);
                ConvertProxyToElementIdCore(oTmp.Value, ref oTmp4);
                // Dictionary.Add throws ArgumentException if two proxy keys convert to public keys
                // that compare equal. It throws ArgumentNullException if a converted key is null.
                publicDictionary.Add(oTmp2, oTmp4);
            }
        }
    }

    /// <summary>
    /// The proxy set is always a new HashSet, even when the source set is empty. Each ElementId is
    /// turned into its proxy with getProxy(), and elements that are null stay null.
    /// </summary>
    internal static void ToProxyElementIdSet(System.Collections.Generic.ISet<Autodesk.Revit.DB.ElementId> publicSet, ref System.Collections.Generic.ISet<Autodesk.Revit.Proxy.DB.ElementIdProxy> proxySet, _api_publictype_tag_iset __unnamed002) {
        if (publicSet == null) {
            proxySet = null;
        } else {
            proxySet = new HashSet<Autodesk.Revit.Proxy.DB.ElementIdProxy>();
            foreach (var oTmp in publicSet) {
                Autodesk.Revit.Proxy.DB.ElementIdProxy oTmp2;
                if (oTmp == null) {
                    oTmp2 = null;
                } else {
                    oTmp2 = (Autodesk.Revit.Proxy.DB.ElementIdProxy)oTmp.getProxy();
                }
                // HashSet.Add ignores a value already present, so public ids whose proxies compare
                // equal collapse into one entry. The result can therefore hold fewer items than
                // the source.
                proxySet.Add(oTmp2);
            }
        }
    }

    /// <summary>
    /// Reverse of ToProxyElementIdSet, converting each proxy with ConvertProxyToElementIdCore. Here
    /// too, results that compare equal are stored once.
    /// </summary>
    internal static void FromProxyElementIdSet(System.Collections.Generic.ISet<Autodesk.Revit.Proxy.DB.ElementIdProxy> proxySet, ref System.Collections.Generic.ISet<Autodesk.Revit.DB.ElementId> publicSet, _api_publictype_tag_iset __unnamed002) {
        if (proxySet == null) {
            publicSet = null;
        } else {
            publicSet = new HashSet<Autodesk.Revit.DB.ElementId>();
            foreach (var oTmp in proxySet) {
                Autodesk.Revit.DB.ElementId oTmp2 = default;
                ConvertProxyToElementIdCore(oTmp, ref oTmp2);
                publicSet.Add(oTmp2);
            }
        }
    }

    /// <summary>
    /// Numeric enum cast from the event proxy enum to the public FabricationPartBrowserOperation.
    /// </summary>
    internal static void FromProxyFabricationPartBrowserOperation(Autodesk.Revit.Proxy.UI.Events.FabricationPartBrowserOperationProxy proxyObj, ref Autodesk.Revit.UI.Events.FabricationPartBrowserOperation publicObj, _api_publictype_tag_enum __unnamed002) {
        publicObj = (Autodesk.Revit.UI.Events.FabricationPartBrowserOperation)proxyObj;
    }

    /// <summary>
    /// Only the keys need converting. The int values are copied as they are, so an entry such as
    /// {proxy id → 7} becomes {public id → 7}.
    /// </summary>
    internal static void FromProxyElementIdIntDictionary(System.Collections.Generic.IDictionary<Autodesk.Revit.Proxy.DB.ElementIdProxy,int> proxyDictionary, ref System.Collections.Generic.IDictionary<Autodesk.Revit.DB.ElementId,int> publicDictionary, _api_publictype_tag_idictionary __unnamed002) {
        if (proxyDictionary == null) {
            publicDictionary = null;
        } else {
            publicDictionary = new Dictionary<Autodesk.Revit.DB.ElementId,int>(proxyDictionary.Count);
            foreach (KeyValuePair<Autodesk.Revit.Proxy.DB.ElementIdProxy, int> oTmp in proxyDictionary) {
                Autodesk.Revit.DB.ElementId oTmp2 = default;
                ConvertProxyToElementIdCore(oTmp.Key, ref oTmp2);
                var oTmp4 = oTmp.Value;
                // Duplicate converted keys make Dictionary.Add throw, just as in
                // FromProxyElementIdDictionary.
                publicDictionary.Add(oTmp2, oTmp4);
            }
        }
    }

    /// <summary>
    /// Copies into a new HashSet instead of returning the source instance, so later changes to one
    /// set do not show in the other. A null source gives null.
    /// </summary>
    internal static void FromProxyIntSet(System.Collections.Generic.ISet<int> proxySet, ref System.Collections.Generic.ISet<int> publicSet, _api_publictype_tag_iset __unnamed002) {
        if (proxySet == null) {
            publicSet = null;
        } else {
            publicSet = new HashSet<int>();
            foreach (var oTmp in proxySet) {
                publicSet.Add(oTmp);
            }
        }
    }

    /// <summary>
    /// Keys go through ConvertProxyToElementIdCore. Each value set is converted by calling
    /// FromProxyElementIdSet, so a null inner set becomes a null value and an empty one becomes a
    /// new empty HashSet.
    /// </summary>
    internal static void FromProxyElementIdSetDictionary(System.Collections.Generic.IDictionary<Autodesk.Revit.Proxy.DB.ElementIdProxy,System.Collections.Generic.ISet<Autodesk.Revit.Proxy.DB.ElementIdProxy>> proxyDictionary, ref System.Collections.Generic.IDictionary<Autodesk.Revit.DB.ElementId,System.Collections.Generic.ISet<Autodesk.Revit.DB.ElementId>> publicDictionary, _api_publictype_tag_idictionary __unnamed002) {
        if (proxyDictionary == null) {
            publicDictionary = null;
        } else {
            publicDictionary = new Dictionary<Autodesk.Revit.DB.ElementId,System.Collections.Generic.ISet<Autodesk.Revit.DB.ElementId>>(proxyDictionary.Count);
            foreach (KeyValuePair<Autodesk.Revit.Proxy.DB.ElementIdProxy, System.Collections.Generic.ISet<Autodesk.Revit.Proxy.DB.ElementIdProxy>> oTmp in proxyDictionary) {
                Autodesk.Revit.DB.ElementId oTmp2 = default;
                System.Collections.Generic.ISet<Autodesk.Revit.DB.ElementId> oTmp4 = default;
                ConvertProxyToElementIdCore(oTmp.Key, ref oTmp2);
                // The tag argument is passed as default because its value is never read.
                FromProxyElementIdSet(oTmp.Value, ref oTmp4, default(_api_publictype_tag_iset));
                publicDictionary.Add(oTmp2, oTmp4);
            }
        }
    }

    /// <summary>
    /// Same shape as FromProxyElementIdSetDictionary, but for fabrication part size maps. Keys use
    /// ConvertProxyToFabricationPartSizeMapCore and value sets use FromProxyPartSizeMapSet.
    /// </summary>
    internal static void FromProxyPartSizeMapSetDictionary(System.Collections.Generic.IDictionary<Autodesk.Revit.Proxy.DB.Fabrication.FabricationPartSizeMapProxy,System.Collections.Generic.ISet<Autodesk.Revit.Proxy.DB.Fabrication.FabricationPartSizeMapProxy>> proxyDictionary, ref System.Collections.Generic.IDictionary<Autodesk.Revit.DB.Fabrication.FabricationPartSizeMap,System.Collections.Generic.ISet<Autodesk.Revit.DB.Fabrication.FabricationPartSizeMap>> publicDictionary, _api_publictype_tag_idictionary __unnamed002) {
        if (proxyDictionary == null) {
            publicDictionary = null;
        } else {
            publicDictionary = new Dictionary<Autodesk.Revit.DB.Fabrication.FabricationPartSizeMap,System.Collections.Generic.ISet<Autodesk.Revit.DB.Fabrication.FabricationPartSizeMap>>(proxyDictionary.Count);
            foreach (KeyValuePair<Autodesk.Revit.Proxy.DB.Fabrication.FabricationPartSizeMapProxy, System.Collections.Generic.ISet<Autodesk.Revit.Proxy.DB.Fabrication.FabricationPartSizeMapProxy>> oTmp in proxyDictionary) {
                Autodesk.Revit.DB.Fabrication.FabricationPartSizeMap oTmp2 = default;
                System.Collections.Generic.ISet<Autodesk.Revit.DB.Fabrication.FabricationPartSizeMap> oTmp4 = default;
                ConvertProxyToFabricationPartSizeMapCore(oTmp.Key, ref oTmp2);
                FromProxyPartSizeMapSet(oTmp.Value, ref oTmp4, default(_api_publictype_tag_iset));
                // Dictionary.Add throws if two converted size-map keys compare equal.
                publicDictionary.Add(oTmp2, oTmp4);
            }
        }
    }

    /// <summary>
    /// Numeric enum cast from ConnectorDomainTypeProxy to ConnectorDomainType.
    /// </summary>
    internal static void FromProxyConnectorDomainType(Autodesk.Revit.Proxy.DB.ConnectorDomainTypeProxy proxyObj, ref Autodesk.Revit.DB.ConnectorDomainType publicObj, _api_publictype_tag_enum __unnamed002) {
        publicObj = (Autodesk.Revit.DB.ConnectorDomainType)proxyObj;
    }

    /// <summary>
    /// Each proxy enum value is cast by number into the new HashSet. Distinct proxy values keep
    /// distinct numbers, so the result has the same count as the source.
    /// </summary>
    internal static void FromProxyConnectorProfileTypeSet(System.Collections.Generic.ISet<Autodesk.Revit.Proxy.DB.ConnectorProfileTypeProxy> proxySet, ref System.Collections.Generic.ISet<Autodesk.Revit.DB.ConnectorProfileType> publicSet, _api_publictype_tag_iset __unnamed002) {
        if (proxySet == null) {
            publicSet = null;
        } else {
            publicSet = new HashSet<Autodesk.Revit.DB.ConnectorProfileType>();
            foreach (var oTmp in proxySet) {
                Autodesk.Revit.DB.ConnectorProfileType oTmp2 = default;
                var oTmp3 = oTmp;
                oTmp2 = (Autodesk.Revit.DB.ConnectorProfileType)oTmp3;
                publicSet.Add(oTmp2);
            }
        }
    }

    /// <summary>
    /// Element-wise conversion with ConvertProxyToFabricationPartSizeMapCore into a new HashSet.
    /// This is also the helper that FromProxyPartSizeMapSetDictionary uses for its values.
    /// </summary>
    internal static void FromProxyPartSizeMapSet(System.Collections.Generic.ISet<Autodesk.Revit.Proxy.DB.Fabrication.FabricationPartSizeMapProxy> proxySet, ref System.Collections.Generic.ISet<Autodesk.Revit.DB.Fabrication.FabricationPartSizeMap> publicSet, _api_publictype_tag_iset __unnamed002) {
        if (proxySet == null) {
            publicSet = null;
        } else {
            publicSet = new HashSet<Autodesk.Revit.DB.Fabrication.FabricationPartSizeMap>();
            foreach (var oTmp in proxySet) {
                Autodesk.Revit.DB.Fabrication.FabricationPartSizeMap oTmp2 = default;
                ConvertProxyToFabricationPartSizeMapCore(oTmp, ref oTmp2);
                publicSet.Add(oTmp2);
            }
        }
    }

    /// <summary>
    /// getProxy() is called through the Element type, and the result is converted with `as`. Unlike
    /// the other ToProxy methods, a proxy that is not a ViewProxy gives null here instead of
    /// throwing InvalidCastException.
    /// </summary>
    internal static void ToProxyView(Autodesk.Revit.DB.View pPublicObj, ref Autodesk.Revit.Proxy.DB.ViewProxy pProxyObj, _api_publictype_tag_commontype __unnamed002) {
        if ((object)pPublicObj == null) {
            pProxyObj = null;
        } else {
            pProxyObj = ((Autodesk.Revit.DB.Element)pPublicObj).getProxy() as Autodesk.Revit.Proxy.DB.ViewProxy;
        }
    }

    /// <summary>
    /// ModelPath is rebuilt from the proxy by ConvertProxyToModelPath.
    /// </summary>
    internal static void FromProxyModelPath(Autodesk.Revit.Proxy.DB.ModelPathProxy pProxyObj, ref Autodesk.Revit.DB.ModelPath pPublicObj, _api_publictype_tag_commontype __unnamed002) {
        ConvertProxyToModelPath(pProxyObj, ref pPublicObj);
    }

    /// <summary>
    /// ContextMenu is rebuilt from the proxy by ConvertProxyToContextMenu.
    /// </summary>
    internal static void FromProxyContextMenu(Autodesk.Revit.Proxy.UI.ContextMenuProxy pProxyObj, ref Autodesk.Revit.UI.ContextMenu pPublicObj, _api_publictype_tag_commontype __unnamed002) {
        ConvertProxyToContextMenu(pProxyObj, ref pPublicObj);
    }

    /// <summary>
    /// Interface conversion goes through ConvertCustomFieldPropertiesToProxy, and
    /// FromProxyCustomFieldProperties below covers the reverse direction.
    /// </summary>
    internal static void ToProxyCustomFieldProperties(Autodesk.Revit.DB.ICustomFieldProperties pPublicObj, ref Autodesk.Revit.Proxy.DB.ICustomFieldPropertiesBase pProxyObj, _api_publictype_tag_interface __unnamed002) {
        ConvertCustomFieldPropertiesToProxy(pPublicObj, ref pProxyObj);
    }

    /// <summary>
    /// Reference null check through object, then an explicit cast of getProxy() to
    /// ScheduleFieldProxy.
    /// </summary>
    internal static void ToProxyScheduleField(Autodesk.Revit.DB.ScheduleField pPublicObj, ref Autodesk.Revit.Proxy.DB.ScheduleFieldProxy pProxyObj, _api_publictype_tag_commontype __unnamed002) {
        if ((object)pPublicObj == null) {
            pProxyObj = null;
        } else {
            pProxyObj = (Autodesk.Revit.Proxy.DB.ScheduleFieldProxy)pPublicObj.getProxy();
        }
    }

    /// <summary>
    /// nint has the same representation on both sides, so it is copied without change.
    /// </summary>
    internal static void ToProxyNint(nint publicObj, ref nint proxyObj, _api_publictype_tag_implicit __unnamed002) {
        proxyObj = publicObj;
    }

    /// <summary>
    /// Counterpart of ToProxyCustomFieldProperties, delegating to
    /// ConvertCustomFieldPropertiesToPublic.
    /// </summary>
    internal static void FromProxyCustomFieldProperties(Autodesk.Revit.Proxy.DB.ICustomFieldPropertiesBase pProxyObj, ref Autodesk.Revit.DB.ICustomFieldProperties pPublicObj, _api_publictype_tag_interface __unnamed002) {
        ConvertCustomFieldPropertiesToPublic(pProxyObj, ref pPublicObj);
    }

    /// <summary>
    /// Guid is a value type, so assigning it copies the whole value and the caller's source is not
    /// shared.
    /// </summary>
    internal static void ToProxyGuid(Guid publicObj, ref Guid proxyObj, _api_publictype_tag_implicit __unnamed002) {
        proxyObj = publicObj;
    }

    /// <summary>
    /// ScheduleField comes back from its proxy through ConvertProxyToScheduleField.
    /// </summary>
    internal static void FromProxyScheduleField(Autodesk.Revit.Proxy.DB.ScheduleFieldProxy pProxyObj, ref Autodesk.Revit.DB.ScheduleField pPublicObj, _api_publictype_tag_commontype __unnamed002) {
        ConvertProxyToScheduleField(pProxyObj, ref pPublicObj);
    }

    /// <summary>
    /// Going through a temporary has the same result as assigning directly: the nint value is
    /// copied unchanged.
    /// </summary>
    internal static void FromProxyNint(nint proxyObj, ref nint publicObj, _api_publictype_tag_implicit __unnamed002) {
        var oTmp = proxyObj;
        publicObj = oTmp;
    }

    /// <summary>
    /// This null check uses == directly, like ToProxyDockablePane. A non-null object gives its own
    /// proxy, cast explicitly.
    /// </summary>
    internal static void ToProxyDuctPressureDropUIData(Autodesk.Revit.UI.Mechanical.DuctFittingAndAccessoryPressureDropUIData pPublicObj, ref Autodesk.Revit.Proxy.UI.Mechanical.DuctFittingAndAccessoryPressureDropUIDataProxy pProxyObj, _api_publictype_tag_commontype __unnamed002) {
        if (pPublicObj == null) {
            pProxyObj = null;
        } else {
            pProxyObj = (Autodesk.Revit.Proxy.UI.Mechanical.DuctFittingAndAccessoryPressureDropUIDataProxy)pPublicObj.getProxy();
        }
    }

    /// <summary>
    /// Reverse of ToProxyDuctPressureDropUIData, delegating to
    /// ConvertProxyToDuctPressureDropUIData.
    /// </summary>
    internal static void FromProxyDuctPressureDropUIData(Autodesk.Revit.Proxy.UI.Mechanical.DuctFittingAndAccessoryPressureDropUIDataProxy pProxyObj, ref Autodesk.Revit.UI.Mechanical.DuctFittingAndAccessoryPressureDropUIData pPublicObj, _api_publictype_tag_commontype __unnamed002) {
        ConvertProxyToDuctPressureDropUIData(pProxyObj, ref pPublicObj);
    }

    /// <summary>
    /// Load-combination UI data becomes its proxy through getProxy(), and a null source gives null.
    /// </summary>
    internal static void ToProxyElectricalLoadCombinationUIData(Autodesk.Revit.UI.Electrical.ElectricalAnalyticalLoadCombinationUIData pPublicObj, ref Autodesk.Revit.Proxy.UI.Electrical.ElectricalAnalyticalLoadCombinationUIDataProxy pProxyObj, _api_publictype_tag_commontype __unnamed002) {
        if (pPublicObj == null) {
            pProxyObj = null;
        } else {
            pProxyObj = (Autodesk.Revit.Proxy.UI.Electrical.ElectricalAnalyticalLoadCombinationUIDataProxy)pPublicObj.getProxy();
        }
    }

    /// <summary>
    /// Delegates to ConvertProxyToLoadCombinationUIData. The helper name leaves out the Electrical
    /// prefix that the method name carries.
    /// </summary>
    internal static void FromProxyElectricalLoadCombinationUIData(Autodesk.Revit.Proxy.UI.Electrical.ElectricalAnalyticalLoadCombinationUIDataProxy pProxyObj, ref Autodesk.Revit.UI.Electrical.ElectricalAnalyticalLoadCombinationUIData pPublicObj, _api_publictype_tag_commontype __unnamed002) {
        ConvertProxyToLoadCombinationUIData(pProxyObj, ref pPublicObj);
    }

    /// <summary>
    /// Same getProxy() pattern as the load-combination converter, for load-set UI data.
    /// </summary>
    internal static void ToProxyElectricalLoadSetUIData(Autodesk.Revit.UI.Electrical.ElectricalAnalyticalLoadSetUIData pPublicObj, ref Autodesk.Revit.Proxy.UI.Electrical.ElectricalAnalyticalLoadSetUIDataProxy pProxyObj, _api_publictype_tag_commontype __unnamed002) {
        if (pPublicObj == null) {
            pProxyObj = null;
        } else {
            pProxyObj = (Autodesk.Revit.Proxy.UI.Electrical.ElectricalAnalyticalLoadSetUIDataProxy)pPublicObj.getProxy();
        }
    }

    /// <summary>
    /// Delegates to ConvertProxyToLoadSetUIData for the reverse direction.
    /// </summary>
    internal static void FromProxyElectricalLoadSetUIData(Autodesk.Revit.Proxy.UI.Electrical.ElectricalAnalyticalLoadSetUIDataProxy pProxyObj, ref Autodesk.Revit.UI.Electrical.ElectricalAnalyticalLoadSetUIData pPublicObj, _api_publictype_tag_commontype __unnamed002) {
        ConvertProxyToLoadSetUIData(pProxyObj, ref pPublicObj);
    }

    /// <summary>
    /// Builds a new list with the source count as its capacity and keeps element order. Null
    /// elements become null proxies, so two public items of which the second is null give a
    /// two-item proxy list ending in null.
    /// </summary>
    internal static void ToProxyExternalResourceLoadDataList(System.Collections.Generic.IList<Autodesk.Revit.DB.ExternalResourceLoadData> publicList, ref System.Collections.Generic.IList<Autodesk.Revit.Proxy.DB.ExternalResourceLoadDataProxy> proxyList, _api_publictype_tag_ilist __unnamed002) {
        if (publicList == null) {
            proxyList = null;
        } else {
            proxyList = new System.Collections.Generic.List<Autodesk.Revit.Proxy.DB.ExternalResourceLoadDataProxy>(publicList.Count);
            foreach (var oTmp in publicList) {
                Autodesk.Revit.Proxy.DB.ExternalResourceLoadDataProxy oTmp2;
                if ((object)oTmp == null) {
                    oTmp2 = null;
                } else {
                    // The explicit cast throws InvalidCastException if an element's getProxy()
                    // returns some other proxy type, and the list is left half filled.
                    oTmp2 = (Autodesk.Revit.Proxy.DB.ExternalResourceLoadDataProxy)oTmp.getProxy();
                }
                proxyList.Add(oTmp2);
            }
        }
    }

    /// <summary>
    /// Numeric enum cast from public to proxy for the browse-result type.
    /// </summary>
    internal static void ToProxyExternalResourceBrowseResultType(Autodesk.Revit.DB.ExternalResourceUIBrowseResultType publicObj, ref Autodesk.Revit.Proxy.DB.ExternalResourceUIBrowseResultTypeProxy proxyObj, _api_publictype_tag_enum __unnamed002) {
        proxyObj = (Autodesk.Revit.Proxy.DB.ExternalResourceUIBrowseResultTypeProxy)publicObj;
    }

    /// <summary>
    /// Mirror of ToProxyExternalResourceLoadDataList. Order and count are kept, and
    /// ConvertProxyToExternalResourceLoadDataCore converts each element.
    /// </summary>
    internal static void FromProxyExternalResourceLoadDataList(System.Collections.Generic.IList<Autodesk.Revit.Proxy.DB.ExternalResourceLoadDataProxy> proxyList, ref System.Collections.Generic.IList<Autodesk.Revit.DB.ExternalResourceLoadData> publicList, _api_publictype_tag_ilist __unnamed002) {
        if (proxyList == null) {
            publicList = null;
        } else {
            publicList = new System.Collections.Generic.List<Autodesk.Revit.DB.ExternalResourceLoadData>(proxyList.Count);
            foreach (var oTmp in proxyList) {
                Autodesk.Revit.DB.ExternalResourceLoadData oTmp2 = default;
                ConvertProxyToExternalResourceLoadDataCore(oTmp, ref oTmp2);
                publicList.Add(oTmp2);
            }
        }
    }

    /// <summary>
    /// Inverse of ToProxyExternalResourceBrowseResultType, so the value survives a round trip.
    /// </summary>
    internal static void FromProxyExternalResourceBrowseResultType(Autodesk.Revit.Proxy.DB.ExternalResourceUIBrowseResultTypeProxy proxyObj, ref Autodesk.Revit.DB.ExternalResourceUIBrowseResultType publicObj, _api_publictype_tag_enum __unnamed002) {
        publicObj = (Autodesk.Revit.DB.ExternalResourceUIBrowseResultType)proxyObj;
    }

    /// <summary>
    /// A list keeps duplicates, unlike FromProxyElementIdSet. Every proxy id therefore produces one
    /// entry in the same position, even when two ids convert to equal values.
    /// </summary>
    internal static void FromProxyElementIdList(System.Collections.Generic.IList<Autodesk.Revit.Proxy.DB.ElementIdProxy> proxyList, ref System.Collections.Generic.IList<Autodesk.Revit.DB.ElementId> publicList, _api_publictype_tag_ilist __unnamed002) {
        if (proxyList == null) {
            publicList = null;
        } else {
            publicList = new System.Collections.Generic.List<Autodesk.Revit.DB.ElementId>(proxyList.Count);
            foreach (var oTmp in proxyList) {
                Autodesk.Revit.DB.ElementId oTmp2 = default;
                ConvertProxyToElementIdCore(oTmp, ref oTmp2);
                publicList.Add(oTmp2);
            }
        }
    }

    /// <summary>
    /// Null gives null. Any other value gives the proxy that the object holds, cast explicitly to
    /// IFCExternalServiceUIDataProxy.
    /// </summary>
    internal static void ToProxyIfcExternalServiceUIData(Autodesk.Revit.UI.IFCExternalServiceUIData pPublicObj, ref Autodesk.Revit.Proxy.UI.IFCExternalServiceUIDataProxy pProxyObj, _api_publictype_tag_commontype __unnamed002) {
        if (pPublicObj == null) {
            pProxyObj = null;
        } else {
            pProxyObj = (Autodesk.Revit.Proxy.UI.IFCExternalServiceUIDataProxy)pPublicObj.getProxy();
        }
    }

    /// <summary>
    /// Delegates to ConvertProxyToIFCExternalServiceUIData.
    /// </summary>
    internal static void FromProxyIfcExternalServiceUIData(Autodesk.Revit.Proxy.UI.IFCExternalServiceUIDataProxy pProxyObj, ref Autodesk.Revit.UI.IFCExternalServiceUIData pPublicObj, _api_publictype_tag_commontype __unnamed002) {
        ConvertProxyToIFCExternalServiceUIData(pProxyObj, ref pPublicObj);
    }

    /// <summary>
    /// Same getProxy() pattern for macro manager UI data.
    /// </summary>
    internal static void ToProxyMacroManagerUIData(Autodesk.Revit.UI.MacroManagerUIData pPublicObj, ref Autodesk.Revit.Proxy.UI.MacroManagerUIDataProxy pProxyObj, _api_publictype_tag_commontype __unnamed002) {
        if (pPublicObj == null) {
            pProxyObj = null;
        } else {
            pProxyObj = (Autodesk.Revit.Proxy.UI.MacroManagerUIDataProxy)pPublicObj.getProxy();
        }
    }

    /// <summary>
    /// Delegates to ConvertProxyToMacroManagerUIData.
    /// </summary>
    internal static void FromProxyMacroManagerUIData(Autodesk.Revit.Proxy.UI.MacroManagerUIDataProxy pProxyObj, ref Autodesk.Revit.UI.MacroManagerUIData pPublicObj, _api_publictype_tag_commontype __unnamed002) {
        ConvertProxyToMacroManagerUIData(pProxyObj, ref pPublicObj);
    }

    /// <summary>
    /// Same getProxy() pattern for pipe fitting pressure-drop UI data.
    /// </summary>
    internal static void ToProxyPipeFittingPressureDropUIData(Autodesk.Revit.UI.Plumbing.PipeFittingAndAccessoryPressureDropUIData pPublicObj, ref Autodesk.Revit.Proxy.UI.Plumbing.PipeFittingAndAccessoryPressureDropUIDataProxy pProxyObj, _api_publictype_tag_commontype __unnamed002) {
        if (pPublicObj == null) {
            pProxyObj = null;
        } else {
            pProxyObj = (Autodesk.Revit.Proxy.UI.Plumbing.PipeFittingAndAccessoryPressureDropUIDataProxy)pPublicObj.getProxy();
        }
    }

    /// <summary>
    /// Uses PipeFittingPressureDropUIDataToPublic, whose name does not follow the ConvertProxyTo…
    /// pattern used by the other converters.
    /// </summary>
    internal static void FromProxyPipeFittingPressureDropUIData(Autodesk.Revit.Proxy.UI.Plumbing.PipeFittingAndAccessoryPressureDropUIDataProxy pProxyObj, ref Autodesk.Revit.UI.Plumbing.PipeFittingAndAccessoryPressureDropUIData pPublicObj, _api_publictype_tag_commontype __unnamed002) {
        PipeFittingPressureDropUIDataToPublic(pProxyObj, ref pPublicObj);
    }

    /// <summary>
    /// Same getProxy() pattern for plug-in manager UI data.
    /// </summary>
    internal static void ToProxyPlugInManagerUIData(Autodesk.Revit.UI.PlugInManagerUIData pPublicObj, ref Autodesk.Revit.Proxy.UI.PlugInManagerUIDataProxy pProxyObj, _api_publictype_tag_commontype __unnamed002) {
        if (pPublicObj == null) {
            pProxyObj = null;
        } else {
            pProxyObj = (Autodesk.Revit.Proxy.UI.PlugInManagerUIDataProxy)pPublicObj.getProxy();
        }
    }

    /// <summary>
    /// Delegates to PlugInManagerUIDataToPublic to build the public object.
    /// </summary>
    internal static void FromProxyPlugInManagerUIData(Autodesk.Revit.Proxy.UI.PlugInManagerUIDataProxy pProxyObj, ref Autodesk.Revit.UI.PlugInManagerUIData pPublicObj, _api_publictype_tag_commontype __unnamed002) {
        PlugInManagerUIDataToPublic(pProxyObj, ref pPublicObj);
    }
}
