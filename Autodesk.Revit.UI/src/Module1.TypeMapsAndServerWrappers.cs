/*
 * Links public UI API types with their proxy types, and converts two callback interfaces between
 * their public and proxy forms. Each Register...Map method passes a public type and its proxy type
 * to PublicAPITypeMap.registerPublicTypeMap. The matching ..._Creator methods build that public
 * type around a proxy object handed in as object. Ensure...Wrapper methods call create on one
 * interface wrapper creator, and their ...Ptr forms make the same call and return the pointer they
 * were given. The Convert methods move custom field properties and parameter-definition external
 * button providers across the public/proxy boundary, unwrapping an existing wrapper where
 * possible. This part of the class holds no fields or shared state.
 */
using System;
using Autodesk.Revit.DB;
using Autodesk.Revit.Proxy.DB;
using Autodesk.Revit.Proxy.UI;
using Autodesk.Revit.Proxy.UI.Electrical;
using Autodesk.Revit.Proxy.UI.Events;
using Autodesk.Revit.Proxy.UI.Mechanical;
using Autodesk.Revit.Proxy.UI.Plumbing;
using Autodesk.Revit.Proxy.UI.Selection;
using Autodesk.Revit.UI;
using Autodesk.Revit.UI.Electrical;
using Autodesk.Revit.UI.Events;
using Autodesk.Revit.UI.Mechanical;
using Autodesk.Revit.UI.Plumbing;
using bk;

#nullable disable
internal partial class Module1
{
  /// <summary>
  /// Registers DocTranslateUIUtil against DocTranslateUIUtilProxy. Unlike the dockable pane and
  /// event-args types below, it has no _Creator method beside it in this file.
  /// </summary>
  internal static void RegisterDocTranslateUIUtilMap()
  {
    // Argument order matters: the public type goes first and the proxy type second, so swapping
    // them would record the pair backwards.
    Type registeredProxyCtorType = typeof (DocTranslateUIUtilProxy);
    PublicAPITypeMap.registerPublicTypeMap(typeof (DocTranslateUIUtil), registeredProxyCtorType);
  }

  /// <summary>
  /// Builds a public DockableFrameFocusChangedEventArgs around pProxy. The argument is passed on
  /// without a cast, so the constructor decides what it accepts. Returning object gives every
  /// creator in this file the same object-to-object shape.
  /// </summary>
  internal static 
  #nullable enable
  object DockableFrameFocusChangedEventArgs_DockableFrameFocusChangedEventArgsProxy_Creator(object 
  #nullable disable
  pProxy)
  {
    return (object) new DockableFrameFocusChangedEventArgs(pProxy);
  }

  /// <summary>
  /// Pairs DockableFrameFocusChangedEventArgs with its proxy type. The creator above builds
  /// instances of the same public type.
  /// </summary>
  internal static void RegisterDockableFrameFocusChangedEventArgsMap()
  {
    Type registeredProxyCtorType = typeof (DockableFrameFocusChangedEventArgsProxy);
    PublicAPITypeMap.registerPublicTypeMap(typeof (DockableFrameFocusChangedEventArgs), registeredProxyCtorType);
  }

  /// <summary>
  /// Wraps pProxy in a new DockableFrameVisibilityChangedEventArgs. Each call makes a new public
  /// object, even when the same proxy is passed twice.
  /// </summary>
  internal static 
  #nullable enable
  object DockableFrameVisibilityChangedEventArgs_DockableFrameVisibilityChangedEventArgsProxy_Creator(
  #nullable disable
  object pProxy)
  {
    return (object) new DockableFrameVisibilityChangedEventArgs(pProxy);
  }

  /// <summary>
  /// Records the visibility-changed event args pairing used by the creator above.
  /// </summary>
  internal static void RegisterDockableFrameVisibilityChangedEventArgsMap()
  {
    Type registeredProxyCtorType = typeof (DockableFrameVisibilityChangedEventArgsProxy);
    PublicAPITypeMap.registerPublicTypeMap(typeof (DockableFrameVisibilityChangedEventArgs), registeredProxyCtorType);
  }

  /// <summary>
  /// Same creator shape as the others, producing a DockablePaneState from the given proxy object.
  /// </summary>
  internal static 
  #nullable enable
  object DockablePaneState_DockablePaneStateProxy_Creator(
  #nullable disable
  object pProxy)
  {
    return (object) new DockablePaneState(pProxy);
  }

  /// <summary>
  /// Maps DockablePaneState to DockablePaneStateProxy.
  /// </summary>
  internal static void RegisterDockablePaneStateMap()
  {
    Type registeredProxyCtorType = typeof (DockablePaneStateProxy);
    PublicAPITypeMap.registerPublicTypeMap(typeof (DockablePaneState), registeredProxyCtorType);
  }

  /// <summary>
  /// Creates a public DockablePane over the proxy; no type check is done here before the
  /// constructor runs.
  /// </summary>
  internal static 
  #nullable enable
  object DockablePane_DockablePaneProxy_Creator(
  #nullable disable
  object pProxy)
  {
    return (object) new DockablePane(pProxy);
  }

  /// <summary>
  /// Registers the DockablePane pairing. Keep it in step with the creator above if either type is
  /// renamed.
  /// </summary>
  internal static void RegisterDockablePaneMap()
  {
    Type registeredProxyCtorType = typeof (DockablePaneProxy);
    PublicAPITypeMap.registerPublicTypeMap(typeof (DockablePane), registeredProxyCtorType);
  }

  /// <summary>
  /// Builds a DockablePaneId from the proxy object passed in.
  /// </summary>
  internal static 
  #nullable enable
  object DockablePaneId_DockablePaneIdProxy_Creator(
  #nullable disable
  object pProxy)
  {
    return (object) new DockablePaneId(pProxy);
  }

  /// <summary>
  /// Maps DockablePaneId to its proxy type.
  /// </summary>
  internal static void RegisterDockablePaneIdMap()
  {
    Type registeredProxyCtorType = typeof (DockablePaneIdProxy);
    PublicAPITypeMap.registerPublicTypeMap(typeof (DockablePaneId), registeredProxyCtorType);
  }

  /// <summary>
  /// Produces a public DoubleClickOptions over pProxy.
  /// </summary>
  internal static 
  #nullable enable
  object DoubleClickOptions_DoubleClickOptionsProxy_Creator(
  #nullable disable
  object pProxy)
  {
    return (object) new DoubleClickOptions(pProxy);
  }

