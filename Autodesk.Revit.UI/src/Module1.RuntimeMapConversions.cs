/// <summary>
/// Runtime support for public API to access proxy classes.
/// </summary>
internal partial class Module1
{
    /// <summary>
    /// Converts a pipe fitting pressure-drop UI data proxy into its public wrapper. A null proxy
    /// always yields null. Otherwise the runtime map supplies a creator delegate for this proxy,
    /// and the delegate's result is narrowed to the public type.
    /// </summary>
    internal static void PipeFittingPressureDropUIDataToPublic(Autodesk.Revit.Proxy.UI.Plumbing.PipeFittingAndAccessoryPressureDropUIDataProxy pProxyObj, ref Autodesk.Revit.UI.Plumbing.PipeFittingAndAccessoryPressureDropUIData pPublicObj)
    {
        // The null test runs first, so the runtime map is never queried with a null key. It also
        // means any value the caller had left in pPublicObj is replaced with null.
        if (pProxyObj == null)
            pPublicObj = null;
        else
        {
            // The creator is looked up from the proxy instance itself. Which delegate runs
            // therefore depends on what the runtime map holds for that object, not only on the
            // declared parameter type.
            PublicAPICreator d = PublicAPIRuntimeMap.getPublicAPICreator(pProxyObj);
            // If no creator is found, nothing is assigned and pPublicObj keeps whatever the caller
            // passed in by reference. If the creator returns an object of another type, the as
            // cast gives null instead of throwing.
            if (d != null)
                pPublicObj = d(pProxyObj) as Autodesk.Revit.UI.Plumbing.PipeFittingAndAccessoryPressureDropUIData;
        }
    }

    /// <summary>
    /// Works in the opposite direction from the ToPublic methods: the public object hands back its
    /// own proxy through getProxy, and null maps to null. No cast is written, so getProxy's
    /// declared return type must convert implicitly to PlugInManagerUIDataProxy for this to
    /// compile.
    /// </summary>
    internal static void PlugInManagerUIDataToProxy(Autodesk.Revit.UI.PlugInManagerUIData pPublicObj, ref Autodesk.Revit.Proxy.UI.PlugInManagerUIDataProxy pProxyObj)
    {
        // Testing for null first avoids calling getProxy on a null reference, which would throw
        // NullReferenceException.
        if (pPublicObj == null)
            pProxyObj = null;
        else
            pProxyObj = pPublicObj.getProxy();
    }

    /// <summary>
    /// Pairs with PlugInManagerUIDataToProxy to give a mapping in both directions. Unlike that
    /// method, this one can leave its output untouched when the runtime map has no creator for the
    /// proxy.
    /// </summary>
    internal static void PlugInManagerUIDataToPublic(Autodesk.Revit.Proxy.UI.PlugInManagerUIDataProxy pProxyObj, ref Autodesk.Revit.UI.PlugInManagerUIData pPublicObj)
    {
        if (pProxyObj == null)
            pPublicObj = null;
        else
        {
            PublicAPICreator d = PublicAPIRuntimeMap.getPublicAPICreator(pProxyObj);
            // Trace: the caller passes a proxy with pPublicObj set to null, and the map returns
            // creator c. If c returns a PlugInManagerUIData, pPublicObj becomes that instance. If
            // c returns anything else, pPublicObj ends up null.
            if (d != null)
                pPublicObj = d(pProxyObj) as Autodesk.Revit.UI.PlugInManagerUIData;
        }
    }

    /// <summary>
    /// Same shape as the other ToProxy methods: a null public object gives a null proxy, and a
    /// non-null one gives the result of its getProxy call.
    /// </summary>
    internal static void RevisionsOnSheetUIServiceDataToProxy(Autodesk.Revit.UI.RevisionsOnSheetUIServiceData pPublicObj, ref Autodesk.Revit.Proxy.UI.RevisionsOnSheetUIServiceDataProxy pProxyObj)
    {
        if (pPublicObj == null)
            pProxyObj = null;
        else
            pProxyObj = pPublicObj.getProxy();
    }

    /// <summary>
    /// Builds the public revisions-on-sheet service data from its proxy through a creator delegate
    /// from the runtime map. The result is null for a null proxy and is left unchanged when no
    /// creator exists.
    /// </summary>
    internal static void RevisionsOnSheetUIServiceDataToPublic(Autodesk.Revit.Proxy.UI.RevisionsOnSheetUIServiceDataProxy pProxyObj, ref Autodesk.Revit.UI.RevisionsOnSheetUIServiceData pPublicObj)
    {
        if (pProxyObj == null)
            pPublicObj = null;
        else
        {
            PublicAPICreator d = PublicAPIRuntimeMap.getPublicAPICreator(pProxyObj);
            if (d != null)
                pPublicObj = d(pProxyObj) as Autodesk.Revit.UI.RevisionsOnSheetUIServiceData;
        }
    }

    /// <summary>
    /// Returns the proxy held by a public site linker UI data object. Because the output is a ref
    /// parameter, a null input overwrites the caller's previous proxy with null.
    /// </summary>
    internal static void SiteLinkerUIDataToProxy(Autodesk.Revit.UI.SiteLinkerUIData pPublicObj, ref Autodesk.Revit.Proxy.UI.SiteLinkerUIDataProxy pProxyObj)
    {
        if (pPublicObj == null)
            pProxyObj = null;
        else
            pProxyObj = pPublicObj.getProxy();
    }

