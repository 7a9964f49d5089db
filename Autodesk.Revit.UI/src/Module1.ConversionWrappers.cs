/*
 * Converts values between the public Revit API types and their proxy counterparts, with one static
 * method per direction and type, each writing its result into a ref parameter. ToProxy methods for
 * object types return null for a null input and otherwise ask the public object for its proxy
 * through getProxy, some narrowing that result with an `as` cast. Most ToPublic methods forward to
 * a named helper elsewhere in Module1. List, set and dictionary conversions pass a default-valued
 * tag whose type selects the helper overload. Numbers, strings and cast-based types are copied or
 * cast directly, and ToPublicObject picks a creator from PublicAPIRuntimeMap at run time.
 */
using System.Collections.Generic;

internal partial class Module1
{

	/// <summary>
	/// Public pressure-drop UI data becomes its proxy: a null input gives a null proxy, and any
	/// other input gives whatever the object's own getProxy returns.
	/// </summary>
	internal static void ToProxyPipeFittingPressureDropUIData(Autodesk.Revit.UI.Plumbing.PipeFittingAndAccessoryPressureDropUIData pPublicObj, ref Autodesk.Revit.Proxy.UI.Plumbing.PipeFittingAndAccessoryPressureDropUIDataProxy pProxyObj)
	{
		// `== null` uses the public type's equality operator if it declares one, while the `is
		// null` checks further down always compare the reference alone.
		if (pPublicObj == null)
		{
			// The ref target is overwritten even when the caller passed a non-null proxy in, so an
			// old value never survives a null input.
			pProxyObj = null;
		}
		else
		{
			// No cast is written here, so getProxy's return type is already assignable to this
			// proxy type, unlike the `as` conversions used for point clouds, element types and
			// colors.
			pProxyObj = pPublicObj.getProxy();
		}
	}


	/// <summary>
	/// The proxy-to-public direction is left to PipeFittingPressureDropUIDataToPublic, which
	/// receives the same ref parameter and sets the public object itself; how a null proxy is
	/// handled is decided there.
	/// </summary>
	internal static void ToPublicPipeFittingPressureDropUIData(Autodesk.Revit.Proxy.UI.Plumbing.PipeFittingAndAccessoryPressureDropUIDataProxy pProxyObj, ref Autodesk.Revit.UI.Plumbing.PipeFittingAndAccessoryPressureDropUIData pPublicObj)
	{
		PipeFittingPressureDropUIDataToPublic(pProxyObj, ref pPublicObj);
	}

	/// <summary>
	/// Same null-or-getProxy rule as the pressure-drop conversion, applied to plug-in manager UI
	/// data.
	/// </summary>
	internal static void ToProxyPlugInManagerUIData(Autodesk.Revit.UI.PlugInManagerUIData pPublicObj, ref Autodesk.Revit.Proxy.UI.PlugInManagerUIDataProxy pProxyObj)
	{
		if (pPublicObj == null)
		{
			pProxyObj = null;
		}
		else
		{
			pProxyObj = pPublicObj.getProxy();
		}
	}


	/// <summary>
	/// Forwards unchanged to PlugInManagerUIDataToPublic; this wrapper adds no null check of its
	/// own.
	/// </summary>
	internal static void ToPublicPlugInManagerUIData(Autodesk.Revit.Proxy.UI.PlugInManagerUIDataProxy pProxyObj, ref Autodesk.Revit.UI.PlugInManagerUIData pPublicObj)
	{
		PlugInManagerUIDataToPublic(pProxyObj, ref pPublicObj);
	}

	/// <summary>
	/// Revisions-on-sheet service data follows the same rule: null in, null out, otherwise the
	/// object's getProxy result.
	/// </summary>
	internal static void ToProxyRevisionsOnSheetUIServiceData(Autodesk.Revit.UI.RevisionsOnSheetUIServiceData pPublicObj, ref Autodesk.Revit.Proxy.UI.RevisionsOnSheetUIServiceDataProxy pProxyObj)
	{
		if (pPublicObj == null)
		{
			pProxyObj = null;
		}
		else
		{
			pProxyObj = pPublicObj.getProxy();
		}
	}


	/// <summary>
	/// The public object is produced by RevisionsOnSheetUIServiceDataToPublic, which writes
	/// straight into the caller's ref variable.
	/// </summary>
	internal static void ToPublicRevisionsOnSheetUIServiceData(Autodesk.Revit.Proxy.UI.RevisionsOnSheetUIServiceDataProxy pProxyObj, ref Autodesk.Revit.UI.RevisionsOnSheetUIServiceData pPublicObj)
	{
		RevisionsOnSheetUIServiceDataToPublic(pProxyObj, ref pPublicObj);
	}

	/// <summary>
	/// Site linker UI data goes to its proxy by the shared null-or-getProxy rule.
	/// </summary>
	internal static void ToProxySiteLinkerUIData(Autodesk.Revit.UI.SiteLinkerUIData pPublicObj, ref Autodesk.Revit.Proxy.UI.SiteLinkerUIDataProxy pProxyObj)
	{
		if (pPublicObj == null)
		{
			pProxyObj = null;
		}
		else
		{
			pProxyObj = pPublicObj.getProxy();
		}
	}


	/// <summary>
	/// Delegates to SiteLinkerUIDataToPublic with the same ref parameter.
	/// </summary>
	internal static void ToPublicSiteLinkerUIData(Autodesk.Revit.Proxy.UI.SiteLinkerUIDataProxy pProxyObj, ref Autodesk.Revit.UI.SiteLinkerUIData pPublicObj)
	{
		SiteLinkerUIDataToPublic(pProxyObj, ref pPublicObj);
	}

	/// <summary>
	/// Snapping service data is converted through getProxy, and a null input yields a null proxy.
	/// </summary>
	internal static void ToProxySnappingServiceData(Autodesk.Revit.UI.SnappingServiceData pPublicObj, ref Autodesk.Revit.Proxy.UI.SnappingServiceDataProxy pProxyObj)
	{
		if (pPublicObj == null)
		{
			pProxyObj = null;
		}
		else
		{
			pProxyObj = pPublicObj.getProxy();
		}
	}


	/// <summary>
	/// Forwards to SnappingServiceDataToPublic; this method only keeps the ToPublic naming used by
	/// callers.
	/// </summary>
	internal static void ToPublicSnappingServiceData(Autodesk.Revit.Proxy.UI.SnappingServiceDataProxy pProxyObj, ref Autodesk.Revit.UI.SnappingServiceData pPublicObj)
	{
		SnappingServiceDataToPublic(pProxyObj, ref pPublicObj);
	}

	/// <summary>
	/// Temporary graphics command data: null gives null, and any other object gives its getProxy
	/// result.
	/// </summary>
	internal static void ToProxyTemporaryGraphicsCommandData(Autodesk.Revit.UI.TemporaryGraphicsCommandData pPublicObj, ref Autodesk.Revit.Proxy.UI.TemporaryGraphicsCommandDataProxy pProxyObj)
	{
		if (pPublicObj == null)
		{
			pProxyObj = null;
		}
		else
		{
			pProxyObj = pPublicObj.getProxy();
		}
	}


