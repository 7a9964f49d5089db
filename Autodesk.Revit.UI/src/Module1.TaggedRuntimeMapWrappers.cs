/*
 * Converts values between the public Revit API types and their proxy counterparts in both
 * directions, with one static method per type and direction, and each method returns its result
 * through a ref parameter. Class-typed values going to the proxy side map null to null and
 * otherwise take the object's getProxy() result, sometimes narrowed with an as-cast; the reverse
 * direction hands the work to a matching *ToPublic helper. List and dictionary converters build a
 * new collection sized to the source, convert or copy each element in source order, and dispose
 * the enumerator in a finally block. A null source yields null and an empty source yields an empty
 * collection. Enums are converted by a numeric cast, and uint and double values are assigned
 * unchanged, while the final tag parameter is never read and its type only marks the kind of
 * conversion.
 */
#nullable disable
using System;
using System.Collections.Generic;
using System.Linq;
using DB = Autodesk.Revit.DB;
using UI = Autodesk.Revit.UI;
using Autodesk.Revit.ApplicationServices;
using Autodesk.Revit.DB;
using Autodesk.Revit.DB.Plumbing;
using Autodesk.Revit.DB.ExtensibleStorage;
using Autodesk.Revit.UI;
using Autodesk.Revit.UI.Events;
using Autodesk.Revit.UI.Plumbing;
using Autodesk.Revit.Proxy.DB;