    /// <summary>
    /// Public wrapper for a site linker proxy, created by the delegate the runtime map returns for
    /// that proxy. If the delegate produces some other type, the as cast stores null.
    /// </summary>
    internal static void SiteLinkerUIDataToPublic(Autodesk.Revit.Proxy.UI.SiteLinkerUIDataProxy pProxyObj, ref Autodesk.Revit.UI.SiteLinkerUIData pPublicObj)
    {
        if (pProxyObj == null)
            pPublicObj = null;
        else
        {
            PublicAPICreator d = PublicAPIRuntimeMap.getPublicAPICreator(pProxyObj);
            if (d != null)
                pPublicObj = d(pProxyObj) as Autodesk.Revit.UI.SiteLinkerUIData;
        }
    }

    /// <summary>
    /// The snapping service data proxy comes straight from getProxy. The assignment has no cast, so
    /// the compiler guarantees the returned type matches the output parameter.
    /// </summary>
    internal static void SnappingServiceDataToProxy(Autodesk.Revit.UI.SnappingServiceData pPublicObj, ref Autodesk.Revit.Proxy.UI.SnappingServiceDataProxy pProxyObj)
    {
        if (pPublicObj == null)
            pProxyObj = null;
        else
            pProxyObj = pPublicObj.getProxy();
    }

    /// <summary>
    /// Converts a snapping service data proxy to its public form. There are three outcomes: null
    /// input gives null; no creator leaves the output as passed in; otherwise the output is the
    /// creator's result narrowed with as.
    /// </summary>
    internal static void SnappingServiceDataToPublic(Autodesk.Revit.Proxy.UI.SnappingServiceDataProxy pProxyObj, ref Autodesk.Revit.UI.SnappingServiceData pPublicObj)
    {
        if (pProxyObj == null)
            pPublicObj = null;
        else
        {
            PublicAPICreator d = PublicAPIRuntimeMap.getPublicAPICreator(pProxyObj);
            if (d != null)
                pPublicObj = d(pProxyObj) as Autodesk.Revit.UI.SnappingServiceData;
        }
    }

    /// <summary>
    /// Extracts the proxy behind public temporary graphics command data, or stores null when there
    /// is no public object.
    /// </summary>
    internal static void TemporaryGraphicsCommandDataToProxy(Autodesk.Revit.UI.TemporaryGraphicsCommandData pPublicObj, ref Autodesk.Revit.Proxy.UI.TemporaryGraphicsCommandDataProxy pProxyObj)
    {
        if (pPublicObj == null)
            pProxyObj = null;
        else
            pProxyObj = pPublicObj.getProxy();
    }

    /// <summary>
    /// Public temporary graphics command data is produced by the runtime map's creator for this
    /// proxy. The caller should initialise the ref argument if it needs a definite value when no
    /// creator is registered.
    /// </summary>
    internal static void TemporaryGraphicsCommandDataToPublic(Autodesk.Revit.Proxy.UI.TemporaryGraphicsCommandDataProxy pProxyObj, ref Autodesk.Revit.UI.TemporaryGraphicsCommandData pPublicObj)
    {
        if (pProxyObj == null)
            pPublicObj = null;
        else
        {
            PublicAPICreator d = PublicAPIRuntimeMap.getPublicAPICreator(pProxyObj);
            if (d != null)
                pPublicObj = d(pProxyObj) as Autodesk.Revit.UI.TemporaryGraphicsCommandData;
        }
    }

    /// <summary>
    /// Maps public view sheet set UI data to its proxy through getProxy, with null passing through
    /// as null.
    /// </summary>
    internal static void ViewSheetSetUIDataToProxy(Autodesk.Revit.UI.ViewSheetSetUIData pPublicObj, ref Autodesk.Revit.Proxy.UI.ViewSheetSetUIDataProxy pProxyObj)
    {
        if (pPublicObj == null)
            pProxyObj = null;
        else
            pProxyObj = pPublicObj.getProxy();
    }

    /// <summary>
    /// Obtains the public view sheet set UI data for a proxy. A creator whose output is not
    /// ViewSheetSetUIData makes the result null rather than raising an error.
    /// </summary>
    internal static void ViewSheetSetUIDataToPublic(Autodesk.Revit.Proxy.UI.ViewSheetSetUIDataProxy pProxyObj, ref Autodesk.Revit.UI.ViewSheetSetUIData pPublicObj)
    {
        if (pProxyObj == null)
            pPublicObj = null;
        else
        {
            PublicAPICreator d = PublicAPIRuntimeMap.getPublicAPICreator(pProxyObj);
            if (d != null)
                pPublicObj = d(pProxyObj) as Autodesk.Revit.UI.ViewSheetSetUIData;
        }
    }

    /// <summary>
    /// Hands out the application proxy that sits behind a public Application object, or null for a
    /// null Application.
    /// </summary>
    internal static void ApplicationToProxy(Autodesk.Revit.ApplicationServices.Application pPublicObj, ref Autodesk.Revit.Proxy.ApplicationServices.ApplicationProxy pProxyObj)
    {
        if (pPublicObj == null)
            pProxyObj = null;
        else
            pProxyObj = pPublicObj.getProxy();
    }

    /// <summary>
    /// Wraps an application proxy as a public Application using the runtime map's creator. With no
    /// creator, the caller's existing reference is kept.
    /// </summary>
    internal static void ApplicationToPublic(Autodesk.Revit.Proxy.ApplicationServices.ApplicationProxy pProxyObj, ref Autodesk.Revit.ApplicationServices.Application pPublicObj)
    {
        if (pProxyObj == null)
            pPublicObj = null;
        else
        {
            PublicAPICreator d = PublicAPIRuntimeMap.getPublicAPICreator(pProxyObj);
            if (d != null)
                pPublicObj = d(pProxyObj) as Autodesk.Revit.ApplicationServices.Application;
        }
    }