	/// <summary>
	/// Delegates to TemporaryGraphicsCommandDataToPublic.
	/// </summary>
	internal static void ToPublicTemporaryGraphicsCommandData(Autodesk.Revit.Proxy.UI.TemporaryGraphicsCommandDataProxy pProxyObj, ref Autodesk.Revit.UI.TemporaryGraphicsCommandData pPublicObj)
	{
		TemporaryGraphicsCommandDataToPublic(pProxyObj, ref pPublicObj);
	}

	/// <summary>
	/// View sheet set UI data follows the same null-or-getProxy rule as the other UI data types
	/// above.
	/// </summary>
	internal static void ToProxyViewSheetSetUIData(Autodesk.Revit.UI.ViewSheetSetUIData pPublicObj, ref Autodesk.Revit.Proxy.UI.ViewSheetSetUIDataProxy pProxyObj)
	{
		if (pPublicObj == null)
		{
			pProxyObj = null;
		}
		else
		{
			pProxyObj = pPublicObj.getProxy();
		}
	}


	/// <summary>
	/// Delegates to ViewSheetSetUIDataToPublic, passing the ref target through.
	/// </summary>
	internal static void ToPublicViewSheetSetUIData(Autodesk.Revit.Proxy.UI.ViewSheetSetUIDataProxy pProxyObj, ref Autodesk.Revit.UI.ViewSheetSetUIData pPublicObj)
	{
		ViewSheetSetUIDataToPublic(pProxyObj, ref pPublicObj);
	}

	/// <summary>
	/// From here on most object conversions test with `is null`, which does not depend on any
	/// operator the Application type may define.
	/// </summary>
	internal static void ToProxyApplication(Autodesk.Revit.ApplicationServices.Application pPublicObj, ref Autodesk.Revit.Proxy.ApplicationServices.ApplicationProxy pProxyObj)
	{
		if (pPublicObj is null)
		{
			pProxyObj = null;
		}
		else
		{
			pProxyObj = pPublicObj.getProxy();
		}
	}


	/// <summary>
	/// The application proxy is turned into a public Application by ApplicationToPublic.
	/// </summary>
	internal static void ToPublicApplication(Autodesk.Revit.Proxy.ApplicationServices.ApplicationProxy pProxyObj, ref Autodesk.Revit.ApplicationServices.Application pPublicObj)
	{
		ApplicationToPublic(pProxyObj, ref pPublicObj);
	}

	/// <summary>
	/// An ElementId collection goes to a collection of ElementId proxies through
	/// ElementIdCollectionToProxy; null and empty input are handled by that helper.
	/// </summary>
	internal static void ToProxyElementIdCollection(System.Collections.Generic.ICollection<Autodesk.Revit.DB.ElementId> pPublicObj, ref System.Collections.Generic.ICollection<Autodesk.Revit.Proxy.DB.ElementIdProxy> pProxyObj)
	{
		// The tag is created with its default value and no field is set here; only its type
		// matters, choosing the ICollection overload of the helper.
		_api_publictype_tag_icollection b = default;
		ElementIdCollectionToProxy(pPublicObj, ref pProxyObj, b);
	}

	/// <summary>
	/// Reference lists go the other way through ReferenceListFromProxy, with an IList tag picking
	/// that overload.
	/// </summary>
	internal static void ToPublicReferenceList(System.Collections.Generic.IList<Autodesk.Revit.Proxy.DB.ReferenceProxy> pProxyObj, ref System.Collections.Generic.IList<Autodesk.Revit.DB.Reference> pPublicObj)
	{
		_api_publictype_tag_ilist b = default;
		ReferenceListFromProxy(pProxyObj, ref pPublicObj, b);
	}

	/// <summary>
	/// Mirror of ToPublicReferenceList: public references become reference proxies through
	/// ReferenceListToProxy.
	/// </summary>
	internal static void ToProxyReferenceList(System.Collections.Generic.IList<Autodesk.Revit.DB.Reference> pPublicObj, ref System.Collections.Generic.IList<Autodesk.Revit.Proxy.DB.ReferenceProxy> pProxyObj)
	{
		_api_publictype_tag_ilist b = default;
		ReferenceListToProxy(pPublicObj, ref pProxyObj, b);
	}

	/// <summary>
	/// Updater ids come back to the public side through UpdaterIdToPublic.
	/// </summary>
	internal static void ToPublicUpdaterId(Autodesk.Revit.Proxy.DB.UpdaterIdProxy pProxyObj, ref Autodesk.Revit.DB.UpdaterId pPublicObj)
	{
		UpdaterIdToPublic(pProxyObj, ref pPublicObj);
	}

	/// <summary>
	/// An updater id is converted to its proxy through getProxy, and a null id gives a null proxy.
	/// </summary>
	internal static void ToProxyUpdaterId(Autodesk.Revit.DB.UpdaterId pPublicObj, ref Autodesk.Revit.Proxy.DB.UpdaterIdProxy pProxyObj)
	{
		if (pPublicObj is null)
		{
			pProxyObj = null;
		}
		else
		{
			pProxyObj = pPublicObj.getProxy();
		}
	}

	/// <summary>
	/// Button UI providers are interfaces, so both directions go to dedicated converters instead of
	/// getProxy; the proxy side is typed as IParamDefExternalButtonUIProviderBase.
	/// </summary>
	internal static void ToProxyParamDefExternalButtonUIProvider(Autodesk.Revit.UI.IParamDefExternalButtonUIProvider pPublicObj, ref Autodesk.Revit.Proxy.UI.IParamDefExternalButtonUIProviderBase pProxyObj)
	{
		ConvertParamDefExternalButtonToProxy(pPublicObj, ref pProxyObj);
	}

	/// <summary>
	/// Delegates to ConvertParamDefExternalButtonToPublic, which sets the public provider through
	/// the ref parameter.
	/// </summary>
	internal static void ToPublicParamDefExternalButtonUIProvider(Autodesk.Revit.Proxy.UI.IParamDefExternalButtonUIProviderBase pProxyObj, ref Autodesk.Revit.UI.IParamDefExternalButtonUIProvider pPublicObj)
	{
		ConvertParamDefExternalButtonToPublic(pProxyObj, ref pPublicObj);
	}

	/// <summary>
	/// Pipe fitting and accessory data is only converted toward the public side in this file, by
	/// PipeFittingAndAccessoryDataToPublic.
	/// </summary>
	internal static void ToPublicPipeFittingAndAccessoryData(Autodesk.Revit.Proxy.DB.Plumbing.PipeFittingAndAccessoryDataProxy pProxyObj, ref Autodesk.Revit.DB.Plumbing.PipeFittingAndAccessoryData pPublicObj)
	{
		PipeFittingAndAccessoryDataToPublic(pProxyObj, ref pPublicObj);
	}