  /// <summary>
  /// Registers the DoubleClickOptions and DoubleClickOptionsProxy pair.
  /// </summary>
  internal static void RegisterDoubleClickOptionsMap()
  {
    Type registeredProxyCtorType = typeof (DoubleClickOptionsProxy);
    PublicAPITypeMap.registerPublicTypeMap(typeof (DoubleClickOptions), registeredProxyCtorType);
  }

  /// <summary>
  /// Creator for a single duct pressure drop UI data item. The whole-data type directly below has
  /// its own creator.
  /// </summary>
  internal static 
  #nullable enable
  object DuctFittingAndAccessoryPressureDropUIDataItem_DuctFittingAndAccessoryPressureDropUIDataItemProxy_Creator(
  #nullable disable
  object pProxy)
  {
    return (object) new DuctFittingAndAccessoryPressureDropUIDataItem(pProxy);
  }

  /// <summary>
  /// Maps the duct item type to its proxy.
  /// </summary>
  internal static void RegisterDuctFittingAndAccessoryPressureDropUIDataItemMap()
  {
    Type registeredProxyCtorType = typeof (DuctFittingAndAccessoryPressureDropUIDataItemProxy);
    PublicAPITypeMap.registerPublicTypeMap(typeof (DuctFittingAndAccessoryPressureDropUIDataItem), registeredProxyCtorType);
  }

  /// <summary>
  /// Wraps the proxy in the duct pressure drop UI data object that the items above belong to.
  /// </summary>
  internal static 
  #nullable enable
  object DuctFittingAndAccessoryPressureDropUIData_DuctFittingAndAccessoryPressureDropUIDataProxy_Creator(
  #nullable disable
  object pProxy)
  {
    return (object) new DuctFittingAndAccessoryPressureDropUIData(pProxy);
  }

  /// <summary>
  /// Maps DuctFittingAndAccessoryPressureDropUIData to its proxy type.
  /// </summary>
  internal static void RegisterDuctFittingAndAccessoryPressureDropUIDataMap()
  {
    Type registeredProxyCtorType = typeof (DuctFittingAndAccessoryPressureDropUIDataProxy);
    PublicAPITypeMap.registerPublicTypeMap(typeof (DuctFittingAndAccessoryPressureDropUIData), registeredProxyCtorType);
  }

  /// <summary>
  /// Creates an ElectricalAnalyticalLoadCombinationUIData over the given proxy.
  /// </summary>
  internal static 
  #nullable enable
  object ElectricalAnalyticalLoadCombinationUIData_ElectricalAnalyticalLoadCombinationUIDataProxy_Creator(
  #nullable disable
  object pProxy)
  {
    return (object) new ElectricalAnalyticalLoadCombinationUIData(pProxy);
  }

  /// <summary>
  /// Registers the load combination UI data pairing.
  /// </summary>
  internal static void RegisterElectricalAnalyticalLoadCombinationUIDataMap()
  {
    Type registeredProxyCtorType = typeof (ElectricalAnalyticalLoadCombinationUIDataProxy);
    PublicAPITypeMap.registerPublicTypeMap(typeof (ElectricalAnalyticalLoadCombinationUIData), registeredProxyCtorType);
  }

  /// <summary>
  /// Builds an ElectricalAnalyticalLoadSetUIData from pProxy.
  /// </summary>
  internal static 
  #nullable enable
  object ElectricalAnalyticalLoadSetUIData_ElectricalAnalyticalLoadSetUIDataProxy_Creator(
  #nullable disable
  object pProxy)
  {
    return (object) new ElectricalAnalyticalLoadSetUIData(pProxy);
  }

  /// <summary>
  /// Maps the load set UI data type to its proxy.
  /// </summary>
  internal static void RegisterElectricalAnalyticalLoadSetUIDataMap()
  {
    Type registeredProxyCtorType = typeof (ElectricalAnalyticalLoadSetUIDataProxy);
    PublicAPITypeMap.registerPublicTypeMap(typeof (ElectricalAnalyticalLoadSetUIData), registeredProxyCtorType);
  }

  /// <summary>
  /// Registers ElemAttribDialogUtil with its proxy. It is a map-only entry with no creator beside
  /// it in this file.
  /// </summary>
  internal static void RegisterElemAttribDialogUtilMap()
  {
    Type registeredProxyCtorType = typeof (ElemAttribDialogUtilProxy);
    PublicAPITypeMap.registerPublicTypeMap(typeof (ElemAttribDialogUtil), registeredProxyCtorType);
  }

  /// <summary>
  /// Wraps the proxy in a public ExternalCommandsData.
  /// </summary>
  internal static 
  #nullable enable
  object ExternalCommandsData_ExternalCommandsDataProxy_Creator(
  #nullable disable
  object pProxy)
  {
    return (object) new ExternalCommandsData(pProxy);
  }

  /// <summary>
  /// Pairs ExternalCommandsData with ExternalCommandsDataProxy.
  /// </summary>
  internal static void RegisterExternalCommandsDataMap()
  {
    Type registeredProxyCtorType = typeof (ExternalCommandsDataProxy);
    PublicAPITypeMap.registerPublicTypeMap(typeof (ExternalCommandsData), registeredProxyCtorType);
  }

  /// <summary>
  /// Creator for the external data manager changed event args.
  /// </summary>
  internal static 
  #nullable enable
  object ExternalDataManagerChangedEventArgs_ExternalDataManagerChangedEventArgsProxy_Creator(
  #nullable disable
  object pProxy)
  {
    return (object) new ExternalDataManagerChangedEventArgs(pProxy);
  }

  /// <summary>
  /// Registers the external data manager changed event args pairing.
  /// </summary>
  internal static void RegisterExternalDataManagerChangedEventArgsMap()
  {
    Type registeredProxyCtorType = typeof (ExternalDataManagerChangedEventArgsProxy);
    PublicAPITypeMap.registerPublicTypeMap(typeof (ExternalDataManagerChangedEventArgs), registeredProxyCtorType);
  }

  /// <summary>
  /// Builds FabricationPartBrowserChangedEventArgs around the proxy.
  /// </summary>
  internal static 
  #nullable enable
  object FabricationPartBrowserChangedEventArgs_FabricationPartBrowserChangedEventArgsProxy_Creator(
  #nullable disable
  object pProxy)
  {
    return (object) new FabricationPartBrowserChangedEventArgs(pProxy);
  }