    /// <summary>
    /// Passes both arguments straight to nit, with the output by reference so nit can assign it. No
    /// null check is done here, and tag is not forwarded.
    /// </summary>
    internal static void ReferenceToPublic(Autodesk.Revit.Proxy.DB.ReferenceProxy pProxyObj, ref Autodesk.Revit.DB.Reference pPublicObj, _api_publictype_tag_commontype tag)
    {
        nit(pProxyObj, ref pPublicObj);
    }

    /// <summary>
    /// Unlike the plain ToProxy methods, this one narrows getProxy's result with as. That means
    /// getProxy is declared with a broader type, and a proxy that is not a ReferenceProxy becomes
    /// null.
    /// </summary>
    internal static void ReferenceToProxy(Autodesk.Revit.DB.Reference pPublicObj, ref Autodesk.Revit.Proxy.DB.ReferenceProxy pProxyObj, _api_publictype_tag_commontype tag)
    {
        if (pPublicObj == null)
            pProxyObj = null;
        else
            pProxyObj = pPublicObj.getProxy() as Autodesk.Revit.Proxy.DB.ReferenceProxy;
    }

    /// <summary>
    /// Turns an updater id proxy into a public UpdaterId through the runtime map's creator. Null
    /// maps to null, and a missing creator leaves the output unchanged.
    /// </summary>
    internal static void UpdaterIdToPublic(Autodesk.Revit.Proxy.DB.UpdaterIdProxy pProxyObj, ref Autodesk.Revit.DB.UpdaterId pPublicObj)
    {
        if (pProxyObj == null)
            pPublicObj = null;
        else
        {
            PublicAPICreator d = PublicAPIRuntimeMap.getPublicAPICreator(pProxyObj);
            if (d != null)
                pPublicObj = d(pProxyObj) as Autodesk.Revit.DB.UpdaterId;
        }
    }

    /// <summary>
    /// Returns the proxy of a public UpdaterId. The assignment compiles without a cast, so getProxy
    /// is already typed as UpdaterIdProxy or a type that converts implicitly to it.
    /// </summary>
    internal static void UpdaterIdToProxy(Autodesk.Revit.DB.UpdaterId pPublicObj, ref Autodesk.Revit.Proxy.DB.UpdaterIdProxy pProxyObj)
    {
        if (pPublicObj == null)
            pProxyObj = null;
        else
            pProxyObj = pPublicObj.getProxy();
    }

    /// <summary>
    /// Produces public pipe fitting and accessory data from its proxy. The as cast keeps a
    /// mismatched creator result from throwing by storing null.
    /// </summary>
    internal static void PipeFittingAndAccessoryDataToPublic(Autodesk.Revit.Proxy.DB.Plumbing.PipeFittingAndAccessoryDataProxy pProxyObj, ref Autodesk.Revit.DB.Plumbing.PipeFittingAndAccessoryData pPublicObj)
    {
        if (pProxyObj == null)
            pPublicObj = null;
        else
        {
            PublicAPICreator d = PublicAPIRuntimeMap.getPublicAPICreator(pProxyObj);
            if (d != null)
                pPublicObj = d(pProxyObj) as Autodesk.Revit.DB.Plumbing.PipeFittingAndAccessoryData;
        }
    }

    /// <summary>
    /// Forwards the item proxy and the by-reference output to niv. The conversion rules, including
    /// what happens on null, are whatever niv applies, because this method adds no checks.
    /// </summary>
    internal static void PipeFittingPressureDropUIDataItemToPublic(Autodesk.Revit.Proxy.UI.Plumbing.PipeFittingAndAccessoryPressureDropUIDataItemProxy pProxyObj, ref Autodesk.Revit.UI.Plumbing.PipeFittingAndAccessoryPressureDropUIDataItem pPublicObj, _api_publictype_tag_commontype tag)
    {
        niv(pProxyObj, ref pPublicObj);
    }

    /// <summary>
    /// Narrows getProxy's result with as, so a point cloud type whose proxy is not a
    /// PointCloudTypeProxy yields null rather than an invalid cast exception.
    /// </summary>
    internal static void PointCloudTypeToProxy(Autodesk.Revit.DB.PointCloudType pPublicObj, ref Autodesk.Revit.Proxy.DB.PointCloudTypeProxy pProxyObj)
    {
        if (pPublicObj == null)
            pProxyObj = null;
        else
            pProxyObj = pPublicObj.getProxy() as Autodesk.Revit.Proxy.DB.PointCloudTypeProxy;
    }

    /// <summary>
    /// Same narrowing as PointCloudTypeToProxy, but for point cloud instances: a non-matching proxy
    /// type produces null.
    /// </summary>
    internal static void PointCloudInstanceToProxy(Autodesk.Revit.DB.PointCloudInstance pPublicObj, ref Autodesk.Revit.Proxy.DB.PointCloudInstanceProxy pProxyObj)
    {
        if (pPublicObj == null)
            pProxyObj = null;
        else
            pProxyObj = pPublicObj.getProxy() as Autodesk.Revit.Proxy.DB.PointCloudInstanceProxy;
    }

    /// <summary>
    /// Delegates to niw, passing the project browser item proxy and the output by reference. This
    /// method performs no null test of its own.
    /// </summary>
    internal static void ProjectBrowserItemInfoToPublic(Autodesk.Revit.Proxy.UI.ProjectBrowserItemInfoProxy pProxyObj, ref Autodesk.Revit.UI.ProjectBrowserItemInfo pPublicObj, _api_publictype_tag_commontype tag)
    {
        niw(pProxyObj, ref pPublicObj);
    }