	/// <summary>
	/// Each pressure-drop item proxy in the list is turned into its public item by
	/// PipeFittingPressureDropItemListFromProxy, chosen by the IList tag.
	/// </summary>
	internal static void ToPublicPipeFittingPressureDropItemList(System.Collections.Generic.IList<Autodesk.Revit.Proxy.UI.Plumbing.PipeFittingAndAccessoryPressureDropUIDataItemProxy> pProxyObj, ref System.Collections.Generic.IList<Autodesk.Revit.UI.Plumbing.PipeFittingAndAccessoryPressureDropUIDataItem> pPublicObj)
	{
		_api_publictype_tag_ilist b = default;
		PipeFittingPressureDropItemListFromProxy(pProxyObj, ref pPublicObj, b);
	}

	/// <summary>
	/// Point cloud types are narrowed from getProxy's result with a cast to PointCloudTypeProxy.
	/// </summary>
	internal static void ToProxyPointCloudType(Autodesk.Revit.DB.PointCloudType pPublicObj, ref Autodesk.Revit.Proxy.DB.PointCloudTypeProxy pProxyObj)
	{
		if (pPublicObj is null)
		{
			pProxyObj = null;
		}
		else
		{
			// Casting to object first lets `as` compile whatever getProxy's static return type is;
			// if the runtime object is not a PointCloudTypeProxy, the result is null instead of an
			// exception, which a caller cannot tell apart from a null input.
			pProxyObj = ((object)pPublicObj.getProxy()) as Autodesk.Revit.Proxy.DB.PointCloudTypeProxy;
		}
	}

	/// <summary>
	/// Same narrowing as ToProxyPointCloudType, with PointCloudInstanceProxy as the target.
	/// </summary>
	internal static void ToProxyPointCloudInstance(Autodesk.Revit.DB.PointCloudInstance pPublicObj, ref Autodesk.Revit.Proxy.DB.PointCloudInstanceProxy pProxyObj)
	{
		if (pPublicObj is null)
		{
			pProxyObj = null;
		}
		else
		{
			// A proxy of some other runtime type ends up as null here rather than throwing.
			pProxyObj = ((object)pPublicObj.getProxy()) as Autodesk.Revit.Proxy.DB.PointCloudInstanceProxy;
		}
	}

	/// <summary>
	/// Point proxies are turned into public XYZ values by XYZListFromProxy.
	/// </summary>
	internal static void ToPublicXyzList(System.Collections.Generic.IList<Autodesk.Revit.Proxy.DB.XYZProxy> pProxyObj, ref System.Collections.Generic.IList<Autodesk.Revit.DB.XYZ> pPublicObj)
	{
		_api_publictype_tag_ilist b = default;
		XYZListFromProxy(pProxyObj, ref pPublicObj, b);
	}

	/// <summary>
	/// Proxy and public sides share the IList&lt;string&gt; type, yet the work still goes through
	/// StringListCopyToPublic instead of assigning the reference.
	/// </summary>
	internal static void ToPublicStringList(System.Collections.Generic.IList<string> pProxyObj, ref System.Collections.Generic.IList<string> pPublicObj)
	{
		_api_publictype_tag_ilist b = default;
		StringListCopyToPublic(pProxyObj, ref pPublicObj, b);
	}

	/// <summary>
	/// Project browser item info proxies become public item info objects through
	/// ProjectBrowserItemInfoListFromProxy.
	/// </summary>
	internal static void ToPublicProjectBrowserItemInfoList(System.Collections.Generic.IList<Autodesk.Revit.Proxy.UI.ProjectBrowserItemInfoProxy> pProxyObj, ref System.Collections.Generic.IList<Autodesk.Revit.UI.ProjectBrowserItemInfo> pPublicObj)
	{
		_api_publictype_tag_ilist b = default;
		ProjectBrowserItemInfoListFromProxy(pProxyObj, ref pPublicObj, b);
	}

	/// <summary>
	/// Integer lists have the same element type on both sides and go through IntListCopyToPublic.
	/// </summary>
	internal static void ToPublicIntList(System.Collections.Generic.IList<int> pProxyObj, ref System.Collections.Generic.IList<int> pPublicObj)
	{
		_api_publictype_tag_ilist b = default;
		IntListCopyToPublic(pProxyObj, ref pPublicObj, b);
	}

	/// <summary>
	/// The reverse integer list conversion, handled by IntListCopyToProxy.
	/// </summary>
	internal static void ToProxyIntList(System.Collections.Generic.IList<int> pPublicObj, ref System.Collections.Generic.IList<int> pProxyObj)
	{
		_api_publictype_tag_ilist b = default;
		IntListCopyToProxy(pPublicObj, ref pProxyObj, b);
	}

	/// <summary>
	/// Delegates to ProjectBrowserOptionsToPublic.
	/// </summary>
	internal static void ToPublicProjectBrowserOptions(Autodesk.Revit.Proxy.UI.ProjectBrowserOptionsProxy pProxyObj, ref Autodesk.Revit.UI.ProjectBrowserOptions pPublicObj)
	{
		ProjectBrowserOptionsToPublic(pProxyObj, ref pPublicObj);
	}

	/// <summary>
	/// Family instance placement options use the `== null` form of the shared null-or-getProxy
	/// rule.
	/// </summary>
	internal static void ToProxyPromptForFamilyInstancePlacementOptions(Autodesk.Revit.UI.PromptForFamilyInstancePlacementOptions pPublicObj, ref Autodesk.Revit.Proxy.UI.PromptForFamilyInstancePlacementOptionsProxy pProxyObj)
	{
		if (pPublicObj == null)
		{
			pProxyObj = null;
		}
		else
		{
			pProxyObj = pPublicObj.getProxy();
		}
	}

	/// <summary>
	/// A plain explicit cast with no null test and no lookup; whatever the conversion between the
	/// two types yields becomes the result.
	/// </summary>
	internal static void ToPublicSketchGalleryOptions(Autodesk.Revit.Proxy.UI.SketchGalleryOptionsProxy pProxyObj, ref Autodesk.Revit.UI.SketchGalleryOptions pPublicObj)
	{
		pPublicObj = (Autodesk.Revit.UI.SketchGalleryOptions)pProxyObj;
	}

	/// <summary>
	/// Mirror of ToPublicSketchGalleryOptions, casting the public value to the proxy type.
	/// </summary>
	internal static void ToProxySketchGalleryOptions(Autodesk.Revit.UI.SketchGalleryOptions pPublicObj, ref Autodesk.Revit.Proxy.UI.SketchGalleryOptionsProxy pProxyObj)
	{
		pProxyObj = (Autodesk.Revit.Proxy.UI.SketchGalleryOptionsProxy)pPublicObj;
	}