  /// <summary>
  /// Maps the fabrication part browser event args to their proxy type.
  /// </summary>
  internal static void RegisterFabricationPartBrowserChangedEventArgsMap()
  {
    Type registeredProxyCtorType = typeof (FabricationPartBrowserChangedEventArgsProxy);
    PublicAPITypeMap.registerPublicTypeMap(typeof (FabricationPartBrowserChangedEventArgs), registeredProxyCtorType);
  }

  /// <summary>
  /// Creates FamilyInstancePlacingArgs from the given proxy.
  /// </summary>
  internal static 
  #nullable enable
  object FamilyInstancePlacingArgs_FamilyInstancePlacingArgsProxy_Creator(
  #nullable disable
  object pProxy)
  {
    return (object) new FamilyInstancePlacingArgs(pProxy);
  }

  /// <summary>
  /// Registers the FamilyInstancePlacingArgs pair.
  /// </summary>
  internal static void RegisterFamilyInstancePlacingArgsMap()
  {
    Type registeredProxyCtorType = typeof (FamilyInstancePlacingArgsProxy);
    PublicAPITypeMap.registerPublicTypeMap(typeof (FamilyInstancePlacingArgs), registeredProxyCtorType);
  }

  /// <summary>
  /// Wraps pProxy in a FedRampSupportService object.
  /// </summary>
  internal static 
  #nullable enable
  object FedRampSupportService_FedRampSupportServiceProxy_Creator(
  #nullable disable
  object pProxy)
  {
    return (object) new FedRampSupportService(pProxy);
  }

  /// <summary>
  /// Maps FedRampSupportService to its proxy type.
  /// </summary>
  internal static void RegisterFedRampSupportServiceMap()
  {
    Type registeredProxyCtorType = typeof (FedRampSupportServiceProxy);
    PublicAPITypeMap.registerPublicTypeMap(typeof (FedRampSupportService), registeredProxyCtorType);
  }

  /// <summary>
  /// Creates a public FileDialog. FileOpenDialog and FileSaveDialog below each get their own
  /// creator and map entry, so one registration does not cover the others.
  /// </summary>
  internal static 
  #nullable enable
  object FileDialog_FileDialogProxy_Creator(
  #nullable disable
  object pProxy)
  {
    return (object) new FileDialog(pProxy);
  }

  /// <summary>
  /// Registers FileDialog itself and not its open or save forms.
  /// </summary>
  internal static void RegisterFileDialogMap()
  {
    Type registeredProxyCtorType = typeof (FileDialogProxy);
    PublicAPITypeMap.registerPublicTypeMap(typeof (FileDialog), registeredProxyCtorType);
  }

  /// <summary>
  /// Builds a FileOpenDialog over the proxy.
  /// </summary>
  internal static 
  #nullable enable
  object FileOpenDialog_FileOpenDialogProxy_Creator(
  #nullable disable
  object pProxy)
  {
    return (object) new FileOpenDialog(pProxy);
  }

  /// <summary>
  /// Maps FileOpenDialog to FileOpenDialogProxy.
  /// </summary>
  internal static void RegisterFileOpenDialogMap()
  {
    Type registeredProxyCtorType = typeof (FileOpenDialogProxy);
    PublicAPITypeMap.registerPublicTypeMap(typeof (FileOpenDialog), registeredProxyCtorType);
  }

  /// <summary>
  /// Builds a FileSaveDialog over the proxy.
  /// </summary>
  internal static 
  #nullable enable
  object FileSaveDialog_FileSaveDialogProxy_Creator(
  #nullable disable
  object pProxy)
  {
    return (object) new FileSaveDialog(pProxy);
  }

  /// <summary>
  /// Maps FileSaveDialog to FileSaveDialogProxy.
  /// </summary>
  internal static void RegisterFileSaveDialogMap()
  {
    Type registeredProxyCtorType = typeof (FileSaveDialogProxy);
    PublicAPITypeMap.registerPublicTypeMap(typeof (FileSaveDialog), registeredProxyCtorType);
  }

  /// <summary>
  /// Wraps the proxy in a FilterDialog.
  /// </summary>
  internal static 
  #nullable enable
  object FilterDialog_FilterDialogProxy_Creator(
  #nullable disable
  object pProxy)
  {
    return (object) new FilterDialog(pProxy);
  }

  /// <summary>
  /// Registers the FilterDialog pairing.
  /// </summary>
  internal static void RegisterFilterDialogMap()
  {
    Type registeredProxyCtorType = typeof (FilterDialogProxy);
    PublicAPITypeMap.registerPublicTypeMap(typeof (FilterDialog), registeredProxyCtorType);
  }

  /// <summary>
  /// Creates FormulaEditingEventArgs from pProxy.
  /// </summary>
  internal static 
  #nullable enable
  object FormulaEditingEventArgs_FormulaEditingEventArgsProxy_Creator(
  #nullable disable
  object pProxy)
  {
    return (object) new FormulaEditingEventArgs(pProxy);
  }

  /// <summary>
  /// Maps FormulaEditingEventArgs to its proxy type.
  /// </summary>
  internal static void RegisterFormulaEditingEventArgsMap()
  {
    Type registeredProxyCtorType = typeof (FormulaEditingEventArgsProxy);
    PublicAPITypeMap.registerPublicTypeMap(typeof (FormulaEditingEventArgs), registeredProxyCtorType);
  }

  /// <summary>
  /// Calls create on the context menu creator's wrapper creator for its effect alone; nothing is
  /// handed back to the caller.
  /// </summary>
  internal static unsafe void EnsureContextMenuCreatorWrapper() => IContextMenuCreatorInterfaceWrapperCreator.create();

  /// <summary>
  /// Makes the same create call, then returns target unchanged, so a caller can run the setup and
  /// use the constructor pointer in one expression. The pointer is never read or checked, so a null
  /// target comes back as null.
  /// </summary>
  internal static unsafe IContextMenuCreatorInterfaceWrapperCreatorConstructor* EnsureContextMenuCreatorWrapperPtr(
  #nullable disable
  IContextMenuCreatorInterfaceWrapperCreatorConstructor* target)
  {
    
    #nullable enable
    // create runs before the return, so the setup has taken place by the time the caller gets the
    // pointer back.
    IContextMenuCreatorInterfaceWrapperCreator.create();
    return target;
  }