    /// <summary>
    /// Project browser options proxies become public objects through the runtime map's creator.
    /// Both null input and a mismatched creator result give null.
    /// </summary>
    internal static void ProjectBrowserOptionsToPublic(Autodesk.Revit.Proxy.UI.ProjectBrowserOptionsProxy pProxyObj, ref Autodesk.Revit.UI.ProjectBrowserOptions pPublicObj)
    {
        if (pProxyObj == null)
            pPublicObj = null;
        else
        {
            PublicAPICreator d = PublicAPIRuntimeMap.getPublicAPICreator(pProxyObj);
            if (d != null)
                pPublicObj = d(pProxyObj) as Autodesk.Revit.UI.ProjectBrowserOptions;
        }
    }

    /// <summary>
    /// Returns the proxy behind public family instance placement options, or null when no options
    /// object is given.
    /// </summary>
    internal static void PromptForFamilyInstancePlacementOptionsToProxy(Autodesk.Revit.UI.PromptForFamilyInstancePlacementOptions pPublicObj, ref Autodesk.Revit.Proxy.UI.PromptForFamilyInstancePlacementOptionsProxy pProxyObj)
    {
        if (pPublicObj == null)
            pProxyObj = null;
        else
            pProxyObj = pPublicObj.getProxy();
    }

    /// <summary>
    /// Hands the file info proxy and the by-reference output to nix without checking either value
    /// first.
    /// </summary>
    internal static void RevitFileInfoToPublic(Autodesk.Revit.Proxy.UI.RevitFileInfoProxy pProxyObj, ref Autodesk.Revit.UI.RevitFileInfo pPublicObj, _api_publictype_tag_commontype tag)
    {
        nix(pProxyObj, ref pPublicObj);
    }

    /// <summary>
    /// Converts a public link load result into its proxy with getProxy. The tag argument is
    /// accepted but the body ignores it, so the result is the same whatever tag is passed.
    /// </summary>
    internal static void LinkLoadResultToProxy(Autodesk.Revit.DB.LinkLoadResult pPublicObj, ref Autodesk.Revit.Proxy.DB.LinkLoadResultProxy pProxyObj, _api_publictype_tag_commontype tag)
    {
        if (pPublicObj == null)
            pProxyObj = null;
        else
            pProxyObj = pPublicObj.getProxy();
    }

    /// <summary>
    /// Selection UI options are looked up through the runtime map. An output that was non-null
    /// before the call stays as it was if no creator exists for the proxy.
    /// </summary>
    internal static void SelectionUIOptionsToPublic(Autodesk.Revit.Proxy.UI.SelectionUIOptionsProxy pProxyObj, ref Autodesk.Revit.UI.SelectionUIOptions pPublicObj)
    {
        if (pProxyObj == null)
            pPublicObj = null;
        else
        {
            PublicAPICreator d = PublicAPIRuntimeMap.getPublicAPICreator(pProxyObj);
            if (d != null)
                pPublicObj = d(pProxyObj) as Autodesk.Revit.UI.SelectionUIOptions;
        }
    }

    /// <summary>
    /// Returns the proxy of any public Element. FamilySymbolToProxy and ElementTypeToProxy handle
    /// narrower element kinds and narrow their results with as.
    /// </summary>
    internal static void ElementToProxy(Autodesk.Revit.DB.Element pPublicObj, ref Autodesk.Revit.Proxy.DB.ElementProxy pProxyObj)
    {
        if (pPublicObj == null)
            pProxyObj = null;
        else
            pProxyObj = pPublicObj.getProxy();
    }

    /// <summary>
    /// Turns a point proxy into a public XYZ. Example: a null proxy with pPublicObj already holding
    /// an XYZ leaves pPublicObj null after the call.
    /// </summary>
    internal static void XYZProxyToPublic(Autodesk.Revit.Proxy.DB.XYZProxy pProxyObj, ref Autodesk.Revit.DB.XYZ pPublicObj)
    {
        if (pProxyObj == null)
            pPublicObj = null;
        else
        {
            PublicAPICreator d = PublicAPIRuntimeMap.getPublicAPICreator(pProxyObj);
            if (d != null)
                pPublicObj = d(pProxyObj) as Autodesk.Revit.DB.XYZ;
        }
    }

    /// <summary>
    /// Outline proxies are wrapped by the creator registered for them in the runtime map, and the
    /// result is narrowed to Outline with as.
    /// </summary>
    internal static void OutlineToPublic(Autodesk.Revit.Proxy.DB.OutlineProxy pProxyObj, ref Autodesk.Revit.DB.Outline pPublicObj)
    {
        if (pProxyObj == null)
            pPublicObj = null;
        else
        {
            PublicAPICreator d = PublicAPIRuntimeMap.getPublicAPICreator(pProxyObj);
            if (d != null)
                pPublicObj = d(pProxyObj) as Autodesk.Revit.DB.Outline;
        }
    }

    /// <summary>
    /// Reverse of XYZProxyToPublic: the public XYZ supplies its proxy through getProxy, and null
    /// stays null.
    /// </summary>
    internal static void XYZToProxy(Autodesk.Revit.DB.XYZ pPublicObj, ref Autodesk.Revit.Proxy.DB.XYZProxy pProxyObj)
    {
        if (pPublicObj == null)
            pProxyObj = null;
        else
            pProxyObj = pPublicObj.getProxy();
    }