	/// <summary>
	/// Converts by explicit cast alone; no table maps one set of values to the other.
	/// </summary>
	internal static void ToPublicFaceBasedPlacementType(Autodesk.Revit.Proxy.UI.FaceBasedPlacementTypeProxy pProxyObj, ref Autodesk.Revit.UI.FaceBasedPlacementType pPublicObj)
	{
		pPublicObj = (Autodesk.Revit.UI.FaceBasedPlacementType)pProxyObj;
	}

	/// <summary>
	/// Reverse cast of ToPublicFaceBasedPlacementType.
	/// </summary>
	internal static void ToProxyFaceBasedPlacementType(Autodesk.Revit.UI.FaceBasedPlacementType pPublicObj, ref Autodesk.Revit.Proxy.UI.FaceBasedPlacementTypeProxy pProxyObj)
	{
		pProxyObj = (Autodesk.Revit.Proxy.UI.FaceBasedPlacementTypeProxy)pPublicObj;
	}

	/// <summary>
	/// Revit file info proxies become public RevitFileInfo objects through
	/// RevitFileInfoListFromProxy.
	/// </summary>
	internal static void ToPublicRevitFileInfoList(System.Collections.Generic.IList<Autodesk.Revit.Proxy.UI.RevitFileInfoProxy> pProxyObj, ref System.Collections.Generic.IList<Autodesk.Revit.UI.RevitFileInfo> pPublicObj)
	{
		_api_publictype_tag_ilist b = default;
		RevitFileInfoListFromProxy(pProxyObj, ref pPublicObj, b);
	}

	/// <summary>
	/// Unsigned values are copied unchanged: 4294967295 stays 4294967295, with no sign conversion
	/// or range check.
	/// </summary>
	internal static void ToProxyUInt(uint pPublicObj, ref uint pProxyObj)
	{
		pProxyObj = pPublicObj;
	}

	/// <summary>
	/// Same plain copy in the proxy-to-public direction.
	/// </summary>
	internal static void ToPublicUInt(uint pProxyObj, ref uint pPublicObj)
	{
		pPublicObj = pProxyObj;
	}

	/// <summary>
	/// Link load results keyed by string are converted by LinkLoadResultDictionaryToProxy, selected
	/// by the IDictionary tag.
	/// </summary>
	internal static void ToProxyLinkLoadResultDictionary(System.Collections.Generic.IDictionary<string, Autodesk.Revit.DB.LinkLoadResult> pPublicObj, ref System.Collections.Generic.IDictionary<string, Autodesk.Revit.Proxy.DB.LinkLoadResultProxy> pProxyObj)
	{
		_api_publictype_tag_idictionary b = default;
		LinkLoadResultDictionaryToProxy(pPublicObj, ref pProxyObj, b);
	}

	/// <summary>
	/// Delegates to SelectionUIOptionsToPublic.
	/// </summary>
	internal static void ToPublicSelectionUIOptions(Autodesk.Revit.Proxy.UI.SelectionUIOptionsProxy pProxyObj, ref Autodesk.Revit.UI.SelectionUIOptions pPublicObj)
	{
		SelectionUIOptionsToPublic(pProxyObj, ref pPublicObj);
	}

	/// <summary>
	/// Any element goes to ElementProxy through getProxy without narrowing; derived element types
	/// such as FamilySymbol and ElementType have their own `as`-narrowed conversions further down.
	/// </summary>
	internal static void ToProxyElement(Autodesk.Revit.DB.Element pPublicObj, ref Autodesk.Revit.Proxy.DB.ElementProxy pProxyObj)
	{
		if (pPublicObj is null)
		{
			pProxyObj = null;
		}
		else
		{
			pProxyObj = pPublicObj.getProxy();
		}
	}

	/// <summary>
	/// Snapping servers convert by explicit cast only, with no null test or helper.
	/// </summary>
	internal static void ToPublicSnappingServers(Autodesk.Revit.Proxy.UI.SnappingServersProxy pProxyObj, ref Autodesk.Revit.UI.SnappingServers pPublicObj)
	{
		pPublicObj = (Autodesk.Revit.UI.SnappingServers)pProxyObj;
	}

	/// <summary>
	/// Point proxies become public XYZ values through XYZProxyToPublic.
	/// </summary>
	internal static void ToPublicXyz(Autodesk.Revit.Proxy.DB.XYZProxy pProxyObj, ref Autodesk.Revit.DB.XYZ pPublicObj)
	{
		XYZProxyToPublic(pProxyObj, ref pPublicObj);
	}

	/// <summary>
	/// Counterpart of ToProxyDouble further down; both directions are plain assignments.
	/// </summary>
	internal static void ToPublicDouble(double pProxyObj, ref double pPublicObj)
	{
		// NaN and infinities pass through as they are.
		pPublicObj = pProxyObj;
	}

	/// <summary>
	/// Delegates to OutlineToPublic.
	/// </summary>
	internal static void ToPublicOutline(Autodesk.Revit.Proxy.DB.OutlineProxy pProxyObj, ref Autodesk.Revit.DB.Outline pPublicObj)
	{
		OutlineToPublic(pProxyObj, ref pPublicObj);
	}

	/// <summary>
	/// Public XYZ lists go to proxy lists through XYZListToProxy, the inverse of ToPublicXyzList.
	/// </summary>
	internal static void ToProxyXyzList(System.Collections.Generic.IList<Autodesk.Revit.DB.XYZ> pPublicObj, ref System.Collections.Generic.IList<Autodesk.Revit.Proxy.DB.XYZProxy> pProxyObj)
	{
		_api_publictype_tag_ilist b = default;
		XYZListToProxy(pPublicObj, ref pProxyObj, b);
	}

	/// <summary>
	/// A single XYZ goes to its proxy through getProxy, and a null point gives a null proxy.
	/// </summary>
	internal static void ToProxyXyz(Autodesk.Revit.DB.XYZ pPublicObj, ref Autodesk.Revit.Proxy.DB.XYZProxy pProxyObj)
	{
		if (pPublicObj is null)
		{
			pProxyObj = null;
		}
		else
		{
			pProxyObj = pPublicObj.getProxy();
		}
	}

	/// <summary>
	/// Delegates to PlaneToPublic.
	/// </summary>
	internal static void ToPublicPlane(Autodesk.Revit.Proxy.DB.PlaneProxy pProxyObj, ref Autodesk.Revit.DB.Plane pPublicObj)
	{
		PlaneToPublic(pProxyObj, ref pPublicObj);
	}

	/// <summary>
	/// Table views are narrowed to TableViewProxy after getProxy.
	/// </summary>
	internal static void ToProxyTableView(Autodesk.Revit.DB.TableView pPublicObj, ref Autodesk.Revit.Proxy.DB.TableViewProxy pProxyObj)
	{
		if (pPublicObj is null)
		{
			pProxyObj = null;
		}
		else
		{
			// If getProxy's object is not a TableViewProxy, the `as` yields null instead of
			// throwing.
			pProxyObj = ((object)pPublicObj.getProxy()) as Autodesk.Revit.Proxy.DB.TableViewProxy;
		}
	}