  /// <summary>
  /// Sets pPublic from a proxy-side object. A null pProxy returns at once and leaves pPublic as the
  /// caller passed it, because nothing is assigned. A managed wrapper gives back the public object
  /// it holds. Any other pProxy is cast directly to the native wrapper type and wrapped in a new
  /// ICustomFieldPropertiesProxy, so an object of neither kind throws InvalidCastException.
  /// </summary>
  internal static 
  #nullable disable
  void ConvertCustomFieldPropertiesToPublic(ICustomFieldPropertiesBase pProxy, ref ICustomFieldProperties pPublic)
  {
    if (pProxy == null)
      return;
    object obj;
    // A managed wrapper already holds a public object, and returning that object avoids wrapping a
    // proxy around a wrapper.
    if (pProxy is ICustomFieldPropertiesManagedWrapper propertiesManagedWrapper)
    {
      obj = propertiesManagedWrapper.getManagedICustomFieldProperties();
      // If the wrapper holds null, the method returns early and pPublic keeps its incoming value
      // rather than becoming null.
      if (obj == null)
        return;
      // This is a direct cast, so a held object that does not implement ICustomFieldProperties
      // throws here. The button variant below uses as instead.
      pPublic = (ICustomFieldProperties) obj;
    }
    else
      pPublic = (ICustomFieldProperties) new ICustomFieldPropertiesProxy((ICustomFieldPropertiesNativeWrapper) pProxy);
  }

  /// <summary>
  /// Reverse of the method above, but a null pPublic sets pProxy to null instead of leaving it
  /// untouched. A public object that is itself an ICustomFieldPropertiesProxy yields its own proxy
  /// base. Any other implementation goes to MapOfManagedWrapperCreators keyed by the
  /// ICustomFieldProperties type, and the as cast turns a result of the wrong type into null.
  /// </summary>
  internal static 
  #nullable enable
  void ConvertCustomFieldPropertiesToProxy(ICustomFieldProperties pPublic, ref ICustomFieldPropertiesBase pProxy)
  {
    if (pPublic == null)
    {
      pProxy = null;
    }
    else
    {
      // Unwrapping here keeps round trips from stacking layers. For example, a public proxy p
      // yields p's proxy base b, not a new managed wrapper around p.
      if (pPublic is ICustomFieldPropertiesProxy customFieldPropertiesProxy)
        pProxy = (ICustomFieldPropertiesBase) customFieldPropertiesProxy.getProxyAsICustomFieldPropertiesBase();
      else
        pProxy = MapOfManagedWrapperCreators.createManagedWrapper((object) pPublic, typeof (ICustomFieldProperties)) as ICustomFieldPropertiesBase;
    }
  }

  /// <summary>
  /// Runs create for the custom field edit properties wrapper creator, with no result passed on.
  /// </summary>
  internal static unsafe void EnsureCustomFieldEditPropertiesWrapper() => ICustomFieldEditPropertiesServerInterfaceWrapperCreator.create();

  /// <summary>
  /// Pointer pass-through form of the method above; target is returned exactly as received once
  /// create has run.
  /// </summary>
  internal static unsafe ICustomFieldEditPropertiesServerInterfaceWrapperCreatorConstructor* EnsureCustomFieldEditPropertiesWrapperPtr(
  #nullable disable
  ICustomFieldEditPropertiesServerInterfaceWrapperCreatorConstructor* target)
  {
    
    #nullable enable
    ICustomFieldEditPropertiesServerInterfaceWrapperCreator.create();
    return target;
  }

  /// <summary>
  /// Runs create on the duct fitting pressure drop server wrapper creator.
  /// </summary>
  internal static unsafe void EnsureDuctFittingServerWrapper() => IDuctFittingAndAccessoryPressureDropUIServerInterfaceWrapperCreator.create();

  /// <summary>
  /// Calls the same create as the method above, then returns the given constructor pointer
  /// untouched.
  /// </summary>
  internal static unsafe IDuctFittingAndAccessoryPressureDropUIServerInterfaceWrapperCreatorConstructor* EnsureDuctFittingServerWrapperPtr(
  #nullable disable
  IDuctFittingAndAccessoryPressureDropUIServerInterfaceWrapperCreatorConstructor* target)
  {
    
    #nullable enable
    IDuctFittingAndAccessoryPressureDropUIServerInterfaceWrapperCreator.create();
    return target;
  }

  /// <summary>
  /// Runs create for the electrical load combination server wrapper creator.
  /// </summary>
  internal static unsafe void EnsureElectricalLoadCombinationServerWrapper() => IElectricalAnalyticalLoadCombinationUIServerInterfaceWrapperCreator.create();

  /// <summary>
  /// Runs the load combination create, then passes target straight back.
  /// </summary>
  internal static unsafe IElectricalAnalyticalLoadCombinationUIServerInterfaceWrapperCreatorConstructor* EnsureElectricalLoadCombinationServerWrapperPtr(
  #nullable disable
  IElectricalAnalyticalLoadCombinationUIServerInterfaceWrapperCreatorConstructor* target)
  {
    
    #nullable enable
    IElectricalAnalyticalLoadCombinationUIServerInterfaceWrapperCreator.create();
    return target;
  }

  /// <summary>
  /// Runs create for the electrical load set server wrapper creator.
  /// </summary>
  internal static unsafe void EnsureElectricalLoadSetServerWrapper() => IElectricalAnalyticalLoadSetUIServerInterfaceWrapperCreator.create();

  /// <summary>
  /// Same setup as the method above, with target returned as is.
  /// </summary>
  internal static unsafe IElectricalAnalyticalLoadSetUIServerInterfaceWrapperCreatorConstructor* EnsureElectricalLoadSetServerWrapperPtr(
  #nullable disable
  IElectricalAnalyticalLoadSetUIServerInterfaceWrapperCreatorConstructor* target)
  {
    
    #nullable enable
    IElectricalAnalyticalLoadSetUIServerInterfaceWrapperCreator.create();
    return target;
  }

  /// <summary>
  /// Runs create for the external resource UI server wrapper creator.
  /// </summary>
  internal static unsafe void EnsureExternalResourceServerWrapper() => IExternalResourceUIServerInterfaceWrapperCreator.create();

  /// <summary>
  /// Runs the external resource create before returning target unchanged.
  /// </summary>
  internal static unsafe IExternalResourceUIServerInterfaceWrapperCreatorConstructor* EnsureExternalResourceServerWrapperPtr(
  #nullable disable
  IExternalResourceUIServerInterfaceWrapperCreatorConstructor* target)
  {
    
    #nullable enable
    IExternalResourceUIServerInterfaceWrapperCreator.create();
    return target;
  }