    /// <summary>
    /// Creates a public Plane for a plane proxy. The output is left alone when the runtime map has
    /// no creator for that proxy.
    /// </summary>
    internal static void PlaneToPublic(Autodesk.Revit.Proxy.DB.PlaneProxy pProxyObj, ref Autodesk.Revit.DB.Plane pPublicObj)
    {
        if (pProxyObj == null)
            pPublicObj = null;
        else
        {
            PublicAPICreator d = PublicAPIRuntimeMap.getPublicAPICreator(pProxyObj);
            if (d != null)
                pPublicObj = d(pProxyObj) as Autodesk.Revit.DB.Plane;
        }
    }

    /// <summary>
    /// Narrows getProxy's result with as, so a table view whose proxy is not a TableViewProxy
    /// yields null.
    /// </summary>
    internal static void TableViewToProxy(Autodesk.Revit.DB.TableView pPublicObj, ref Autodesk.Revit.Proxy.DB.TableViewProxy pProxyObj)
    {
        if (pPublicObj == null)
            pProxyObj = null;
        else
            pProxyObj = pPublicObj.getProxy() as Autodesk.Revit.Proxy.DB.TableViewProxy;
    }

    /// <summary>
    /// Gets public text editor options for a proxy by calling the creator delegate from the runtime
    /// map. A result of another type becomes null.
    /// </summary>
    internal static void TextEditorOptionsToPublic(Autodesk.Revit.Proxy.UI.TextEditorOptionsProxy pProxyObj, ref Autodesk.Revit.UI.TextEditorOptions pPublicObj)
    {
        if (pProxyObj == null)
            pPublicObj = null;
        else
        {
            PublicAPICreator d = PublicAPIRuntimeMap.getPublicAPICreator(pProxyObj);
            if (d != null)
                pPublicObj = d(pProxyObj) as Autodesk.Revit.UI.TextEditorOptions;
        }
    }

    /// <summary>
    /// Wraps a UI document proxy as a public UIDocument. Null in gives null out, and no creator
    /// means the caller's previous reference is kept.
    /// </summary>
    internal static void UIDocumentToPublic(Autodesk.Revit.Proxy.UI.UIDocumentProxy pProxyObj, ref Autodesk.Revit.UI.UIDocument pPublicObj)
    {
        if (pProxyObj == null)
            pPublicObj = null;
        else
        {
            PublicAPICreator d = PublicAPIRuntimeMap.getPublicAPICreator(pProxyObj);
            if (d != null)
                pPublicObj = d(pProxyObj) as Autodesk.Revit.UI.UIDocument;
        }
    }

    /// <summary>
    /// Returns the proxy behind a public ModelPath, or null.
    /// </summary>
    internal static void ModelPathToProxy(Autodesk.Revit.DB.ModelPath pPublicObj, ref Autodesk.Revit.Proxy.DB.ModelPathProxy pProxyObj)
    {
        if (pPublicObj == null)
            pProxyObj = null;
        else
            pProxyObj = pPublicObj.getProxy();
    }

    /// <summary>
    /// Returns the proxy behind public OpenOptions, or null. Like the other unnarrowed ToProxy
    /// methods, it relies on getProxy already having the proxy's type.
    /// </summary>
    internal static void OpenOptionsToProxy(Autodesk.Revit.DB.OpenOptions pPublicObj, ref Autodesk.Revit.Proxy.DB.OpenOptionsProxy pProxyObj)
    {
        if (pPublicObj == null)
            pProxyObj = null;
        else
            pProxyObj = pPublicObj.getProxy();
    }

    /// <summary>
    /// Converts a view activating event argument proxy into the public event args type using the
    /// runtime map's creator and an as cast.
    /// </summary>
    internal static void ViewActivatingEventArgsToPublic(Autodesk.Revit.Proxy.UI.Events.ViewActivatingEventArgsProxy pProxyObj, ref Autodesk.Revit.UI.Events.ViewActivatingEventArgs pPublicObj)
    {
        if (pProxyObj == null)
            pPublicObj = null;
        else
        {
            PublicAPICreator d = PublicAPIRuntimeMap.getPublicAPICreator(pProxyObj);
            if (d != null)
                pPublicObj = d(pProxyObj) as Autodesk.Revit.UI.Events.ViewActivatingEventArgs;
        }
    }

    /// <summary>
    /// Untyped form of the ToPublic pattern. Because there is no as cast, whatever object the
    /// creator returns is stored as is, and callers must check or cast it themselves.
    /// </summary>
    internal static void ObjectToPublic(object pProxyObj, ref object pPublicObj)
    {
        if (pProxyObj == null)
            pPublicObj = null;
        else
        {
            PublicAPICreator d = PublicAPIRuntimeMap.getPublicAPICreator(pProxyObj);
            // A creator is still required. Without one, pPublicObj keeps its incoming value,
            // exactly as in the typed conversions.
            if (d != null)
                pPublicObj = d(pProxyObj);
        }
    }

    /// <summary>
    /// Converts a view activated event argument proxy. The three outcomes (null, unchanged,
    /// created) match ViewActivatingEventArgsToPublic.
    /// </summary>
    internal static void ViewActivatedEventArgsToPublic(Autodesk.Revit.Proxy.UI.Events.ViewActivatedEventArgsProxy pProxyObj, ref Autodesk.Revit.UI.Events.ViewActivatedEventArgs pPublicObj)
    {
        if (pProxyObj == null)
            pPublicObj = null;
        else
        {
            PublicAPICreator d = PublicAPIRuntimeMap.getPublicAPICreator(pProxyObj);
            if (d != null)
                pPublicObj = d(pProxyObj) as Autodesk.Revit.UI.Events.ViewActivatedEventArgs;
        }
    }