	/// <summary>
	/// Section types are converted by explicit cast only.
	/// </summary>
	internal static void ToProxySectionType(Autodesk.Revit.DB.SectionType pPublicObj, ref Autodesk.Revit.Proxy.DB.SectionTypeProxy pProxyObj)
	{
		pProxyObj = (Autodesk.Revit.Proxy.DB.SectionTypeProxy)pPublicObj;
	}

	/// <summary>
	/// Delegates to TextEditorOptionsToPublic.
	/// </summary>
	internal static void ToPublicTextEditorOptions(Autodesk.Revit.Proxy.UI.TextEditorOptionsProxy pProxyObj, ref Autodesk.Revit.UI.TextEditorOptions pPublicObj)
	{
		TextEditorOptionsToPublic(pProxyObj, ref pPublicObj);
	}

	/// <summary>
	/// Theme types are converted by explicit cast, and no check is made that the value is one the
	/// public type names.
	/// </summary>
	internal static void ToPublicThemeType(Autodesk.Revit.Proxy.UI.ThemeTypeProxy pProxyObj, ref Autodesk.Revit.UI.ThemeType pPublicObj)
	{
		pPublicObj = (Autodesk.Revit.UI.ThemeType)pProxyObj;
	}

	/// <summary>
	/// Guid-to-string dictionaries have the same type on both sides and still go through
	/// GuidStringDictionaryCopyToPublic.
	/// </summary>
	internal static void ToPublicGuidStringDictionary(System.Collections.Generic.IDictionary<System.Guid, string> pProxyObj, ref System.Collections.Generic.IDictionary<System.Guid, string> pPublicObj)
	{
		_api_publictype_tag_idictionary b = default;
		GuidStringDictionaryCopyToPublic(pProxyObj, ref pPublicObj, b);
	}

	/// <summary>
	/// The inverse of ToPublicGuidStringDictionary, through GuidStringDictionaryCopyToProxy.
	/// </summary>
	internal static void ToProxyGuidStringDictionary(System.Collections.Generic.IDictionary<System.Guid, string> pPublicObj, ref System.Collections.Generic.IDictionary<System.Guid, string> pProxyObj)
	{
		_api_publictype_tag_idictionary b = default;
		GuidStringDictionaryCopyToProxy(pPublicObj, ref pProxyObj, b);
	}

	/// <summary>
	/// Delegates to UIDocumentToPublic.
	/// </summary>
	internal static void ToPublicUIDocument(Autodesk.Revit.Proxy.UI.UIDocumentProxy pProxyObj, ref Autodesk.Revit.UI.UIDocument pPublicObj)
	{
		UIDocumentToPublic(pProxyObj, ref pPublicObj);
	}

	/// <summary>
	/// Model paths go to their proxy through getProxy, and a null path gives a null proxy.
	/// </summary>
	internal static void ToProxyModelPath(Autodesk.Revit.DB.ModelPath pPublicObj, ref Autodesk.Revit.Proxy.DB.ModelPathProxy pProxyObj)
	{
		if (pPublicObj is null)
		{
			pProxyObj = null;
		}
		else
		{
			pProxyObj = pPublicObj.getProxy();
		}
	}

	/// <summary>
	/// Open options follow the same null-or-getProxy rule as model paths.
	/// </summary>
	internal static void ToProxyOpenOptions(Autodesk.Revit.DB.OpenOptions pPublicObj, ref Autodesk.Revit.Proxy.DB.OpenOptionsProxy pProxyObj)
	{
		if (pPublicObj is null)
		{
			pProxyObj = null;
		}
		else
		{
			pProxyObj = pPublicObj.getProxy();
		}
	}

	/// <summary>
	/// Only renames the call: the work is done by ToProxyOpenFromCloudCallback, which takes the
	/// same argument and ref target.
	/// </summary>
	internal static void ToProxyOpenFromCloudCallback2(Autodesk.Revit.DB.IOpenFromCloudCallback pPublicObj, ref Autodesk.Revit.Proxy.DB.IOpenFromCloudCallbackBase pProxyObj)
	{
		ToProxyOpenFromCloudCallback(pPublicObj, ref pProxyObj);
	}

	/// <summary>
	/// String lists go to the proxy side through StringListCopyToProxy, the inverse of
	/// ToPublicStringList.
	/// </summary>
	internal static void ToProxyStringList(System.Collections.Generic.IList<string> pPublicObj, ref System.Collections.Generic.IList<string> pProxyObj)
	{
		_api_publictype_tag_ilist b = default;
		StringListCopyToProxy(pPublicObj, ref pProxyObj, b);
	}

	/// <summary>
	/// Event argument proxies, from here through the macro update arguments, are each passed to
	/// their own ...ToPublic helper with the caller's ref target.
	/// </summary>
	internal static void ToPublicViewActivatingEventArgs(Autodesk.Revit.Proxy.UI.Events.ViewActivatingEventArgsProxy pProxyObj, ref Autodesk.Revit.UI.Events.ViewActivatingEventArgs pPublicObj)
	{
		ViewActivatingEventArgsToPublic(pProxyObj, ref pPublicObj);
	}

	/// <summary>
	/// Converts a proxy of unknown static type by asking PublicAPIRuntimeMap for a creator that
	/// matches the object.
	/// </summary>
	internal static void ToPublicObject(object pProxyObj, ref object pPublicObj)
	{
		// A null proxy gives a null public object without consulting the map.
		if (pProxyObj == null)
		{
			pPublicObj = null;
		}
		else
		{
			// The creator lookup is keyed on the proxy object itself, so the runtime type decides
			// which public wrapper is built.
			PublicAPIRuntimeMap.PublicAPICreator _api_local_tag_fct_ = PublicAPIRuntimeMap.getPublicAPICreator(pProxyObj);
			// When no creator is found, pPublicObj is not assigned, so the caller keeps whatever
			// value it passed in; for example, a variable holding null stays null.
			if (_api_local_tag_fct_ != null)
			{
				// The creator builds the public object from the proxy, and its result is stored in
				// the ref target unchanged.
				pPublicObj = _api_local_tag_fct_(pProxyObj);
			}
		}
	}

	/// <summary>
	/// Delegates to ViewActivatedEventArgsToPublic.
	/// </summary>
	internal static void ToPublicViewActivatedEventArgs(Autodesk.Revit.Proxy.UI.Events.ViewActivatedEventArgsProxy pProxyObj, ref Autodesk.Revit.UI.Events.ViewActivatedEventArgs pPublicObj)
	{
		ViewActivatedEventArgsToPublic(pProxyObj, ref pPublicObj);
	}