  /// <summary>
  /// Wraps pProxy in an IFCExternalServiceUIData.
  /// </summary>
  internal static 
  #nullable enable
  object IFCExternalServiceUIData_IFCExternalServiceUIDataProxy_Creator(
  #nullable disable
  object pProxy)
  {
    return (object) new IFCExternalServiceUIData(pProxy);
  }

  /// <summary>
  /// Maps IFCExternalServiceUIData to its proxy type.
  /// </summary>
  internal static void RegisterIFCExternalServiceUIDataMap()
  {
    Type registeredProxyCtorType = typeof (IFCExternalServiceUIDataProxy);
    PublicAPITypeMap.registerPublicTypeMap(typeof (IFCExternalServiceUIData), registeredProxyCtorType);
  }

  /// <summary>
  /// Runs create on the IFC entity tree server wrapper creator.
  /// </summary>
  internal static unsafe void EnsureIfcEntityTreeServerWrapper() => IIFCEntityTreeUIServerInterfaceWrapperCreator.create();

  /// <summary>
  /// Pass-through form: create is called first, then target is returned.
  /// </summary>
  internal static unsafe IIFCEntityTreeUIServerInterfaceWrapperCreatorConstructor* EnsureIfcEntityTreeServerWrapperPtr(
  #nullable disable
  IIFCEntityTreeUIServerInterfaceWrapperCreatorConstructor* target)
  {
    
    #nullable enable
    IIFCEntityTreeUIServerInterfaceWrapperCreator.create();
    return target;
  }

  /// <summary>
  /// Runs create for the macro manager server wrapper creator.
  /// </summary>
  internal static unsafe void EnsureMacroManagerServerWrapper() => IMacroManagerUIServerInterfaceWrapperCreator.create();

  /// <summary>
  /// Runs the macro manager create, then hands back the pointer unchanged.
  /// </summary>
  internal static unsafe IMacroManagerUIServerInterfaceWrapperCreatorConstructor* EnsureMacroManagerServerWrapperPtr(
  #nullable disable
  IMacroManagerUIServerInterfaceWrapperCreatorConstructor* target)
  {
    
    #nullable enable
    IMacroManagerUIServerInterfaceWrapperCreator.create();
    return target;
  }

  /// <summary>
  /// Runs create for the pipe fitting pressure drop server wrapper creator, the pipe counterpart of
  /// the duct method above.
  /// </summary>
  internal static unsafe void EnsurePipeFittingServerWrapper() => IPipeFittingAndAccessoryPressureDropUIServerInterfaceWrapperCreator.create();

  /// <summary>
  /// Runs the pipe fitting create and returns target without touching it.
  /// </summary>
  internal static unsafe IPipeFittingAndAccessoryPressureDropUIServerInterfaceWrapperCreatorConstructor* EnsurePipeFittingServerWrapperPtr(
  #nullable disable
  IPipeFittingAndAccessoryPressureDropUIServerInterfaceWrapperCreatorConstructor* target)
  {
    
    #nullable enable
    IPipeFittingAndAccessoryPressureDropUIServerInterfaceWrapperCreator.create();
    return target;
  }

  /// <summary>
  /// Runs create on the plug-in manager server wrapper creator.
  /// </summary>
  internal static unsafe void EnsurePlugInManagerServerWrapper() => IPlugInManagerUIServerInterfaceWrapperCreator.create();

  /// <summary>
  /// Runs the plug-in manager create, then returns the pointer it was given.
  /// </summary>
  internal static unsafe IPlugInManagerUIServerInterfaceWrapperCreatorConstructor* EnsurePlugInManagerServerWrapperPtr(
  #nullable disable
  IPlugInManagerUIServerInterfaceWrapperCreatorConstructor* target)
  {
    
    #nullable enable
    IPlugInManagerUIServerInterfaceWrapperCreator.create();
    return target;
  }

  /// <summary>
  /// Runs create for the revisions-on-sheet server wrapper creator.
  /// </summary>
  internal static unsafe void EnsureRevisionsOnSheetServerWrapper() => IRevisionsOnSheetUIServerInterfaceWrapperCreator.create();

  /// <summary>
  /// Calls the same create as the method above and passes target back.
  /// </summary>
  internal static unsafe IRevisionsOnSheetUIServerInterfaceWrapperCreatorConstructor* EnsureRevisionsOnSheetServerWrapperPtr(
  #nullable disable
  IRevisionsOnSheetUIServerInterfaceWrapperCreatorConstructor* target)
  {
    
    #nullable enable
    IRevisionsOnSheetUIServerInterfaceWrapperCreator.create();
    return target;
  }

  /// <summary>
  /// Runs create on the site linker server wrapper creator.
  /// </summary>
  internal static unsafe void EnsureSiteLinkerServerWrapper() => ISiteLinkerUIServerInterfaceWrapperCreator.create();

  /// <summary>
  /// Runs the site linker create and returns target unchanged.
  /// </summary>
  internal static unsafe ISiteLinkerUIServerInterfaceWrapperCreatorConstructor* EnsureSiteLinkerServerWrapperPtr(
  #nullable disable
  ISiteLinkerUIServerInterfaceWrapperCreatorConstructor* target)
  {
    
    #nullable enable
    ISiteLinkerUIServerInterfaceWrapperCreator.create();
    return target;
  }

  /// <summary>
  /// Runs create for the snapping server wrapper creator.
  /// </summary>
  internal static unsafe void EnsureSnappingServerWrapper() => ISnappingServerInterfaceWrapperCreator.create();

  /// <summary>
  /// Runs the snapping create, then hands the pointer back.
  /// </summary>
  internal static unsafe ISnappingServerInterfaceWrapperCreatorConstructor* EnsureSnappingServerWrapperPtr(
  #nullable disable
  ISnappingServerInterfaceWrapperCreatorConstructor* target)
  {
    
    #nullable enable
    ISnappingServerInterfaceWrapperCreator.create();
    return target;
  }

  /// <summary>
  /// Runs create on the temporary graphics handler wrapper creator.
  /// </summary>
  internal static unsafe void EnsureTemporaryGraphicsHandlerWrapper() => ITemporaryGraphicsHandlerInterfaceWrapperCreator.create();