    /// <summary>
    /// Builds public dialog box showing event args from the proxy. If the creator returns some
    /// other type, the as cast makes the result null.
    /// </summary>
    internal static void DialogBoxShowingEventArgsToPublic(Autodesk.Revit.Proxy.UI.Events.DialogBoxShowingEventArgsProxy pProxyObj, ref Autodesk.Revit.UI.Events.DialogBoxShowingEventArgs pPublicObj)
    {
        if (pProxyObj == null)
            pPublicObj = null;
        else
        {
            PublicAPICreator d = PublicAPIRuntimeMap.getPublicAPICreator(pProxyObj);
            if (d != null)
                pPublicObj = d(pProxyObj) as Autodesk.Revit.UI.Events.DialogBoxShowingEventArgs;
        }
    }

    /// <summary>
    /// Public formula editing event args come from the runtime map's creator for the given proxy,
    /// and a null proxy always gives null.
    /// </summary>
    internal static void FormulaEditingEventArgsToPublic(Autodesk.Revit.Proxy.UI.Events.FormulaEditingEventArgsProxy pProxyObj, ref Autodesk.Revit.UI.Events.FormulaEditingEventArgs pPublicObj)
    {
        if (pProxyObj == null)
            pPublicObj = null;
        else
        {
            PublicAPICreator d = PublicAPIRuntimeMap.getPublicAPICreator(pProxyObj);
            if (d != null)
                pPublicObj = d(pProxyObj) as Autodesk.Revit.UI.Events.FormulaEditingEventArgs;
        }
    }

    /// <summary>
    /// Converts an idling event args proxy. If the map has no creator for it, the ref output is not
    /// assigned.
    /// </summary>
    internal static void IdlingEventArgsToPublic(Autodesk.Revit.Proxy.UI.Events.IdlingEventArgsProxy pProxyObj, ref Autodesk.Revit.UI.Events.IdlingEventArgs pPublicObj)
    {
        if (pProxyObj == null)
            pPublicObj = null;
        else
        {
            PublicAPICreator d = PublicAPIRuntimeMap.getPublicAPICreator(pProxyObj);
            if (d != null)
                pPublicObj = d(pProxyObj) as Autodesk.Revit.UI.Events.IdlingEventArgs;
        }
    }

    /// <summary>
    /// Produces public application closing event args from the proxy through the runtime map,
    /// narrowing with as.
    /// </summary>
    internal static void ApplicationClosingEventArgsToPublic(Autodesk.Revit.Proxy.UI.Events.ApplicationClosingEventArgsProxy pProxyObj, ref Autodesk.Revit.UI.Events.ApplicationClosingEventArgs pPublicObj)
    {
        if (pProxyObj == null)
            pPublicObj = null;
        else
        {
            PublicAPICreator d = PublicAPIRuntimeMap.getPublicAPICreator(pProxyObj);
            if (d != null)
                pPublicObj = d(pProxyObj) as Autodesk.Revit.UI.Events.ApplicationClosingEventArgs;
        }
    }

    /// <summary>
    /// Wraps an options dialog event args proxy. Null in always produces null out.
    /// </summary>
    internal static void DisplayingOptionsDialogEventArgsToPublic(Autodesk.Revit.Proxy.UI.Events.DisplayingOptionsDialogEventArgsProxy pProxyObj, ref Autodesk.Revit.UI.Events.DisplayingOptionsDialogEventArgs pPublicObj)
    {
        if (pProxyObj == null)
            pPublicObj = null;
        else
        {
            PublicAPICreator d = PublicAPIRuntimeMap.getPublicAPICreator(pProxyObj);
            if (d != null)
                pPublicObj = d(pProxyObj) as Autodesk.Revit.UI.Events.DisplayingOptionsDialogEventArgs;
        }
    }

    /// <summary>
    /// Converts a dockable frame visibility change proxy. If the creator's result is not of the
    /// expected public type, the output is null.
    /// </summary>
    internal static void DockableFrameVisibilityChangedEventArgsToPublic(Autodesk.Revit.Proxy.UI.Events.DockableFrameVisibilityChangedEventArgsProxy pProxyObj, ref Autodesk.Revit.UI.Events.DockableFrameVisibilityChangedEventArgs pPublicObj)
    {
        if (pProxyObj == null)
            pPublicObj = null;
        else
        {
            PublicAPICreator d = PublicAPIRuntimeMap.getPublicAPICreator(pProxyObj);
            if (d != null)
                pPublicObj = d(pProxyObj) as Autodesk.Revit.UI.Events.DockableFrameVisibilityChangedEventArgs;
        }
    }

    /// <summary>
    /// Converts a dockable frame focus change proxy through the same creator lookup as the
    /// visibility variant.
    /// </summary>
    internal static void DockableFrameFocusChangedEventArgsToPublic(Autodesk.Revit.Proxy.UI.Events.DockableFrameFocusChangedEventArgsProxy pProxyObj, ref Autodesk.Revit.UI.Events.DockableFrameFocusChangedEventArgs pPublicObj)
    {
        if (pProxyObj == null)
            pPublicObj = null;
        else
        {
            PublicAPICreator d = PublicAPIRuntimeMap.getPublicAPICreator(pProxyObj);
            if (d != null)
                pPublicObj = d(pProxyObj) as Autodesk.Revit.UI.Events.DockableFrameFocusChangedEventArgs;
        }
    }