	/// <summary>
	/// Delegates to DialogBoxShowingEventArgsToPublic.
	/// </summary>
	internal static void ToPublicDialogBoxShowingEventArgs(Autodesk.Revit.Proxy.UI.Events.DialogBoxShowingEventArgsProxy pProxyObj, ref Autodesk.Revit.UI.Events.DialogBoxShowingEventArgs pPublicObj)
	{
		DialogBoxShowingEventArgsToPublic(pProxyObj, ref pPublicObj);
	}

	internal static void ToPublicFormulaEditingEventArgs(Autodesk.Revit.Proxy.UI.Events.FormulaEditingEventArgsProxy pProxyObj, ref Autodesk.Revit.UI.Events.FormulaEditingEventArgs pPublicObj)
	{
		FormulaEditingEventArgsToPublic(pProxyObj, ref pPublicObj);
	}

	/// <summary>
	/// Idling event arguments are produced by IdlingEventArgsToPublic.
	/// </summary>
	internal static void ToPublicIdlingEventArgs(Autodesk.Revit.Proxy.UI.Events.IdlingEventArgsProxy pProxyObj, ref Autodesk.Revit.UI.Events.IdlingEventArgs pPublicObj)
	{
		IdlingEventArgsToPublic(pProxyObj, ref pPublicObj);
	}

	/// <summary>
	/// Delegates to ApplicationClosingEventArgsToPublic.
	/// </summary>
	internal static void ToPublicApplicationClosingEventArgs(Autodesk.Revit.Proxy.UI.Events.ApplicationClosingEventArgsProxy pProxyObj, ref Autodesk.Revit.UI.Events.ApplicationClosingEventArgs pPublicObj)
	{
		ApplicationClosingEventArgsToPublic(pProxyObj, ref pPublicObj);
	}

	internal static void ToPublicDisplayingOptionsDialogEventArgs(Autodesk.Revit.Proxy.UI.Events.DisplayingOptionsDialogEventArgsProxy pProxyObj, ref Autodesk.Revit.UI.Events.DisplayingOptionsDialogEventArgs pPublicObj)
	{
		DisplayingOptionsDialogEventArgsToPublic(pProxyObj, ref pPublicObj);
	}

	/// <summary>
	/// Dockable frame visibility arguments are produced by
	/// DockableFrameVisibilityChangedEventArgsToPublic; the focus change arguments below use their
	/// own helper.
	/// </summary>
	internal static void ToPublicDockableFrameVisibilityChangedEventArgs(Autodesk.Revit.Proxy.UI.Events.DockableFrameVisibilityChangedEventArgsProxy pProxyObj, ref Autodesk.Revit.UI.Events.DockableFrameVisibilityChangedEventArgs pPublicObj)
	{
		DockableFrameVisibilityChangedEventArgsToPublic(pProxyObj, ref pPublicObj);
	}

	internal static void ToPublicDockableFrameFocusChangedEventArgs(Autodesk.Revit.Proxy.UI.Events.DockableFrameFocusChangedEventArgsProxy pProxyObj, ref Autodesk.Revit.UI.Events.DockableFrameFocusChangedEventArgs pPublicObj)
	{
		DockableFrameFocusChangedEventArgsToPublic(pProxyObj, ref pPublicObj);
	}

	internal static void ToPublicFabricationPartBrowserChangedEventArgs(Autodesk.Revit.Proxy.UI.Events.FabricationPartBrowserChangedEventArgsProxy pProxyObj, ref Autodesk.Revit.UI.Events.FabricationPartBrowserChangedEventArgs pPublicObj)
	{
		FabricationPartBrowserChangedEventArgsToPublic(pProxyObj, ref pPublicObj);
	}

	internal static void ToPublicExternalDataManagerChangedEventArgs(Autodesk.Revit.Proxy.UI.Events.ExternalDataManagerChangedEventArgsProxy pProxyObj, ref Autodesk.Revit.UI.Events.ExternalDataManagerChangedEventArgs pPublicObj)
	{
		ExternalDataManagerChangedEventArgsToPublic(pProxyObj, ref pPublicObj);
	}

	internal static void ToPublicTransferringProjectStandardsEventArgs(Autodesk.Revit.Proxy.UI.Events.TransferringProjectStandardsEventArgsProxy pProxyObj, ref Autodesk.Revit.UI.Events.TransferringProjectStandardsEventArgs pPublicObj)
	{
		TransferringProjectStandardsEventArgsToPublic(pProxyObj, ref pPublicObj);
	}

	internal static void ToPublicTransferredProjectStandardsEventArgs(Autodesk.Revit.Proxy.UI.Events.TransferredProjectStandardsEventArgsProxy pProxyObj, ref Autodesk.Revit.UI.Events.TransferredProjectStandardsEventArgs pPublicObj)
	{
		TransferredProjectStandardsEventArgsToPublic(pProxyObj, ref pPublicObj);
	}

	/// <summary>
	/// Delegates to SelectionChangedEventArgsToPublic.
	/// </summary>
	internal static void ToPublicSelectionChangedEventArgs(Autodesk.Revit.Proxy.UI.Events.SelectionChangedEventArgsProxy pProxyObj, ref Autodesk.Revit.UI.Events.SelectionChangedEventArgs pPublicObj)
	{
		SelectionChangedEventArgsToPublic(pProxyObj, ref pPublicObj);
	}

	internal static void ToPublicThemeChangedEventArgs(Autodesk.Revit.Proxy.UI.Events.ThemeChangedEventArgsProxy pProxyObj, ref Autodesk.Revit.UI.Events.ThemeChangedEventArgs pPublicObj)
	{
		ThemeChangedEventArgsToPublic(pProxyObj, ref pPublicObj);
	}

	internal static void ToPublicUserInterfaceOptionsChangedEventArgs(Autodesk.Revit.Proxy.UI.Events.UserInterfaceOptionsChangedEventArgsProxy pProxyObj, ref Autodesk.Revit.UI.Events.UserInterfaceOptionsChangedEventArgs pPublicObj)
	{
		UserInterfaceOptionsChangedEventArgsToPublic(pProxyObj, ref pPublicObj);
	}

	internal static void ToPublicRecentPinStatusChangedEventArgs(Autodesk.Revit.Proxy.UI.Events.RecentPinStatusChangedEventArgsProxy pProxyObj, ref Autodesk.Revit.UI.Events.RecentPinStatusChangedEventArgs pPublicObj)
	{
		RecentPinStatusChangedEventArgsToPublic(pProxyObj, ref pPublicObj);
	}

	internal static void ToPublicProjectVisibilityOptionsChangedEventArgs(Autodesk.Revit.Proxy.UI.Events.ProjectVisibilityOptionsChangedEventArgsProxy pProxyObj, ref Autodesk.Revit.UI.Events.ProjectVisibilityOptionsChangedEventArgs pPublicObj)
	{
		ProjectVisibilityOptionsChangedEventArgsToPublic(pProxyObj, ref pPublicObj);
	}