  /// <summary>
  /// Runs the temporary graphics create and returns target as received.
  /// </summary>
  internal static unsafe ITemporaryGraphicsHandlerInterfaceWrapperCreatorConstructor* EnsureTemporaryGraphicsHandlerWrapperPtr(
  #nullable disable
  ITemporaryGraphicsHandlerInterfaceWrapperCreatorConstructor* target)
  {
    
    #nullable enable
    ITemporaryGraphicsHandlerInterfaceWrapperCreator.create();
    return target;
  }

  /// <summary>
  /// Runs create for the view sheet set server wrapper creator.
  /// </summary>
  internal static unsafe void EnsureViewSheetSetServerWrapper() => IViewSheetSetUIServerInterfaceWrapperCreator.create();

  /// <summary>
  /// Runs the view sheet set create before returning target.
  /// </summary>
  internal static unsafe IViewSheetSetUIServerInterfaceWrapperCreatorConstructor* EnsureViewSheetSetServerWrapperPtr(
  #nullable disable
  IViewSheetSetUIServerInterfaceWrapperCreatorConstructor* target)
  {
    
    #nullable enable
    IViewSheetSetUIServerInterfaceWrapperCreator.create();
    return target;
  }

  /// <summary>
  /// Builds a new IdlingEventArgs over the proxy each time it is called.
  /// </summary>
  internal static 
  #nullable enable
  object IdlingEventArgs_IdlingEventArgsProxy_Creator(
  #nullable disable
  object pProxy)
  {
    return (object) new IdlingEventArgs(pProxy);
  }

  /// <summary>
  /// Registers IdlingEventArgs against IdlingEventArgsProxy.
  /// </summary>
  internal static void RegisterIdlingEventArgsMap()
  {
    Type registeredProxyCtorType = typeof (IdlingEventArgsProxy);
    PublicAPITypeMap.registerPublicTypeMap(typeof (IdlingEventArgs), registeredProxyCtorType);
  }

  /// <summary>
  /// Wraps the proxy in a public ItemData.
  /// </summary>
  internal static 
  #nullable enable
  object ItemData_ItemDataProxy_Creator(
  #nullable disable
  object pProxy)
  {
    return (object) new ItemData(pProxy);
  }

  /// <summary>
  /// Maps ItemData to ItemDataProxy.
  /// </summary>
  internal static void RegisterItemDataMap()
  {
    Type registeredProxyCtorType = typeof (ItemDataProxy);
    PublicAPITypeMap.registerPublicTypeMap(typeof (ItemData), registeredProxyCtorType);
  }

  /// <summary>
  /// Map-only registration for LicensingUtils, with no creator in this file.
  /// </summary>
  internal static void RegisterLicensingUtilsMap()
  {
    Type registeredProxyCtorType = typeof (LicensingUtilsProxy);
    PublicAPITypeMap.registerPublicTypeMap(typeof (LicensingUtils), registeredProxyCtorType);
  }

  /// <summary>
  /// Creates a MacroManagerUI from pProxy.
  /// </summary>
  internal static 
  #nullable enable
  object MacroManagerUI_MacroManagerUIProxy_Creator(
  #nullable disable
  object pProxy)
  {
    return (object) new MacroManagerUI(pProxy);
  }

  /// <summary>
  /// Maps MacroManagerUI to its proxy type.
  /// </summary>
  internal static void RegisterMacroManagerUIMap()
  {
    Type registeredProxyCtorType = typeof (MacroManagerUIProxy);
    PublicAPITypeMap.registerPublicTypeMap(typeof (MacroManagerUI), registeredProxyCtorType);
  }

  /// <summary>
  /// Builds the MacroManagerUIData object. It is separate from MacroManagerUI above, with its own
  /// proxy type.
  /// </summary>
  internal static 
  #nullable enable
  object MacroManagerUIData_MacroManagerUIDataProxy_Creator(
  #nullable disable
  object pProxy)
  {
    return (object) new MacroManagerUIData(pProxy);
  }

  /// <summary>
  /// Registers the MacroManagerUIData pairing.
  /// </summary>
  internal static void RegisterMacroManagerUIDataMap()
  {
    Type registeredProxyCtorType = typeof (MacroManagerUIDataProxy);
    PublicAPITypeMap.registerPublicTypeMap(typeof (MacroManagerUIData), registeredProxyCtorType);
  }

  /// <summary>
  /// Creator for MacroUpdatedEventArgs.
  /// </summary>
  internal static 
  #nullable enable
  object MacroUpdatedEventArgs_MacroUpdatedEventArgsProxy_Creator(
  #nullable disable
  object pProxy)
  {
    return (object) new MacroUpdatedEventArgs(pProxy);
  }

  /// <summary>
  /// Maps MacroUpdatedEventArgs to its proxy.
  /// </summary>
  internal static void RegisterMacroUpdatedEventArgsMap()
  {
    Type registeredProxyCtorType = typeof (MacroUpdatedEventArgsProxy);
    PublicAPITypeMap.registerPublicTypeMap(typeof (MacroUpdatedEventArgs), registeredProxyCtorType);
  }

  /// <summary>
  /// Uses the full name Autodesk.Revit.UI.Selection.Selection, which fixes the public type in place
  /// of any Selection reachable through the imported proxy namespaces.
  /// </summary>
  internal static 
  #nullable enable
  object Selection_SelectionProxy_Creator(
  #nullable disable
  object pProxy)
  {
    return (object) new Autodesk.Revit.UI.Selection.Selection(pProxy);
  }

  /// <summary>
  /// Registers the public Selection type, again fully qualified, against SelectionProxy.
  /// </summary>
  internal static void RegisterSelectionMap()
  {
    Type registeredProxyCtorType = typeof (SelectionProxy);
    PublicAPITypeMap.registerPublicTypeMap(typeof (Autodesk.Revit.UI.Selection.Selection), registeredProxyCtorType);
  }

  /// <summary>
  /// Runs create for the parameter-definition external button provider wrapper creator.
  /// </summary>
  internal static unsafe void EnsureParamDefExternalButtonWrapper() => IParamDefExternalButtonUIProviderInterfaceWrapperCreator.create();

  /// <summary>
  /// Runs the same create as the method above, then returns target unchanged.
  /// </summary>
  internal static unsafe IParamDefExternalButtonUIProviderInterfaceWrapperCreatorConstructor* EnsureParamDefExternalButtonWrapperPtr(
  #nullable disable
  IParamDefExternalButtonUIProviderInterfaceWrapperCreatorConstructor* target)
  {
    
    #nullable enable
    IParamDefExternalButtonUIProviderInterfaceWrapperCreator.create();
    return target;
  }