internal partial class Module1
{
  /// <summary>
  /// Null maps to a null proxy; otherwise the proxy is whatever the object's getProxy() returns, so
  /// this method builds no new data of its own.
  /// </summary>
  internal static void RevisionsOnSheetUIServiceDataToProxy(Autodesk.Revit.UI.RevisionsOnSheetUIServiceData pPublicObj, ref Autodesk.Revit.Proxy.UI.RevisionsOnSheetUIServiceDataProxy pProxyObj, _api_publictype_tag_commontype __unnamed002)
  {
    if (pPublicObj == null)
      pProxyObj = null;
    else
      pProxyObj = pPublicObj.getProxy();
  }
  /// <summary>
  /// All the work, including any null handling, happens in RevisionsOnSheetUIServiceDataToPublic;
  /// pPublicObj is passed by ref so that helper assigns the caller's variable directly.
  /// </summary>
  internal static void RevisionsOnSheetUIServiceDataFromProxy(Autodesk.Revit.Proxy.UI.RevisionsOnSheetUIServiceDataProxy pProxyObj, ref UI.RevisionsOnSheetUIServiceData pPublicObj, _api_publictype_tag_commontype __unnamed002)
  {
    Module1.RevisionsOnSheetUIServiceDataToPublic(pProxyObj, ref pPublicObj);
  }
  /// <summary>
  /// The caller's pProxyObj is overwritten on both branches, so a stale value passed in never
  /// survives, even for null input.
  /// </summary>
  internal static void SiteLinkerUIDataToProxy(Autodesk.Revit.UI.SiteLinkerUIData pPublicObj, ref Autodesk.Revit.Proxy.UI.SiteLinkerUIDataProxy pProxyObj, _api_publictype_tag_commontype __unnamed002)
  {
    if (pPublicObj == null)
      pProxyObj = null;
    else
      pProxyObj = pPublicObj.getProxy();
  }
  /// <summary>
  /// Whatever SiteLinkerUIDataToPublic assigns, or leaves untouched, is exactly what the caller
  /// sees, because the ref is forwarded as is.
  /// </summary>
  internal static void SiteLinkerUIDataFromProxy(Autodesk.Revit.Proxy.UI.SiteLinkerUIDataProxy pProxyObj, ref UI.SiteLinkerUIData pPublicObj, _api_publictype_tag_commontype __unnamed002)
  {
    Module1.SiteLinkerUIDataToPublic(pProxyObj, ref pPublicObj);
  }
  internal static void SnappingServiceDataToProxy(Autodesk.Revit.UI.SnappingServiceData pPublicObj, ref Autodesk.Revit.Proxy.UI.SnappingServiceDataProxy pProxyObj, _api_publictype_tag_commontype __unnamed002)
  {
    if (pPublicObj == null)
      pProxyObj = null;
    else
      pProxyObj = pPublicObj.getProxy();
  }
  internal static void SnappingServiceDataFromProxy(Autodesk.Revit.Proxy.UI.SnappingServiceDataProxy pProxyObj, ref UI.SnappingServiceData pPublicObj, _api_publictype_tag_commontype __unnamed002)
  {
    Module1.SnappingServiceDataToPublic(pProxyObj, ref pPublicObj);
  }
  /// <summary>
  /// Same null-to-null and getProxy() pattern as the other class-typed ToProxy converters in this
  /// file.
  /// </summary>
  internal static void TemporaryGraphicsCommandDataToProxy(Autodesk.Revit.UI.TemporaryGraphicsCommandData pPublicObj, ref Autodesk.Revit.Proxy.UI.TemporaryGraphicsCommandDataProxy pProxyObj, _api_publictype_tag_commontype __unnamed002)
  {
    if (pPublicObj == null)
      pProxyObj = null;
    else
      pProxyObj = pPublicObj.getProxy();
  }
  internal static void TemporaryGraphicsCommandDataFromProxy(Autodesk.Revit.Proxy.UI.TemporaryGraphicsCommandDataProxy pProxyObj, ref UI.TemporaryGraphicsCommandData pPublicObj, _api_publictype_tag_commontype __unnamed002)
  {
    Module1.TemporaryGraphicsCommandDataToPublic(pProxyObj, ref pPublicObj);
  }
  internal static void ViewSheetSetUIDataToProxy(Autodesk.Revit.UI.ViewSheetSetUIData pPublicObj, ref Autodesk.Revit.Proxy.UI.ViewSheetSetUIDataProxy pProxyObj, _api_publictype_tag_commontype __unnamed002)
  {
    if (pPublicObj == null)
      pProxyObj = null;
    else
      pProxyObj = pPublicObj.getProxy();
  }
  internal static void ViewSheetSetUIDataFromProxy(Autodesk.Revit.Proxy.UI.ViewSheetSetUIDataProxy pProxyObj, ref UI.ViewSheetSetUIData pPublicObj, _api_publictype_tag_commontype __unnamed002)
  {
    Module1.ViewSheetSetUIDataToPublic(pProxyObj, ref pPublicObj);
  }
  /// <summary>
  /// The application object is converted like any other class type: null maps to null, and
  /// otherwise its own getProxy() result is used.
  /// </summary>
  internal static void ApplicationToProxy(Autodesk.Revit.ApplicationServices.Application pPublicObj, ref Autodesk.Revit.Proxy.ApplicationServices.ApplicationProxy pProxyObj, _api_publictype_tag_commontype __unnamed002)
  {
    if (pPublicObj == null)
      pProxyObj = null;
    else
      pProxyObj = pPublicObj.getProxy();
  }
  internal static void ApplicationFromProxy(Autodesk.Revit.Proxy.ApplicationServices.ApplicationProxy pProxyObj, ref Autodesk.Revit.ApplicationServices.Application pPublicObj, _api_publictype_tag_commontype __unnamed002)
  {
    Module1.ApplicationToPublic(pProxyObj, ref pPublicObj);
  }
  /// <summary>
  /// The proxy list keeps the input's length and order, and null ElementId entries stay as null
  /// slots rather than being dropped; for example {id1, null, id2} becomes {p1, null, p2}.
  /// </summary>
  internal static void ElementIdCollectionToProxy(ICollection<ElementId> publicCollection, ref ICollection<Autodesk.Revit.Proxy.DB.ElementIdProxy> proxyCollection, _api_publictype_tag_icollection __unnamed002)
  {
    if (publicCollection == null)
      proxyCollection = null;
    else
    {
      // Capacity is preset from Count so the adds do not reallocate; an empty input gives an
      // empty, non-null list.
      proxyCollection = new List<Autodesk.Revit.Proxy.DB.ElementIdProxy>(publicCollection.Count);
      IEnumerator<ElementId> enumerator = publicCollection.GetEnumerator();
      try
      {
        while (enumerator.MoveNext())
        {
          Autodesk.Revit.Proxy.DB.ElementIdProxy proxy;
          // The cast makes the null test compare ElementId operands, so any equality operator that
          // type defines is the one used here.
          if (enumerator.Current == (ElementId) null)
            proxy = null;
          else
            proxy = enumerator.Current.getProxy();
          proxyCollection.Add(proxy);
        }
      }
      finally
      {
        // Disposing in finally releases the enumerator even if getProxy() or Add throws partway;
        // by then proxyCollection is already assigned, so the caller's variable holds the partly
        // filled list.
        if (enumerator != null)
          enumerator.Dispose();
      }
    }
  }
  /// <summary>
  /// Each ReferenceProxy is converted by ReferenceProxyToPublic and appended, keeping source order
  /// and count, so entries the helper leaves null remain as null slots.
  /// </summary>
  internal static void ReferenceListFromProxy(IList<Autodesk.Revit.Proxy.DB.ReferenceProxy> proxyList, ref IList<Reference> publicList, _api_publictype_tag_ilist __unnamed002)
  {
    Reference referenceData = null;
    if (proxyList == null)
      publicList = null;
    else
    {
      publicList = new List<Reference>(proxyList.Count);
      IEnumerator<Autodesk.Revit.Proxy.DB.ReferenceProxy> enumerator = proxyList.GetEnumerator();
      try
      {
        while (enumerator.MoveNext())
        {
          Autodesk.Revit.Proxy.DB.ReferenceProxy referenceProxy = enumerator.Current;
          // referenceData is reused by ref across iterations; resetting it first means an element
          // the helper does not assign is added as null instead of repeating the previous
          // element's Reference.
          referenceData = null;
          Module1.ReferenceProxyToPublic(referenceProxy, ref referenceData);
          publicList.Add(referenceData);
        }
      }
      finally
      {
        if (enumerator != null)
          enumerator.Dispose();
      }
    }
  }
  internal static void ReferenceListToProxy(IList<Reference> publicList, ref IList<Autodesk.Revit.Proxy.DB.ReferenceProxy> proxyList, _api_publictype_tag_ilist __unnamed002)
  {
    if (publicList == null)
      proxyList = null;
    else
    {
      proxyList = new List<Autodesk.Revit.Proxy.DB.ReferenceProxy>(publicList.Count);
      IEnumerator<Reference> enumerator = publicList.GetEnumerator();
      try
      {
        while (enumerator.MoveNext())
        {
          // getProxy() is narrowed with as, so a proxy of any other type also becomes null, just
          // as a null Reference does; the output length always equals the input length.
          Autodesk.Revit.Proxy.DB.ReferenceProxy proxy;
          if (enumerator.Current == null)
            proxy = null;
          else
            proxy = enumerator.Current.getProxy() as Autodesk.Revit.Proxy.DB.ReferenceProxy;
          proxyList.Add(proxy);
        }
      }
      finally
      {
        if (enumerator != null)
          enumerator.Dispose();
      }
    }
  }
  /// <summary>
  /// Conversion is left entirely to UpdaterIdToPublic; no null test is made in this method.
  /// </summary>
  internal static void UpdaterIdFromProxy(Autodesk.Revit.Proxy.DB.UpdaterIdProxy pProxyObj, ref UpdaterId pPublicObj, _api_publictype_tag_commontype __unnamed002)
  {
    Module1.UpdaterIdToPublic(pProxyObj, ref pPublicObj);
  }
  internal static void UpdaterIdToProxy(Autodesk.Revit.DB.UpdaterId pPublicObj, ref Autodesk.Revit.Proxy.DB.UpdaterIdProxy pProxyObj, _api_publictype_tag_commontype __unnamed002)
  {
    if (pPublicObj == null)
      pProxyObj = null;
    else
      pProxyObj = pPublicObj.getProxy();
  }
  /// <summary>
  /// Unlike the class-typed converters, this interface-typed one neither tests for null nor calls
  /// getProxy(); the whole conversion belongs to ConvertParamDefExternalButtonToProxy.
  /// </summary>
  internal static void ParamDefExternalButtonUIProviderToProxy(IParamDefExternalButtonUIProvider pPublicObj, ref Autodesk.Revit.Proxy.UI.IParamDefExternalButtonUIProviderBase pProxyObj, _api_publictype_tag_interface __unnamed002)
  {
    Module1.ConvertParamDefExternalButtonToProxy(pPublicObj, ref pProxyObj);
  }
  /// <summary>
  /// Reverse of the method above, with the interface conversion done by
  /// ConvertParamDefExternalButtonToPublic.
  /// </summary>
  internal static void ParamDefExternalButtonUIProviderFromProxy(Autodesk.Revit.Proxy.UI.IParamDefExternalButtonUIProviderBase pProxyObj, ref IParamDefExternalButtonUIProvider pPublicObj, _api_publictype_tag_interface __unnamed002)
  {
    Module1.ConvertParamDefExternalButtonToPublic(pProxyObj, ref pPublicObj);
  }
  internal static void PipeFittingAndAccessoryDataFromProxy(Autodesk.Revit.Proxy.DB.Plumbing.PipeFittingAndAccessoryDataProxy pProxyObj, ref PipeFittingAndAccessoryData pPublicObj, _api_publictype_tag_commontype __unnamed002)
  {
    Module1.PipeFittingAndAccessoryDataToPublic(pProxyObj, ref pPublicObj);
  }
  /// <summary>
  /// Builds the public list one item at a time through
  /// PipeFittingPressureDropUIDataItemProxyToPublic, in the same order as the proxy list.
  /// </summary>
  internal static void PipeFittingPressureDropItemListFromProxy(IList<Autodesk.Revit.Proxy.UI.Plumbing.PipeFittingAndAccessoryPressureDropUIDataItemProxy> proxyList, ref IList<PipeFittingAndAccessoryPressureDropUIDataItem> publicList, _api_publictype_tag_ilist __unnamed002)
  {
    PipeFittingAndAccessoryPressureDropUIDataItem accessoryPressureDropUiDataItem = null;
    if (proxyList == null)
      publicList = null;
    else
    {
      publicList = new List<PipeFittingAndAccessoryPressureDropUIDataItem>(proxyList.Count);
      IEnumerator<Autodesk.Revit.Proxy.UI.Plumbing.PipeFittingAndAccessoryPressureDropUIDataItemProxy> enumerator = proxyList.GetEnumerator();
      try
      {
        while (enumerator.MoveNext())
        {
          Autodesk.Revit.Proxy.UI.Plumbing.PipeFittingAndAccessoryPressureDropUIDataItemProxy dropUiDataItemProxy = enumerator.Current;
          // Cleared before each call for the same reason as in ReferenceListFromProxy: an item the
          // helper does not assign must come out as null, not as the previous item.
          accessoryPressureDropUiDataItem = null;
          Module1.PipeFittingPressureDropUIDataItemProxyToPublic(dropUiDataItemProxy, ref accessoryPressureDropUiDataItem);
          publicList.Add(accessoryPressureDropUiDataItem);
        }
      }
      finally
      {
        if (enumerator != null)
          enumerator.Dispose();
      }
    }
  }
  /// <summary>
  /// The as-cast means a getProxy() result of another type yields null instead of throwing
  /// InvalidCastException.
  /// </summary>
  internal static void PointCloudTypeToProxy(PointCloudType pPublicObj, ref Autodesk.Revit.Proxy.DB.PointCloudTypeProxy pProxyObj, _api_publictype_tag_commontype __unnamed002)
  {
    if (pPublicObj == null)
      pProxyObj = null;
    else
      pProxyObj = pPublicObj.getProxy() as Autodesk.Revit.Proxy.DB.PointCloudTypeProxy;
  }
  internal static void PointCloudInstanceToProxy(PointCloudInstance pPublicObj, ref Autodesk.Revit.Proxy.DB.PointCloudInstanceProxy pProxyObj, _api_publictype_tag_commontype __unnamed002)
  {
    if (pPublicObj == null)
      pProxyObj = null;
    else
      pProxyObj = pPublicObj.getProxy() as Autodesk.Revit.Proxy.DB.PointCloudInstanceProxy;
  }
  /// <summary>
  /// Same per-element pattern as the other list FromProxy methods, with XYZProxyToPublic doing each
  /// conversion.
  /// </summary>
  internal static void XYZListFromProxy(IList<Autodesk.Revit.Proxy.DB.XYZProxy> proxyList, ref IList<XYZ> publicList, _api_publictype_tag_ilist __unnamed002)
  {
    XYZ xyz = null;
    if (proxyList == null)
      publicList = null;
    else
    {
      publicList = new List<XYZ>(proxyList.Count);
      IEnumerator<Autodesk.Revit.Proxy.DB.XYZProxy> enumerator = proxyList.GetEnumerator();
      try
      {
        while (enumerator.MoveNext())
        {
          Autodesk.Revit.Proxy.DB.XYZProxy xyzProxy = enumerator.Current;
          // Reset so an unassigned element becomes null rather than a copy of the previous point.
          xyz = null;
          Module1.XYZProxyToPublic(xyzProxy, ref xyz);
          publicList.Add(xyz);
        }
      }
      finally
      {
        if (enumerator != null)
          enumerator.Dispose();
      }
    }
  }
  /// <summary>
  /// The new list holds the same string references in the same order; strings are immutable, so
  /// sharing them cannot let one side change the other's text, and later Add or Remove on either
  /// list does not affect the other.
  /// </summary>
  internal static void StringListCopyToPublic(IList<string> proxyList, ref IList<string> publicList, _api_publictype_tag_ilist __unnamed002)
  {
    if (proxyList == null)
      publicList = null;
    else
    {
      publicList = new List<string>(proxyList.Count);
      IEnumerator<string> enumerator = proxyList.GetEnumerator();
      try
      {
        while (enumerator.MoveNext())
        {
          string str1 = enumerator.Current;
          publicList.Add(str1);
        }
      }
      finally
      {
        if (enumerator != null)
          enumerator.Dispose();
      }
    }
  }
  /// <summary>
  /// Each ProjectBrowserItemInfoProxy goes through ProjectBrowserItemInfoProxyToPublic, and the
  /// results keep the source order and count.
  /// </summary>
  internal static void ProjectBrowserItemInfoListFromProxy(IList<Autodesk.Revit.Proxy.UI.ProjectBrowserItemInfoProxy> proxyList, ref IList<ProjectBrowserItemInfo> publicList, _api_publictype_tag_ilist __unnamed002)
  {
    ProjectBrowserItemInfo projectBrowserItemInfo = null;
    if (proxyList == null)
      publicList = null;
    else
    {
      publicList = new List<ProjectBrowserItemInfo>(proxyList.Count);
      IEnumerator<Autodesk.Revit.Proxy.UI.ProjectBrowserItemInfoProxy> enumerator = proxyList.GetEnumerator();
      try
      {
        while (enumerator.MoveNext())
        {
          Autodesk.Revit.Proxy.UI.ProjectBrowserItemInfoProxy browserItemInfoProxy = enumerator.Current;
          // Reset before the ref call so an item the helper skips appears as null.
          projectBrowserItemInfo = null;
          Module1.ProjectBrowserItemInfoProxyToPublic(browserItemInfoProxy, ref projectBrowserItemInfo);
          publicList.Add(projectBrowserItemInfo);
        }
      }
      finally
      {
        if (enumerator != null)
          enumerator.Dispose();
      }
    }
  }
  /// <summary>
  /// int is a value type, so each element is copied by value into a separate list of the same
  /// length and order.
  /// </summary>
  internal static void IntListCopyToPublic(IList<int> proxyList, ref IList<int> publicList, _api_publictype_tag_ilist __unnamed002)
  {
    if (proxyList == null)
      publicList = null;
    else
    {
      publicList = new List<int>(proxyList.Count);
      IEnumerator<int> enumerator = proxyList.GetEnumerator();
      try
      {
        while (enumerator.MoveNext())
        {
          publicList.Add(enumerator.Current);
        }
      }
      finally
      {
        if (enumerator != null)
          enumerator.Dispose();
      }
    }
  }
  /// <summary>
  /// Mirror of IntListCopyToPublic; a null list stays null and an empty one becomes a new empty
  /// list.
  /// </summary>
  internal static void IntListCopyToProxy(IList<int> publicList, ref IList<int> proxyList, _api_publictype_tag_ilist __unnamed002)
  {
    if (publicList == null)
      proxyList = null;
    else
    {
      proxyList = new List<int>(publicList.Count);
      IEnumerator<int> enumerator = publicList.GetEnumerator();
      try
      {
        while (enumerator.MoveNext())
        {
          proxyList.Add(enumerator.Current);
        }
      }
      finally
      {
        if (enumerator != null)
          enumerator.Dispose();
      }
    }
  }
  internal static void ProjectBrowserOptionsFromProxy(Autodesk.Revit.Proxy.UI.ProjectBrowserOptionsProxy pProxyObj, ref ProjectBrowserOptions pPublicObj, _api_publictype_tag_commontype __unnamed002)
  {
    Module1.ProjectBrowserOptionsToPublic(pProxyObj, ref pPublicObj);
  }
  /// <summary>
  /// Null options map to a null proxy; otherwise the proxy comes straight from getProxy().
  /// </summary>
  internal static void PromptForFamilyInstancePlacementOptionsToProxy(PromptForFamilyInstancePlacementOptions pPublicObj, ref Autodesk.Revit.Proxy.UI.PromptForFamilyInstancePlacementOptionsProxy pProxyObj, _api_publictype_tag_commontype __unnamed002)
  {
    if (pPublicObj == null)
      pProxyObj = null;
    else
      pProxyObj = pPublicObj.getProxy();
  }
  /// <summary>
  /// Enum conversion is a plain numeric cast: the underlying value is kept as is, so members must
  /// share numbers on both sides to line up, and an unmatched number passes through without any
  /// error.
  /// </summary>
  internal static void SketchGalleryOptionsFromProxy(Autodesk.Revit.Proxy.UI.SketchGalleryOptionsProxy proxyObj, ref SketchGalleryOptions publicObj, _api_publictype_tag_enum __unnamed002)
  {
    publicObj = (SketchGalleryOptions) proxyObj;
  }
  /// <summary>
  /// Reverse numeric cast; no validation that the value names a defined proxy member.
  /// </summary>
  internal static void SketchGalleryOptionsToProxy(SketchGalleryOptions publicObj, ref Autodesk.Revit.Proxy.UI.SketchGalleryOptionsProxy proxyObj, _api_publictype_tag_enum __unnamed002)
  {
    proxyObj = (Autodesk.Revit.Proxy.UI.SketchGalleryOptionsProxy) publicObj;
  }
  /// <summary>
  /// Same numeric cast as the other enum converters; for example, the value 2 on the proxy side is
  /// 2 on the public side.
  /// </summary>
  internal static void FaceBasedPlacementTypeFromProxy(Autodesk.Revit.Proxy.UI.FaceBasedPlacementTypeProxy proxyObj, ref FaceBasedPlacementType publicObj, _api_publictype_tag_enum __unnamed002)
  {
    publicObj = (FaceBasedPlacementType) proxyObj;
  }
  internal static void FaceBasedPlacementTypeToProxy(FaceBasedPlacementType publicObj, ref Autodesk.Revit.Proxy.UI.FaceBasedPlacementTypeProxy proxyObj, _api_publictype_tag_enum __unnamed002)
  {
    proxyObj = (Autodesk.Revit.Proxy.UI.FaceBasedPlacementTypeProxy) publicObj;
  }
  /// <summary>
  /// Each RevitFileInfoProxy is converted by RevitFileInfoProxyToPublic and appended in order, so
  /// the output count matches the input.
  /// </summary>
  internal static void RevitFileInfoListFromProxy(IList<Autodesk.Revit.Proxy.UI.RevitFileInfoProxy> proxyList, ref IList<RevitFileInfo> publicList, _api_publictype_tag_ilist __unnamed002)
  {
    RevitFileInfo revitFileInfo = null;
    if (proxyList == null)
      publicList = null;
    else
    {
      publicList = new List<RevitFileInfo>(proxyList.Count);
      IEnumerator<Autodesk.Revit.Proxy.UI.RevitFileInfoProxy> enumerator = proxyList.GetEnumerator();
      try
      {
        while (enumerator.MoveNext())
        {
          Autodesk.Revit.Proxy.UI.RevitFileInfoProxy revitFileInfoProxy = enumerator.Current;
          // Cleared so a proxy the helper does not convert leaves a null slot, not the previous
          // file info.
          revitFileInfo = null;
          Module1.RevitFileInfoProxyToPublic(revitFileInfoProxy, ref revitFileInfo);
          publicList.Add(revitFileInfo);
        }
      }
      finally
      {
        if (enumerator != null)
          enumerator.Dispose();
      }
    }
  }
  /// <summary>
  /// Both sides use uint, so the value crosses unchanged with no range check or conversion.
  /// </summary>
  internal static void UIntToProxy(uint publicObj, ref uint proxyObj, _api_publictype_tag_implicit __unnamed002)
  {
    proxyObj = publicObj;
  }
  internal static void UIntFromProxy(uint proxyObj, ref uint publicObj, _api_publictype_tag_implicit __unnamed002)
  {
    publicObj = proxyObj;
  }
  /// <summary>
  /// Keys are copied as they are and each LinkLoadResult value is replaced by its proxy, so the new
  /// dictionary has the same count and key set as the source.
  /// </summary>
  internal static void LinkLoadResultDictionaryToProxy(IDictionary<string, LinkLoadResult> publicDictionary, ref IDictionary<string, Autodesk.Revit.Proxy.DB.LinkLoadResultProxy> proxyDictionary, _api_publictype_tag_idictionary __unnamed002)
  {
    if (publicDictionary == null)
      proxyDictionary = null;
    else
    {
      proxyDictionary = new Dictionary<string, Autodesk.Revit.Proxy.DB.LinkLoadResultProxy>(publicDictionary.Count);
      IEnumerator<KeyValuePair<string, LinkLoadResult>> enumerator = publicDictionary.GetEnumerator();
      try
      {
        while (enumerator.MoveNext())
        {
          Autodesk.Revit.Proxy.DB.LinkLoadResultProxy loadResultProxy;
          KeyValuePair<string, LinkLoadResult> current = enumerator.Current;
          string key = (current).Key;
          LinkLoadResult linkLoadResult = (current).Value;
          // A null value stays null under its key instead of the entry being skipped, so lookups
          // for that key still succeed.
          if (linkLoadResult == null)
            loadResultProxy = null;
          else
            loadResultProxy = linkLoadResult.getProxy();
          // Dictionary.Add throws ArgumentException on a repeated key and ArgumentNullException on
          // a null key; keys that were distinct in the source under another comparer could still
          // collide under the default string comparer used here.
          proxyDictionary.Add(key, loadResultProxy);
        }
      }
      finally
      {
        if (enumerator != null)
          enumerator.Dispose();
      }
    }
  }
  internal static void SelectionUIOptionsFromProxy(Autodesk.Revit.Proxy.UI.SelectionUIOptionsProxy pProxyObj, ref SelectionUIOptions pPublicObj, _api_publictype_tag_commontype __unnamed002)
  {
    Module1.SelectionUIOptionsToPublic(pProxyObj, ref pPublicObj);
  }
  /// <summary>
  /// Elements follow the same null-to-null and getProxy() pattern; the declared ElementProxy type
  /// is what getProxy() returns here, so no cast is needed.
  /// </summary>
  internal static void ElementToProxy(Autodesk.Revit.DB.Element pPublicObj, ref Autodesk.Revit.Proxy.DB.ElementProxy pProxyObj, _api_publictype_tag_commontype __unnamed002)
  {
    if (pPublicObj == null)
      pProxyObj = null;
    else
      pProxyObj = pPublicObj.getProxy();
  }
  /// <summary>
  /// Numeric cast from the proxy enum; values are carried over unchanged.
  /// </summary>
  internal static void SnappingServersFromProxy(Autodesk.Revit.Proxy.UI.SnappingServersProxy proxyObj, ref SnappingServers publicObj, _api_publictype_tag_enum __unnamed002)
  {
    publicObj = (SnappingServers) proxyObj;
  }
  internal static void XYZFromProxy(Autodesk.Revit.Proxy.DB.XYZProxy pProxyObj, ref XYZ pPublicObj, _api_publictype_tag_commontype __unnamed002)
  {
    Module1.XYZProxyToPublic(pProxyObj, ref pPublicObj);
  }
  /// <summary>
  /// double crosses unchanged; NaN and infinities pass through as they are.
  /// </summary>
  internal static void DoubleFromProxy(double proxyObj, ref double publicObj, _api_publictype_tag_implicit __unnamed002)
  {
    publicObj = proxyObj;
  }
  internal static void OutlineFromProxy(Autodesk.Revit.Proxy.DB.OutlineProxy pProxyObj, ref Outline pPublicObj, _api_publictype_tag_commontype __unnamed002)
  {
    Module1.OutlineToPublic(pProxyObj, ref pPublicObj);
  }
  /// <summary>
  /// Mirror of XYZListFromProxy: each point becomes its getProxy() result, null points stay null,
  /// and order and count are kept.
  /// </summary>
  internal static void XYZListToProxy(IList<XYZ> publicList, ref IList<Autodesk.Revit.Proxy.DB.XYZProxy> proxyList, _api_publictype_tag_ilist __unnamed002)
  {
    if (publicList == null)
      proxyList = null;
    else
    {
      proxyList = new List<Autodesk.Revit.Proxy.DB.XYZProxy>(publicList.Count);
      IEnumerator<XYZ> enumerator = publicList.GetEnumerator();
      try
      {
        while (enumerator.MoveNext())
        {
          Autodesk.Revit.Proxy.DB.XYZProxy xyzProxy;
          if (enumerator.Current == null)
            xyzProxy = null;
          else
            xyzProxy = enumerator.Current.getProxy();
          proxyList.Add(xyzProxy);
        }
      }
      finally
      {
        if (enumerator != null)
          enumerator.Dispose();
      }
    }
  }
  /// <summary>
  /// Single-point version of the list conversion above, with the same null-to-null rule.
  /// </summary>
  internal static void XYZToProxy(XYZ pPublicObj, ref Autodesk.Revit.Proxy.DB.XYZProxy pProxyObj, _api_publictype_tag_commontype __unnamed002)
  {
    if (pPublicObj == null)
      pProxyObj = null;
    else
      pProxyObj = pPublicObj.getProxy();
  }
  internal static void PlaneFromProxy(Autodesk.Revit.Proxy.DB.PlaneProxy pProxyObj, ref Plane pPublicObj, _api_publictype_tag_commontype __unnamed002)
  {
    Module1.PlaneToPublic(pProxyObj, ref pPublicObj);
  }
  /// <summary>
  /// As in the point-cloud converters, the as-cast turns a getProxy() result of another type into
  /// null rather than an exception.
  /// </summary>
  internal static void TableViewToProxy(Autodesk.Revit.DB.TableView pPublicObj, ref Autodesk.Revit.Proxy.DB.TableViewProxy pProxyObj, _api_publictype_tag_commontype __unnamed002)
  {
    if (pPublicObj == null)
      pProxyObj = null;
    else
      pProxyObj = pPublicObj.getProxy() as Autodesk.Revit.Proxy.DB.TableViewProxy;
  }
  /// <summary>
  /// Numeric cast into the proxy enum; no check that the value is a defined member.
  /// </summary>
  internal static void SectionTypeToProxy(SectionType publicObj, ref Autodesk.Revit.Proxy.DB.SectionTypeProxy proxyObj, _api_publictype_tag_enum __unnamed002)
  {
    proxyObj = (Autodesk.Revit.Proxy.DB.SectionTypeProxy) publicObj;
  }
  internal static void TextEditorOptionsFromProxy(Autodesk.Revit.Proxy.UI.TextEditorOptionsProxy pProxyObj, ref TextEditorOptions pPublicObj, _api_publictype_tag_commontype __unnamed002)
  {
    Module1.TextEditorOptionsToPublic(pProxyObj, ref pPublicObj);
  }
  /// <summary>
  /// Same numeric cast; the theme value is carried over as its underlying number.
  /// </summary>
  internal static void ThemeTypeFromProxy(Autodesk.Revit.Proxy.UI.ThemeTypeProxy proxyObj, ref ThemeType publicObj, _api_publictype_tag_enum __unnamed002)
  {
    publicObj = (ThemeType) proxyObj;
  }
  /// <summary>
  /// Guid keys and string values are copied into a new dictionary as they are; as a struct, each
  /// Guid key is copied by value.
  /// </summary>
  internal static void GuidStringDictionaryCopyToPublic(IDictionary<Guid, string> proxyDictionary, ref IDictionary<Guid, string> publicDictionary, _api_publictype_tag_idictionary __unnamed002)
  {
    if (proxyDictionary == null)
      publicDictionary = null;
    else
    {
      publicDictionary = new Dictionary<Guid, string>(proxyDictionary.Count);
      IEnumerator<KeyValuePair<Guid, string>> enumerator = proxyDictionary.GetEnumerator();
      try
      {
        while (enumerator.MoveNext())
        {
          KeyValuePair<Guid, string> current = enumerator.Current;
          Guid key1 = (current).Key;
          string key2 = (current).Value;
          // Add throws ArgumentException if a key repeats under the default Guid comparer, which
          // stops the copy partway through.
          publicDictionary.Add(key1, key2);
        }
      }
      finally
      {
        if (enumerator != null)
          enumerator.Dispose();
      }
    }
  }
  /// <summary>
  /// Mirror of GuidStringDictionaryCopyToPublic; a null dictionary stays null and an empty one
  /// becomes a new empty dictionary.
  /// </summary>
  internal static void GuidStringDictionaryCopyToProxy(IDictionary<Guid, string> publicDictionary, ref IDictionary<Guid, string> proxyDictionary, _api_publictype_tag_idictionary __unnamed002)
  {
    if (publicDictionary == null)
      proxyDictionary = null;
    else
    {
      proxyDictionary = new Dictionary<Guid, string>(publicDictionary.Count);
      IEnumerator<KeyValuePair<Guid, string>> enumerator = publicDictionary.GetEnumerator();
      try
      {
        while (enumerator.MoveNext())
        {
          KeyValuePair<Guid, string> current = enumerator.Current;
          Guid key1 = (current).Key;
          string key2 = (current).Value;
          proxyDictionary.Add(key1, key2);
        }
      }
      finally
      {
        if (enumerator != null)
          enumerator.Dispose();
      }
    }
  }
  /// <summary>
  /// All the work happens in UIDocumentToPublic; this method only forwards the ref.
  /// </summary>
  internal static void UIDocumentFromProxy(Autodesk.Revit.Proxy.UI.UIDocumentProxy pProxyObj, ref UIDocument pPublicObj, _api_publictype_tag_commontype __unnamed002)
  {
    Module1.UIDocumentToPublic(pProxyObj, ref pPublicObj);
  }
  internal static void ModelPathToProxy(Autodesk.Revit.DB.ModelPath pPublicObj, ref Autodesk.Revit.Proxy.DB.ModelPathProxy pProxyObj, _api_publictype_tag_commontype __unnamed002)
  {
    if (pPublicObj == null)
      pProxyObj = null;
    else
      pProxyObj = pPublicObj.getProxy();
  }
  internal static void OpenOptionsToProxy(Autodesk.Revit.DB.OpenOptions pPublicObj, ref Autodesk.Revit.Proxy.DB.OpenOptionsProxy pProxyObj, _api_publictype_tag_commontype __unnamed002)
  {
    if (pPublicObj == null)
      pProxyObj = null;
    else
      pProxyObj = pPublicObj.getProxy();
  }
  /// <summary>
  /// Interface-typed like the button provider above: ToProxyOpenFromCloudCallback handles the whole
  /// conversion, including any null input.
  /// </summary>
  internal static void OpenFromCloudCallbackToProxy(IOpenFromCloudCallback pPublicObj, ref Autodesk.Revit.Proxy.DB.IOpenFromCloudCallbackBase pProxyObj, _api_publictype_tag_interface __unnamed002)
  {
    Module1.ToProxyOpenFromCloudCallback(pPublicObj, ref pProxyObj);
  }
  /// <summary>
  /// Same shallow copy as StringListCopyToPublic, with the types fully qualified; the new list
  /// shares the string references but not the list itself.
  /// </summary>
  internal static void StringListCopyToProxy(System.Collections.Generic.IList<string> publicList, ref System.Collections.Generic.IList<string> proxyList, _api_publictype_tag_ilist __unnamed002)
  {
    if (publicList == null)
      proxyList = null;
    else
    {
      proxyList = new System.Collections.Generic.List<string>(publicList.Count);
      System.Collections.Generic.IEnumerator<string> enumerator = publicList.GetEnumerator();
      try
      {
        while (enumerator.MoveNext())
        {
          string str1 = enumerator.Current;
          proxyList.Add(str1);
        }
      }
      finally
      {
        if (enumerator != null)
          enumerator.Dispose();
      }
    }
  }
  internal static void ViewActivatingEventArgsFromProxy(Autodesk.Revit.Proxy.UI.Events.ViewActivatingEventArgsProxy pProxyObj, ref ViewActivatingEventArgs pPublicObj, _api_publictype_tag_commontype __unnamed002)
  {
    Module1.ViewActivatingEventArgsToPublic(pProxyObj, ref pPublicObj);
  }
  /// <summary>
  /// Handles proxies whose concrete type is not known statically: PublicAPIRuntimeMap supplies a
  /// creator delegate matched to the runtime object, and that delegate builds the public object.
  /// </summary>
  internal static void ObjectFromProxy(object pProxyObj, ref object pPublicObj, _api_publictype_tag_commontype __unnamed002)
  {
    if (pProxyObj == null)
      pPublicObj = null;
    else
    {
      PublicAPICreator publicApiCreator = PublicAPIRuntimeMap.getPublicAPICreator(pProxyObj);
      // When no creator is found, the method returns without assigning, so pPublicObj keeps
      // whatever value the caller passed in rather than being set to null.
      if (publicApiCreator == null)
        return;
      // The cast to object only fits the ref parameter's type; the concrete public type is
      // whatever the creator returns.
      pPublicObj = (object) publicApiCreator(pProxyObj);
    }
  }
  /// <summary>
  /// Event-argument conversion is left to ViewActivatedEventArgsToPublic; nothing is checked or
  /// wrapped here.
  /// </summary>
  internal static void ViewActivatedEventArgsFromProxy(Autodesk.Revit.Proxy.UI.Events.ViewActivatedEventArgsProxy pProxyObj, ref ViewActivatedEventArgs pPublicObj, _api_publictype_tag_commontype __unnamed002)
  {
    Module1.ViewActivatedEventArgsToPublic(pProxyObj, ref pPublicObj);
  }
  internal static void DialogBoxShowingEventArgsFromProxy(Autodesk.Revit.Proxy.UI.Events.DialogBoxShowingEventArgsProxy pProxyObj, ref DialogBoxShowingEventArgs pPublicObj, _api_publictype_tag_commontype __unnamed002)
  {
    Module1.DialogBoxShowingEventArgsToPublic(pProxyObj, ref pPublicObj);
  }
  /// <summary>
  /// As with the other event-argument converters, the ToPublic helper receives the caller's ref
  /// variable directly.
  /// </summary>
  internal static void FormulaEditingEventArgsFromProxy(Autodesk.Revit.Proxy.UI.Events.FormulaEditingEventArgsProxy pProxyObj, ref FormulaEditingEventArgs pPublicObj, _api_publictype_tag_commontype __unnamed002)
  {
    Module1.FormulaEditingEventArgsToPublic(pProxyObj, ref pPublicObj);
  }
  internal static void IdlingEventArgsFromProxy(Autodesk.Revit.Proxy.UI.Events.IdlingEventArgsProxy pProxyObj, ref IdlingEventArgs pPublicObj, _api_publictype_tag_commontype __unnamed002)
  {
    Module1.IdlingEventArgsToPublic(pProxyObj, ref pPublicObj);
  }
  /// <summary>
  /// Forwards to ApplicationClosingEventArgsToPublic, which assigns pPublicObj.
  /// </summary>
  internal static void ApplicationClosingEventArgsFromProxy(Autodesk.Revit.Proxy.UI.Events.ApplicationClosingEventArgsProxy pProxyObj, ref ApplicationClosingEventArgs pPublicObj, _api_publictype_tag_commontype __unnamed002)
  {
    Module1.ApplicationClosingEventArgsToPublic(pProxyObj, ref pPublicObj);
  }
}