	/// <summary>
	/// Last of the event argument conversions, forwarded to MacroUpdatedEventArgsToPublic.
	/// </summary>
	internal static void ToPublicMacroUpdatedEventArgs(Autodesk.Revit.Proxy.UI.Events.MacroUpdatedEventArgsProxy pProxyObj, ref Autodesk.Revit.UI.Events.MacroUpdatedEventArgs pPublicObj)
	{
		MacroUpdatedEventArgsToPublic(pProxyObj, ref pPublicObj);
	}

	/// <summary>
	/// Family symbols are narrowed from getProxy's result to FamilySymbolProxy.
	/// </summary>
	internal static void ToProxyFamilySymbol(Autodesk.Revit.DB.FamilySymbol pPublicObj, ref Autodesk.Revit.Proxy.DB.FamilySymbolProxy pProxyObj)
	{
		if (pPublicObj is null)
		{
			pProxyObj = null;
		}
		else
		{
			// A getProxy result of another runtime type gives null here, the same as a null input.
			pProxyObj = ((object)pPublicObj.getProxy()) as Autodesk.Revit.Proxy.DB.FamilySymbolProxy;
		}
	}

	/// <summary>
	/// Each sketch gallery options proxy in the list is converted by
	/// ConvertProxyListToSketchGalleryOptions; the single-value cast above is not called here.
	/// </summary>
	internal static void ToPublicSketchGalleryOptionsList(System.Collections.Generic.IList<Autodesk.Revit.Proxy.UI.SketchGalleryOptionsProxy> pProxyObj, ref System.Collections.Generic.IList<Autodesk.Revit.UI.SketchGalleryOptions> pPublicObj)
	{
		_api_publictype_tag_ilist b = default;
		ConvertProxyListToSketchGalleryOptions(pProxyObj, ref pPublicObj, b);
	}

	/// <summary>
	/// Element types are narrowed from getProxy's result to ElementTypeProxy with `as`.
	/// </summary>
	internal static void ToProxyElementType(Autodesk.Revit.DB.ElementType pPublicObj, ref Autodesk.Revit.Proxy.DB.ElementTypeProxy pProxyObj)
	{
		if (pPublicObj is null)
		{
			pProxyObj = null;
		}
		else
		{
			pProxyObj = ((object)pPublicObj.getProxy()) as Autodesk.Revit.Proxy.DB.ElementTypeProxy;
		}
	}

	/// <summary>
	/// Save-as options use the `== null` form of the shared rule.
	/// </summary>
	internal static void ToProxyUISaveAsOptions(Autodesk.Revit.UI.UISaveAsOptions pPublicObj, ref Autodesk.Revit.Proxy.UI.UISaveAsOptionsProxy pProxyObj)
	{
		if (pPublicObj == null)
		{
			pProxyObj = null;
		}
		else
		{
			pProxyObj = pPublicObj.getProxy();
		}
	}

	/// <summary>
	/// Face-based placement type lists go through ConvertProxyListToFaceBasedPlacementTypes,
	/// selected by the IList tag.
	/// </summary>
	internal static void ToPublicFaceBasedPlacementTypeList(System.Collections.Generic.IList<Autodesk.Revit.Proxy.UI.FaceBasedPlacementTypeProxy> pProxyObj, ref System.Collections.Generic.IList<Autodesk.Revit.UI.FaceBasedPlacementType> pPublicObj)
	{
		_api_publictype_tag_ilist b = default;
		ConvertProxyListToFaceBasedPlacementTypes(pProxyObj, ref pPublicObj, b);
	}

	/// <summary>
	/// Fabrication service buttons go to their proxy through getProxy, and a null button gives a
	/// null proxy.
	/// </summary>
	internal static void ToProxyFabricationServiceButton(Autodesk.Revit.DB.FabricationServiceButton pPublicObj, ref Autodesk.Revit.Proxy.DB.FabricationServiceButtonProxy pProxyObj)
	{
		if (pPublicObj is null)
		{
			pProxyObj = null;
		}
		else
		{
			pProxyObj = pPublicObj.getProxy();
		}
	}

	/// <summary>
	/// Fabrication item files follow the same rule as service buttons.
	/// </summary>
	internal static void ToProxyFabricationItemFile(Autodesk.Revit.DB.FabricationItemFile pPublicObj, ref Autodesk.Revit.Proxy.DB.FabricationItemFileProxy pProxyObj)
	{
		if (pPublicObj is null)
		{
			pProxyObj = null;
		}
		else
		{
			pProxyObj = pPublicObj.getProxy();
		}
	}

	/// <summary>
	/// ElementId lists use ConvertElementIdListToProxy with an IList tag, a different helper from
	/// the ICollection one in ToProxyElementIdCollection.
	/// </summary>
	internal static void ToProxyElementIdList(System.Collections.Generic.IList<Autodesk.Revit.DB.ElementId> pPublicObj, ref System.Collections.Generic.IList<Autodesk.Revit.Proxy.DB.ElementIdProxy> pProxyObj)
	{
		_api_publictype_tag_ilist b = default;
		ConvertElementIdListToProxy(pPublicObj, ref pProxyObj, b);
	}

	/// <summary>
	/// Report types are converted by explicit cast only.
	/// </summary>
	internal static void ToProxyFabricationReportType(Autodesk.Revit.FabricationReportType pPublicObj, ref Autodesk.Revit.Proxy.FabricationReportTypeProxy pProxyObj)
	{
		pProxyObj = (Autodesk.Revit.Proxy.FabricationReportTypeProxy)pPublicObj;
	}

	/// <summary>
	/// Export types are converted by explicit cast only, like report types.
	/// </summary>
	internal static void ToProxyFabricationExportType(Autodesk.Revit.FabricationExportType pPublicObj, ref Autodesk.Revit.Proxy.FabricationExportTypeProxy pProxyObj)
	{
		pProxyObj = (Autodesk.Revit.Proxy.FabricationExportTypeProxy)pPublicObj;
	}

	/// <summary>
	/// String-to-string dictionaries go to the public side through ConvertStringDictionaryCopy; no
	/// proxy-direction counterpart appears in this file.
	/// </summary>
	internal static void ToPublicStringDictionary(System.Collections.Generic.IDictionary<string, string> pProxyObj, ref System.Collections.Generic.IDictionary<string, string> pPublicObj)
	{
		_api_publictype_tag_idictionary b = default;
		ConvertStringDictionaryCopy(pProxyObj, ref pPublicObj, b);
	}

	/// <summary>
	/// Format options go to their proxy through getProxy, and a null input gives a null proxy.
	/// </summary>
	internal static void ToProxyFormatOptions(Autodesk.Revit.DB.FormatOptions pPublicObj, ref Autodesk.Revit.Proxy.DB.FormatOptionsProxy pProxyObj)
	{
		if (pPublicObj is null)
		{
			pProxyObj = null;
		}
		else
		{
			pProxyObj = pPublicObj.getProxy();
		}
	}