  /// <summary>
  /// Follows the same path as ConvertCustomFieldPropertiesToPublic, but both casts use as. A held
  /// object of the wrong type sets pPublic to null instead of throwing. A pProxy that is neither a
  /// managed nor a native wrapper reaches the IParamDefExternalButtonUIProviderProxy constructor as
  /// null.
  /// </summary>
  internal static 
  #nullable enable
  void ConvertParamDefExternalButtonToPublic(
  #nullable disable
  IParamDefExternalButtonUIProviderBase pProxy, ref IParamDefExternalButtonUIProvider pPublic)
  {
    if (pProxy == null)
      return;
    object obj;
    // Unwraps a managed wrapper back to the public provider it carries, so that provider is not
    // wrapped a second time.
    if (pProxy is IParamDefExternalButtonUIProviderManagedWrapper externalButtonUiProviderManagedWrapper)
    {
      obj = externalButtonUiProviderManagedWrapper.getManagedIParamDefExternalButtonUIProvider();
      // A wrapper holding null returns early, and pPublic keeps its incoming value.
      if (obj == null)
        return;
      // Because of the as cast, a held object that is not an IParamDefExternalButtonUIProvider
      // overwrites pPublic with null.
      pPublic = obj as IParamDefExternalButtonUIProvider;
    }
    else
      pPublic = (IParamDefExternalButtonUIProvider) new IParamDefExternalButtonUIProviderProxy(pProxy as IParamDefExternalButtonUIProviderNativeWrapper);
  }

  /// <summary>
  /// Mirrors ConvertCustomFieldPropertiesToProxy. Null input clears pProxy, a public proxy yields
  /// its own proxy base, and any other provider is sent to MapOfManagedWrapperCreators under the
  /// IParamDefExternalButtonUIProvider type.
  /// </summary>
  internal static 
  #nullable enable
  void ConvertParamDefExternalButtonToProxy(IParamDefExternalButtonUIProvider pPublic, ref IParamDefExternalButtonUIProviderBase pProxy)
  {
    if (pPublic == null)
    {
      pProxy = null;
    }
    else
    {
      // Taking the existing proxy base lets a provider that came from the proxy side go back as
      // the same underlying object rather than as a new managed wrapper.
      if (pPublic is IParamDefExternalButtonUIProviderProxy externalButtonUiProviderProxy)
        pProxy = (IParamDefExternalButtonUIProviderBase) externalButtonUiProviderProxy.getProxyAsIParamDefExternalButtonUIProviderBase();
      else
        pProxy = MapOfManagedWrapperCreators.createManagedWrapper((object) pPublic, typeof (IParamDefExternalButtonUIProvider)) as IParamDefExternalButtonUIProviderBase;
    }
  }

  /// <summary>
  /// Wraps pProxy in a ParamDefExternalButtonUIProviderRegistry.
  /// </summary>
  internal static 
  #nullable disable
  object ParamDefExternalButtonUIProviderRegistry_ParamDefExternalButtonUIProviderRegistryProxy_Creator(
  #nullable enable
  object pProxy)
  {
    return (object) new ParamDefExternalButtonUIProviderRegistry(
    #nullable disable
    pProxy);
  }

  /// <summary>
  /// Maps the button provider registry to its proxy type.
  /// </summary>
  internal static void RegisterParamDefExternalButtonUIProviderRegistryMap()
  {
    Type registeredProxyCtorType = typeof (ParamDefExternalButtonUIProviderRegistryProxy);
    PublicAPITypeMap.registerPublicTypeMap(typeof (ParamDefExternalButtonUIProviderRegistry), registeredProxyCtorType);
  }

  /// <summary>
  /// Creator for one pipe pressure drop UI data item, the pipe counterpart of the duct item
  /// creator.
  /// </summary>
  internal static 
  #nullable enable
  object PipeFittingAndAccessoryPressureDropUIDataItem_PipeFittingAndAccessoryPressureDropUIDataItemProxy_Creator(
  #nullable disable
  object pProxy)
  {
    return (object) new PipeFittingAndAccessoryPressureDropUIDataItem(pProxy);
  }

  /// <summary>
  /// Registers the pipe item pairing.
  /// </summary>
  internal static void RegisterPipeFittingAndAccessoryPressureDropUIDataItemMap()
  {
    Type registeredProxyCtorType = typeof (PipeFittingAndAccessoryPressureDropUIDataItemProxy);
    PublicAPITypeMap.registerPublicTypeMap(typeof (PipeFittingAndAccessoryPressureDropUIDataItem), registeredProxyCtorType);
  }

  /// <summary>
  /// Builds the pipe pressure drop UI data object from the proxy.
  /// </summary>
  internal static 
  #nullable enable
  object PipeFittingAndAccessoryPressureDropUIData_PipeFittingAndAccessoryPressureDropUIDataProxy_Creator(
  #nullable disable
  object pProxy)
  {
    return (object) new PipeFittingAndAccessoryPressureDropUIData(pProxy);
  }

  /// <summary>
  /// Maps PipeFittingAndAccessoryPressureDropUIData to its proxy.
  /// </summary>
  internal static void RegisterPipeFittingAndAccessoryPressureDropUIDataMap()
  {
    Type registeredProxyCtorType = typeof (PipeFittingAndAccessoryPressureDropUIDataProxy);
    PublicAPITypeMap.registerPublicTypeMap(typeof (PipeFittingAndAccessoryPressureDropUIData), registeredProxyCtorType);
  }

  /// <summary>
  /// Creates a PlugInManagerUI over pProxy.
  /// </summary>
  internal static 
  #nullable enable
  object PlugInManagerUI_PlugInManagerUIProxy_Creator(
  #nullable disable
  object pProxy)
  {
    return (object) new PlugInManagerUI(pProxy);
  }

  /// <summary>
  /// Registers PlugInManagerUI with its proxy type.
  /// </summary>
  internal static void RegisterPlugInManagerUIMap()
  {
    Type registeredProxyCtorType = typeof (PlugInManagerUIProxy);
    PublicAPITypeMap.registerPublicTypeMap(typeof (PlugInManagerUI), registeredProxyCtorType);
  }

  /// <summary>
  /// Builds PlugInManagerUIData, which is mapped separately from PlugInManagerUI.
  /// </summary>
  internal static 
  #nullable enable
  object PlugInManagerUIData_PlugInManagerUIDataProxy_Creator(
  #nullable disable
  object pProxy)
  {
    return (object) new PlugInManagerUIData(pProxy);
  }