    /// <summary>
    /// Produces public fabrication part browser change event args. When no creator is registered,
    /// the caller's existing value is kept.
    /// </summary>
    internal static void FabricationPartBrowserChangedEventArgsToPublic(Autodesk.Revit.Proxy.UI.Events.FabricationPartBrowserChangedEventArgsProxy pProxyObj, ref Autodesk.Revit.UI.Events.FabricationPartBrowserChangedEventArgs pPublicObj)
    {
        if (pProxyObj == null)
            pPublicObj = null;
        else
        {
            PublicAPICreator d = PublicAPIRuntimeMap.getPublicAPICreator(pProxyObj);
            if (d != null)
                pPublicObj = d(pProxyObj) as Autodesk.Revit.UI.Events.FabricationPartBrowserChangedEventArgs;
        }
    }

    /// <summary>
    /// Public external data manager change event args come from the creator the runtime map returns
    /// for this proxy.
    /// </summary>
    internal static void ExternalDataManagerChangedEventArgsToPublic(Autodesk.Revit.Proxy.UI.Events.ExternalDataManagerChangedEventArgsProxy pProxyObj, ref Autodesk.Revit.UI.Events.ExternalDataManagerChangedEventArgs pPublicObj)
    {
        if (pProxyObj == null)
            pPublicObj = null;
        else
        {
            PublicAPICreator d = PublicAPIRuntimeMap.getPublicAPICreator(pProxyObj);
            if (d != null)
                pPublicObj = d(pProxyObj) as Autodesk.Revit.UI.Events.ExternalDataManagerChangedEventArgs;
        }
    }

    /// <summary>
    /// Converts the proxy raised before project standards are transferred into its public event
    /// args.
    /// </summary>
    internal static void TransferringProjectStandardsEventArgsToPublic(Autodesk.Revit.Proxy.UI.Events.TransferringProjectStandardsEventArgsProxy pProxyObj, ref Autodesk.Revit.UI.Events.TransferringProjectStandardsEventArgs pPublicObj)
    {
        if (pProxyObj == null)
            pPublicObj = null;
        else
        {
            PublicAPICreator d = PublicAPIRuntimeMap.getPublicAPICreator(pProxyObj);
            if (d != null)
                pPublicObj = d(pProxyObj) as Autodesk.Revit.UI.Events.TransferringProjectStandardsEventArgs;
        }
    }

    /// <summary>
    /// Converts the proxy for the completed transfer of project standards. Null handling and the as
    /// cast are the same as in the transferring variant.
    /// </summary>
    internal static void TransferredProjectStandardsEventArgsToPublic(Autodesk.Revit.Proxy.UI.Events.TransferredProjectStandardsEventArgsProxy pProxyObj, ref Autodesk.Revit.UI.Events.TransferredProjectStandardsEventArgs pPublicObj)
    {
        if (pProxyObj == null)
            pPublicObj = null;
        else
        {
            PublicAPICreator d = PublicAPIRuntimeMap.getPublicAPICreator(pProxyObj);
            if (d != null)
                pPublicObj = d(pProxyObj) as Autodesk.Revit.UI.Events.TransferredProjectStandardsEventArgs;
        }
    }

    /// <summary>
    /// Selection change event args are created from the proxy through the runtime map. A mismatched
    /// creator result becomes null.
    /// </summary>
    internal static void SelectionChangedEventArgsToPublic(Autodesk.Revit.Proxy.UI.Events.SelectionChangedEventArgsProxy pProxyObj, ref Autodesk.Revit.UI.Events.SelectionChangedEventArgs pPublicObj)
    {
        if (pProxyObj == null)
            pPublicObj = null;
        else
        {
            PublicAPICreator d = PublicAPIRuntimeMap.getPublicAPICreator(pProxyObj);
            if (d != null)
                pPublicObj = d(pProxyObj) as Autodesk.Revit.UI.Events.SelectionChangedEventArgs;
        }
    }

    /// <summary>
    /// Converts a theme change event args proxy. With no creator found, nothing is written to
    /// pPublicObj.
    /// </summary>
    internal static void ThemeChangedEventArgsToPublic(Autodesk.Revit.Proxy.UI.Events.ThemeChangedEventArgsProxy pProxyObj, ref Autodesk.Revit.UI.Events.ThemeChangedEventArgs pPublicObj)
    {
        if (pProxyObj == null)
            pPublicObj = null;
        else
        {
            PublicAPICreator d = PublicAPIRuntimeMap.getPublicAPICreator(pProxyObj);
            if (d != null)
                pPublicObj = d(pProxyObj) as Autodesk.Revit.UI.Events.ThemeChangedEventArgs;
        }
    }

    /// <summary>
    /// Wraps a user interface options change proxy as public event args using the runtime map's
    /// creator.
    /// </summary>
    internal static void UserInterfaceOptionsChangedEventArgsToPublic(Autodesk.Revit.Proxy.UI.Events.UserInterfaceOptionsChangedEventArgsProxy pProxyObj, ref Autodesk.Revit.UI.Events.UserInterfaceOptionsChangedEventArgs pPublicObj)
    {
        if (pProxyObj == null)
            pPublicObj = null;
        else
        {
            PublicAPICreator d = PublicAPIRuntimeMap.getPublicAPICreator(pProxyObj);
            if (d != null)
                pPublicObj = d(pProxyObj) as Autodesk.Revit.UI.Events.UserInterfaceOptionsChangedEventArgs;
        }
    }