	/// <summary>
	/// Both keys and values are ElementIds, so ConvertElementIdDictionaryToProxy converts both
	/// sides of each entry to ElementIdProxy.
	/// </summary>
	internal static void ToProxyElementIdDictionary(System.Collections.Generic.IDictionary<Autodesk.Revit.DB.ElementId, Autodesk.Revit.DB.ElementId> pPublicObj, ref System.Collections.Generic.IDictionary<Autodesk.Revit.Proxy.DB.ElementIdProxy, Autodesk.Revit.Proxy.DB.ElementIdProxy> pProxyObj)
	{
		_api_publictype_tag_idictionary b = default;
		ConvertElementIdDictionaryToProxy(pPublicObj, ref pProxyObj, b);
	}

	/// <summary>
	/// Size maps are passed as a set, and the ISet tag selects the set overload of
	/// ConvertFabricationPartSizeMapSetToProxy.
	/// </summary>
	internal static void ToProxyFabricationPartSizeMapSet(System.Collections.Generic.ISet<Autodesk.Revit.DB.Fabrication.FabricationPartSizeMap> pPublicObj, ref System.Collections.Generic.ISet<Autodesk.Revit.Proxy.DB.Fabrication.FabricationPartSizeMapProxy> pProxyObj)
	{
		_api_publictype_tag_iset b = default;
		ConvertFabricationPartSizeMapSetToProxy(pPublicObj, ref pProxyObj, b);
	}

	/// <summary>
	/// Connector profile types are converted by explicit cast only.
	/// </summary>
	internal static void ToProxyConnectorProfileType(Autodesk.Revit.DB.ConnectorProfileType pPublicObj, ref Autodesk.Revit.Proxy.DB.ConnectorProfileTypeProxy pProxyObj)
	{
		pProxyObj = (Autodesk.Revit.Proxy.DB.ConnectorProfileTypeProxy)pPublicObj;
	}

	/// <summary>
	/// Mirror of ToPublicDouble; neither direction rounds or checks the value.
	/// </summary>
	internal static void ToProxyDouble(double pPublicObj, ref double pProxyObj)
	{
		// The value reaches the proxy exactly as given.
		pProxyObj = pPublicObj;
	}

	/// <summary>
	/// The tag parameter only picks this overload.
	/// </summary>
	internal static void ToPublicInt(int proxyObj, ref int publicObj, _api_publictype_tag_implicit __unnamed002)
	{
		// Plain int copy, so -1 stays -1 and int.MinValue stays int.MinValue.
		publicObj = proxyObj;
	}

	/// <summary>
	/// UI themes are cast in both directions; this overload takes the enum tag as its third
	/// argument.
	/// </summary>
	internal static void ToProxyUITheme(Autodesk.Revit.UI.UITheme publicObj, ref Autodesk.Revit.Proxy.UI.UIThemeProxy proxyObj, _api_publictype_tag_enum __unnamed002)
	{
		proxyObj = (Autodesk.Revit.Proxy.UI.UIThemeProxy)publicObj;
	}

	/// <summary>
	/// Null passes through as null.
	/// </summary>
	internal static void ToPublicString(string proxyObj, ref string publicObj, _api_publictype_tag_implicit __unnamed002)
	{
		// Only the reference is assigned; .NET strings are immutable, so the caller cannot see
		// later changes to the text through it.
		publicObj = proxyObj;
	}

	/// <summary>
	/// Delegates to ConvertProxyToColor; the common-type tag only selects this overload and is not
	/// passed on.
	/// </summary>
	internal static void ToPublicColor(Autodesk.Revit.Proxy.DB.ColorProxy pProxyObj, ref Autodesk.Revit.DB.Color pPublicObj, _api_publictype_tag_commontype __unnamed002)
	{
		ConvertProxyToColor(pProxyObj, ref pPublicObj);
	}

	/// <summary>
	/// Inverse cast of ToProxyUITheme.
	/// </summary>
	internal static void ToPublicUITheme(Autodesk.Revit.Proxy.UI.UIThemeProxy proxyObj, ref Autodesk.Revit.UI.UITheme publicObj, _api_publictype_tag_enum __unnamed002)
	{
		publicObj = (Autodesk.Revit.UI.UITheme)proxyObj;
	}

	/// <summary>
	/// Colors are narrowed from getProxy's result with `as` to ColorProxy.
	/// </summary>
	internal static void ToProxyColor(Autodesk.Revit.DB.Color pPublicObj, ref Autodesk.Revit.Proxy.DB.ColorProxy pProxyObj, _api_publictype_tag_commontype __unnamed002)
	{
		if (pPublicObj is null)
		{
			pProxyObj = null;
		}
		else
		{
			// A getProxy result that is not a ColorProxy becomes null here, the same as a null
			// color.
			pProxyObj = ((object)pPublicObj.getProxy()) as Autodesk.Revit.Proxy.DB.ColorProxy;
		}
	}

	/// <summary>
	/// Dialog results are converted by explicit cast, with no mapping step.
	/// </summary>
	internal static void ToPublicItemSelectionDialogResult(Autodesk.Revit.Proxy.UI.ItemSelectionDialogResultProxy proxyObj, ref Autodesk.Revit.UI.ItemSelectionDialogResult publicObj, _api_publictype_tag_enum __unnamed002)
	{
		publicObj = (Autodesk.Revit.UI.ItemSelectionDialogResult)proxyObj;
	}

	/// <summary>
	/// Context menus use the `== null` form of the null-or-getProxy rule, and the common-type tag
	/// only selects this overload.
	/// </summary>
	internal static void ToProxyContextMenu(Autodesk.Revit.UI.ContextMenu pPublicObj, ref Autodesk.Revit.Proxy.UI.ContextMenuProxy pProxyObj, _api_publictype_tag_commontype __unnamed002)
	{
		if (pPublicObj == null)
		{
			pProxyObj = null;
		}
		else
		{
			pProxyObj = pPublicObj.getProxy();
		}
	}

	/// <summary>
	/// Menu items are converted the same way as context menus.
	/// </summary>
	internal static void ToProxyMenuItem(Autodesk.Revit.UI.MenuItem pPublicObj, ref Autodesk.Revit.Proxy.UI.MenuItemProxy pProxyObj, _api_publictype_tag_commontype __unnamed002)
	{
		if (pPublicObj == null)
		{
			pProxyObj = null;
		}
		else
		{
			pProxyObj = pPublicObj.getProxy();
		}
	}

	/// <summary>
	/// Delegates to ConvertProxyToContextMenuManager; the tag argument is not passed on.
	/// </summary>
	internal static void ToPublicContextMenuManager(Autodesk.Revit.Proxy.UI.ContextMenuManagerProxy pProxyObj, ref Autodesk.Revit.UI.ContextMenuManager pPublicObj, _api_publictype_tag_commontype __unnamed002)
	{
		ConvertProxyToContextMenuManager(pProxyObj, ref pPublicObj);
	}
}