  /// <summary>
  /// Maps PlugInManagerUIData to its proxy.
  /// </summary>
  internal static void RegisterPlugInManagerUIDataMap()
  {
    Type registeredProxyCtorType = typeof (PlugInManagerUIDataProxy);
    PublicAPITypeMap.registerPublicTypeMap(typeof (PlugInManagerUIData), registeredProxyCtorType);
  }

  /// <summary>
  /// Map-only entry for PointCloudSnappingUtilities.
  /// </summary>
  internal static void RegisterPointCloudSnappingUtilitiesMap()
  {
    Type registeredProxyCtorType = typeof (PointCloudSnappingUtilitiesProxy);
    PublicAPITypeMap.registerPublicTypeMap(typeof (PointCloudSnappingUtilities), registeredProxyCtorType);
  }

  /// <summary>
  /// Wraps the proxy in a ProjectBrowserItemInfo.
  /// </summary>
  internal static 
  #nullable enable
  object ProjectBrowserItemInfo_ProjectBrowserItemInfoProxy_Creator(
  #nullable disable
  object pProxy)
  {
    return (object) new ProjectBrowserItemInfo(pProxy);
  }

  /// <summary>
  /// Registers the ProjectBrowserItemInfo pairing.
  /// </summary>
  internal static void RegisterProjectBrowserItemInfoMap()
  {
    Type registeredProxyCtorType = typeof (ProjectBrowserItemInfoProxy);
    PublicAPITypeMap.registerPublicTypeMap(typeof (ProjectBrowserItemInfo), registeredProxyCtorType);
  }

  /// <summary>
  /// Map-only registration for ProjectBrowserDataProvider; no creator sits beside it in this file.
  /// </summary>
  internal static void RegisterProjectBrowserDataProviderMap()
  {
    Type registeredProxyCtorType = typeof (ProjectBrowserDataProviderProxy);
    PublicAPITypeMap.registerPublicTypeMap(typeof (ProjectBrowserDataProvider), registeredProxyCtorType);
  }

  /// <summary>
  /// Creates ProjectBrowserOptions from the proxy object.
  /// </summary>
  internal static 
  #nullable enable
  object ProjectBrowserOptions_ProjectBrowserOptionsProxy_Creator(
  #nullable disable
  object pProxy)
  {
    return (object) new ProjectBrowserOptions(pProxy);
  }

  /// <summary>
  /// Maps ProjectBrowserOptions to its proxy type.
  /// </summary>
  internal static void RegisterProjectBrowserOptionsMap()
  {
    Type registeredProxyCtorType = typeof (ProjectBrowserOptionsProxy);
    PublicAPITypeMap.registerPublicTypeMap(typeof (ProjectBrowserOptions), registeredProxyCtorType);
  }

  /// <summary>
  /// Creator for ProjectVisibilityOptionsChangedEventArgs.
  /// </summary>
  internal static 
  #nullable enable
  object ProjectVisibilityOptionsChangedEventArgs_ProjectVisibilityOptionsChangedEventArgsProxy_Creator(
  #nullable disable
  object pProxy)
  {
    return (object) new ProjectVisibilityOptionsChangedEventArgs(pProxy);
  }

  /// <summary>
  /// Registers the visibility options changed event args pairing.
  /// </summary>
  internal static void RegisterProjectVisibilityOptionsChangedEventArgsMap()
  {
    Type registeredProxyCtorType = typeof (ProjectVisibilityOptionsChangedEventArgsProxy);
    PublicAPITypeMap.registerPublicTypeMap(typeof (ProjectVisibilityOptionsChangedEventArgs), registeredProxyCtorType);
  }

  /// <summary>
  /// Builds PromptForFamilyInstancePlacementOptions over pProxy.
  /// </summary>
  internal static 
  #nullable enable
  object PromptForFamilyInstancePlacementOptions_PromptForFamilyInstancePlacementOptionsProxy_Creator(
  #nullable disable
  object pProxy)
  {
    return (object) new PromptForFamilyInstancePlacementOptions(pProxy);
  }

  /// <summary>
  /// Maps the placement options type to its proxy.
  /// </summary>
  internal static void RegisterPromptForFamilyInstancePlacementOptionsMap()
  {
    Type registeredProxyCtorType = typeof (PromptForFamilyInstancePlacementOptionsProxy);
    PublicAPITypeMap.registerPublicTypeMap(typeof (PromptForFamilyInstancePlacementOptions), registeredProxyCtorType);
  }

  /// <summary>
  /// Wraps the proxy in a public RevitFileInfo.
  /// </summary>
  internal static 
  #nullable enable
  object RevitFileInfo_RevitFileInfoProxy_Creator(
  #nullable disable
  object pProxy)
  {
    return (object) new RevitFileInfo(pProxy);
  }

  /// <summary>
  /// Registers RevitFileInfo with RevitFileInfoProxy.
  /// </summary>
  internal static void RegisterRevitFileInfoMap()
  {
    Type registeredProxyCtorType = typeof (RevitFileInfoProxy);
    PublicAPITypeMap.registerPublicTypeMap(typeof (RevitFileInfo), registeredProxyCtorType);
  }

  /// <summary>
  /// Map-only entry for RecentFileProvider.
  /// </summary>
  internal static void RegisterRecentFileProviderMap()
  {
    Type registeredProxyCtorType = typeof (RecentFileProviderProxy);
    PublicAPITypeMap.registerPublicTypeMap(typeof (RecentFileProvider), registeredProxyCtorType);
  }

  /// <summary>
  /// Creates RecentPinStatusChangedEventArgs from the proxy.
  /// </summary>
  internal static 
  #nullable enable
  object RecentPinStatusChangedEventArgs_RecentPinStatusChangedEventArgsProxy_Creator(
  #nullable disable
  object pProxy)
  {
    return (object) new RecentPinStatusChangedEventArgs(pProxy);
  }

  /// <summary>
  /// Maps RecentPinStatusChangedEventArgs to its proxy type, the last pairing in this part of the
  /// class.
  /// </summary>
  internal static void RegisterRecentPinStatusChangedEventArgsMap()
  {
    Type registeredProxyCtorType = typeof (RecentPinStatusChangedEventArgsProxy);
    PublicAPITypeMap.registerPublicTypeMap(typeof (RecentPinStatusChangedEventArgs), registeredProxyCtorType);
  }
}