    /// <summary>
    /// Converts a recent-pin status change proxy. A null proxy always resets the output to null.
    /// </summary>
    internal static void RecentPinStatusChangedEventArgsToPublic(Autodesk.Revit.Proxy.UI.Events.RecentPinStatusChangedEventArgsProxy pProxyObj, ref Autodesk.Revit.UI.Events.RecentPinStatusChangedEventArgs pPublicObj)
    {
        if (pProxyObj == null)
            pPublicObj = null;
        else
        {
            PublicAPICreator d = PublicAPIRuntimeMap.getPublicAPICreator(pProxyObj);
            if (d != null)
                pPublicObj = d(pProxyObj) as Autodesk.Revit.UI.Events.RecentPinStatusChangedEventArgs;
        }
    }

    /// <summary>
    /// Builds public project visibility options change event args through the creator lookup and an
    /// as cast.
    /// </summary>
    internal static void ProjectVisibilityOptionsChangedEventArgsToPublic(Autodesk.Revit.Proxy.UI.Events.ProjectVisibilityOptionsChangedEventArgsProxy pProxyObj, ref Autodesk.Revit.UI.Events.ProjectVisibilityOptionsChangedEventArgs pPublicObj)
    {
        if (pProxyObj == null)
            pPublicObj = null;
        else
        {
            PublicAPICreator d = PublicAPIRuntimeMap.getPublicAPICreator(pProxyObj);
            if (d != null)
                pPublicObj = d(pProxyObj) as Autodesk.Revit.UI.Events.ProjectVisibilityOptionsChangedEventArgs;
        }
    }

    /// <summary>
    /// Converts a macro update event args proxy. This is the last ToPublic method here, and it has
    /// the same three outcomes as the others.
    /// </summary>
    internal static void MacroUpdatedEventArgsToPublic(Autodesk.Revit.Proxy.UI.Events.MacroUpdatedEventArgsProxy pProxyObj, ref Autodesk.Revit.UI.Events.MacroUpdatedEventArgs pPublicObj)
    {
        if (pProxyObj == null)
            pPublicObj = null;
        else
        {
            PublicAPICreator d = PublicAPIRuntimeMap.getPublicAPICreator(pProxyObj);
            if (d != null)
                pPublicObj = d(pProxyObj) as Autodesk.Revit.UI.Events.MacroUpdatedEventArgs;
        }
    }

    /// <summary>
    /// Narrows the element's proxy with as, so a family symbol whose getProxy result is not a
    /// FamilySymbolProxy gives null.
    /// </summary>
    internal static void FamilySymbolToProxy(Autodesk.Revit.DB.FamilySymbol pPublicObj, ref Autodesk.Revit.Proxy.DB.FamilySymbolProxy pProxyObj)
    {
        if (pPublicObj == null)
            pProxyObj = null;
        else
            pProxyObj = pPublicObj.getProxy() as Autodesk.Revit.Proxy.DB.FamilySymbolProxy;
    }

    /// <summary>
    /// Narrows the element type's proxy with as. A mismatched proxy type yields null instead of an
    /// exception.
    /// </summary>
    internal static void ElementTypeToProxy(Autodesk.Revit.DB.ElementType pPublicObj, ref Autodesk.Revit.Proxy.DB.ElementTypeProxy pProxyObj)
    {
        if (pPublicObj == null)
            pProxyObj = null;
        else
            pProxyObj = pPublicObj.getProxy() as Autodesk.Revit.Proxy.DB.ElementTypeProxy;
    }

    /// <summary>
    /// Returns the proxy of public save-as UI options, or null when no options object is given.
    /// </summary>
    internal static void UISaveAsOptionsToProxy(Autodesk.Revit.UI.UISaveAsOptions pPublicObj, ref Autodesk.Revit.Proxy.UI.UISaveAsOptionsProxy pProxyObj)
    {
        if (pPublicObj == null)
            pProxyObj = null;
        else
            pProxyObj = pPublicObj.getProxy();
    }

    /// <summary>
    /// Gives back the proxy of a public fabrication service button through getProxy.
    /// </summary>
    internal static void FabricationServiceButtonToProxy(Autodesk.Revit.DB.FabricationServiceButton pPublicObj, ref Autodesk.Revit.Proxy.DB.FabricationServiceButtonProxy pProxyObj)
    {
        if (pPublicObj == null)
            pProxyObj = null;
        else
            pProxyObj = pPublicObj.getProxy();
    }

    /// <summary>
    /// Gives back the proxy of a public fabrication item file, mapping null to null.
    /// </summary>
    internal static void FabricationItemFileToProxy(Autodesk.Revit.DB.FabricationItemFile pPublicObj, ref Autodesk.Revit.Proxy.DB.FabricationItemFileProxy pProxyObj)
    {
        if (pPublicObj == null)
            pProxyObj = null;
        else
            pProxyObj = pPublicObj.getProxy();
    }

    /// <summary>
    /// Returns the proxy for public format options. No cast is needed because getProxy's type
    /// already matches.
    /// </summary>
    internal static void FormatOptionsToProxy(Autodesk.Revit.DB.FormatOptions pPublicObj, ref Autodesk.Revit.Proxy.DB.FormatOptionsProxy pProxyObj)
    {
        if (pPublicObj == null)
            pProxyObj = null;
        else
            pProxyObj = pPublicObj.getProxy();
    }

    /// <summary>
    /// Returns the part size map's proxy via getProxy. As in LinkLoadResultToProxy, the tag
    /// argument has no effect on the result.
    /// </summary>
    internal static void FabricationPartSizeMapToProxy(Autodesk.Revit.DB.Fabrication.FabricationPartSizeMap pPublicObj, ref Autodesk.Revit.Proxy.DB.Fabrication.FabricationPartSizeMapProxy pProxyObj, _api_publictype_tag_commontype tag)
    {
        if (pPublicObj == null)
            pProxyObj = null;
        else
            pProxyObj = pPublicObj.getProxy();
    }
}
