// Stand-in for the Revit host's native functions that 010's Module1 (its C++/CLI native layer) calls:
// each takes what the callers pass and returns a default; nothing of the host runs here.
#pragma warning disable CS0067, CS0649
partial class Module1
{
    internal static unsafe bool mfs(crs.aan* a0, crs.yr* a1) { return default; }
    internal static unsafe void mgc(global::std.cdp* a0) { }
    internal static unsafe void nlz(global::AString* a0) { }
    internal static unsafe void nlw(global::ATL.PointerWrapper* a0) { }
    internal static unsafe void nmc(global::ForgeTypeId* a0) { }
    internal static unsafe void nlu(global::ResourceId* a0) { }
    internal static unsafe void mgl(global::std.aho* a0) { }
    internal static unsafe void InitializeUnitDimension(global::UnitDimension* a0) { }
    internal static unsafe void miy(global::std.cds* a0, cdu* a1) { }
    internal static unsafe void nrd(void* a0) { }
    internal static unsafe void kho(GUIDvalue* a0, ref global::System.Guid a1) { }
    internal static unsafe std.cdn* nre(ulong a0, ulong a1, void* a2) { return default; }
    internal static unsafe void mjg(cdu* a0, global::std.cdk* a1, global::std.piecewise_construct_t* a2, global::std.ayz* a3, global::std.mg* a4) { }
    internal static unsafe void mjj(cdu* a0, global::std.cdk* a1, global::std.piecewise_construct_t* a2, global::std.aza* a3, global::std.mg* a4) { }
    internal static unsafe long mjl(cdu* a0) { return default; }
    internal static unsafe void mkb(ExternalApplication* a0, ref Autodesk.RevitAddIns.RevitAddInApplication a1) { }
    internal static unsafe void nmt(global::AString* a0, char* a1, ushort* a2, ushort* a3, ushort* a4, ushort* a5, ushort* a6, ushort* a7) { }
    internal static double nwp(ushort a0) { return default; }
    internal static unsafe void ocr(ATaskDialog* a0) { }
    internal static unsafe EventReturnCode.Enum mnm(object a0, global::Autodesk.Revit.UI.Events.CanExecuteEventArgs* a1, global::Autodesk.Revit.UI.Events.CanExecuteEventArgs a2, global::System.Delegate a3) { return default; }
    internal static unsafe EventReturnCode.Enum mno(object a0, global::Autodesk.Revit.UI.Events.ExecutedEventArgs* a1, global::Autodesk.Revit.UI.Events.ExecutedEventArgs a2, global::System.Delegate a3) { return default; }
    internal static unsafe EventReturnCode.Enum mnp(object a0, global::Autodesk.Revit.UI.Events.BeforeExecutedEventArgs* a1, global::Autodesk.Revit.UI.Events.BeforeExecutedEventArgs a2, global::System.Delegate a3) { return default; }
    internal static object odw() { return default; }
    internal static unsafe void odg(object a0, ObserverId a1, hs* a2) { }
    internal static unsafe void odf(object a0, ObserverId a1, hs* a2) { }
    internal static object odv() { return default; }
    internal static object odx() { return default; }
    internal static unsafe APropertySheet* nlh(DisplayingOptionsDialogEventArgs* a0) { return default; }
    internal static unsafe int nlm(APropertySheet* a0) { return default; }
    internal static dynamic CreateTemporaryGraphicsCommandDataProxy() { return default; }
    internal static void jrw(Autodesk.Revit.Proxy.DB.ElementIdProxy a0, ref global::Autodesk.Revit.DB.ElementId a1) { }
    internal static dynamic CreateUISaveAsOptionsProxy() { return default; }
    internal static object mpi(string a0, string a1, string a2) { return default; }
    internal static object mpl(string a0, global::Autodesk.Revit.UI.ContextMenu a1) { return default; }
    internal static object mpo() { return default; }
    internal static dynamic mpr() { return default; }
    internal static long nqc(long a0) { return default; }
    internal static object CreateFileSaveDialogProxy(string a0) { return default; }
    internal static dynamic CreateFilterDialogProxy(global::Autodesk.Revit.DB.Document a0, string a1) { return default; }
    internal static dynamic CreateFilterDialogProxy(global::Autodesk.Revit.DB.Document a0, global::Autodesk.Revit.DB.ElementId a1) { return default; }
    internal static unsafe void nmt(global::AString* a0, char* a1, uint a2, ushort* a3, ushort* a4, ushort* a5, ushort* a6, ushort* a7, ushort* a8) { }
    internal static unsafe void nmt(global::AString* a0, char* a1, ushort* a2, ushort* a3) { }
    internal static void ElementIdToPublic(ElementIdProxy a0, ref global::Autodesk.Revit.DB.ElementId a1) { }
    internal static bool CreateSelectableInViewFilterProxy(global::Autodesk.Revit.DB.Document a0, global::Autodesk.Revit.DB.ElementId a1, bool a2) { return default; }
    internal static bool CreateSelectableInViewFilterProxy(global::Autodesk.Revit.DB.Document a0, global::Autodesk.Revit.DB.ElementId a1) { return default; }
    internal static unsafe void nmt(global::AString* a0, char* a1, ushort* a2, ushort* a3, ushort* a4) { }
    internal static unsafe void nmt(global::AString* a0, char* a1, ushort* a2) { }
    internal static unsafe void kpx(global::NativeStd.awy* a0) { }
    internal static unsafe void kol(global::NativeStd.azj* a0) { }
    /// <summary>
    /// In this stub memmove copies no bytes and returns nothing. The C runtime memmove copies a2
    /// bytes from a1 to a0, even when the two ranges overlap, and returns a0.
    /// </summary>
    internal static unsafe void memmove(void* a0, void* a1, ulong a2) { }
    internal static unsafe void kqe(ref global::System.Collections.Generic.ICollection<string> a0, crs_impl.avq* a1, ManagedProxyToNativeParameter a2, global::Autodesk.Revit.Proxy.Tags._api_proxytype_tag_set a3) { }
    internal static unsafe void kqg(ayu* a0, global::NativeStd.azb* a1, global::NativeStd.piecewise_construct_t* a2, global::NativeStd.ayz* a3, global::NativeStd.ValueMover* a4) { }
    internal static unsafe void kqk(ayu* a0, global::NativeStd.azb* a1, global::NativeStd.piecewise_construct_t* a2, global::NativeStd.aza* a3, global::NativeStd.ValueMover* a4) { }
    internal static unsafe global::NativeStd.azr* kuu(azl* a0, long a1, global::AString* a2) { return default; }
    internal static unsafe bool nry(global::AString* a0, global::AString* a1) { return default; }
    internal static unsafe long krx(azl* a0) { return default; }
    internal static unsafe void mbq(global::AString* a0, global::AString* a1) { }
    internal static unsafe int nua(global::AString* a0, object a1) { return default; }
    internal static unsafe object nly(global::AString* a0) { return default; }
    internal static void kxk() { }
    internal static unsafe void* kxl(ulong a0) { return default; }
    internal static unsafe void nug(global::Autodesk.Revit.UI.UIView* a0) { }
    internal static bool nvd() { return default; }
    internal static void nuf(bool a0) { }
    internal static unsafe void lbl(xd* a0, ref global::Autodesk.Revit.Proxy.UI.UIViewProxy a1, global::Autodesk.Revit.Proxy.Tags._api_proxytype_tag_owner a2) { }
    internal static unsafe void MoveMemoryChecked(void* a0, ulong a1, void* a2, ulong a3) { }
    internal static unsafe APIDockableFrame* ConstructDockableFrame(APIDockableFrame* a0) { return a0; }
    internal static unsafe void ___CxxCallUnwindDelDtor(delegate*<void*, void> a0, void* a1) { }
    internal static unsafe CRuntimeClass* GetFrameBaseRuntimeClass() { return default; }
    internal static unsafe AFX_MSGMAP* GetFrameBaseMessageMap() { return default; }
    internal static unsafe CRuntimeClass* GetManagerRuntimeClassCore() { return default; }
    internal static unsafe CRuntimeClass* GetManagerThisClass() { return default; }
    internal static unsafe bool AreSlotsEqual(NativeCore.PaneSlotView* a0, NativeCore.PaneSlot* a1) { return default; }
    internal static unsafe void DestructPaneId(global::Autodesk.Revit.UI.DockablePaneId* a0) { }
    internal static unsafe void DestructPaneData(APIDockablePaneData* a0) { }
    internal static unsafe void ClearIteratorBase(global::NativeStd.IteratorBase* a0) { }
    internal static unsafe long FindTreeNode(global::NativeStd.NodeContainer* a0, global::Autodesk.Revit.UI.DockablePaneId* a1) { return default; }
    internal static unsafe void DestructNodeContainer(global::NativeStd.NodeContainer* a0) { }
    internal static unsafe void FreeMemory(void* a0) { }
    internal static unsafe NativeStd.Node* AllocateMemory(ulong a0, ulong a1, void* a2) { return default; }
    internal static unsafe void DestructPaneEntry(global::NativeStd.PaneEntry* a0) { }
    internal static unsafe long BuildHeadNode(NodeValueAllocator* a0) { return default; }
    internal static unsafe AFX_MSGMAP* GetInteropBaseMessageMap() { return default; }
    internal static unsafe CRuntimeClass* GetFormViewRuntimeClass() { return default; }
    internal static unsafe AFX_MSGMAP* GetFormViewMessageMap() { return default; }
    internal static unsafe APIDockableFrameManager* frameManager;
    internal static unsafe void RegisterDockableView(APIDockableFrameManager* a0, APIDockableView* a1) { }
    internal static unsafe int FormViewPreCreateWindow(MFCFormView* a0, tagCREATESTRUCTW* a1) { return default; }
    internal static unsafe void DestroyInteropObject(DockablePaneInterop* a0, uint a1) { }
    internal static unsafe void DockablePaneStateToNativeCore(global::Autodesk.Revit.UI.DockablePaneState a0, ref DockablePaneStateProxy a1, global::Autodesk.Revit.UI.DockablePaneState** a2, global::AString* a3, FunctionIdProxy a4) { }
    internal static unsafe void EditorInteractionTypeToNativeCore(Autodesk.Revit.UI.EditorInteractionType a0, ref EditorInteractionTypeProxy a1, EditorInteractionType.Enum* a2, global::AString* a3, FunctionIdProxy a4) { }
    internal static unsafe int AccessibleHitTest(CWnd* a0, int a1, int a2, tagVARIANT* a3) { return default; }
    internal static unsafe int AccessibleLocation(CWnd* a0, global::tagVARIANT a1, int* a2, int* a3, int* a4, int* a5) { return default; }
    internal static unsafe int GetAccessibleName(CWnd* a0, global::tagVARIANT a1, char** a2) { return default; }
    internal static unsafe int GetAccessibleChild(CWnd* a0, global::tagVARIANT a1, IDispatch** a2) { return default; }
    internal static unsafe int GetAccessibleChildCount(CWnd* a0) { return default; }
    internal static unsafe void DockablePaneIdToNativeCore(global::Autodesk.Revit.UI.DockablePaneId a0, ref global::Autodesk.Revit.Proxy.UI.DockablePaneIdProxy a1, global::Autodesk.Revit.UI.DockablePaneId* a2, global::AString* a3, FunctionIdProxy a4) { }
    internal static unsafe void DockablePaneIdProxyToNativeCore(global::Autodesk.Revit.Proxy.UI.DockablePaneIdProxy a0, global::Autodesk.Revit.UI.DockablePaneId* a1, ManagedProxyToNativeParameter a2) { }
    internal static unsafe void DestructDlgView(MFCDlgView* a0) { }
    internal static unsafe void ElementIdToNativeCore(global::Autodesk.Revit.DB.ElementId a0, ref ElementIdProxy a1, global::Autodesk.Revit.DB.ElementId* a2, global::AString* a3, FunctionIdProxy a4) { }
    internal static void njd(object a0) { }
    internal static long nje() { return default; }
    internal static void njf() { }
    internal static unsafe delegate*<void>* jgh;
    internal static unsafe delegate*<void>* jgl;
    internal static ulong jgi { get; set; }
    internal static dynamic __scrt_native_dllmain_reason { get; set; }
    internal static bool njx() { return default; }
    internal static bool jhu { get; set; }
    internal static bool njy() { return default; }
    internal static bool jia { get; set; }
    internal static __scrt_native_startup_state __scrt_current_native_startup_state;
    internal static bool jhs { get; set; }
    internal static void nkb() { }
    internal static void _app_exit_callback() { }
    internal static void _exit_callback() { }
    internal static bool jhx { get; set; }
    internal static int jhv;
    internal static void nks() { }
    internal static unsafe void nkp(global::c.LanguageSupport* a0) { }
    internal static void jlc() { }
    internal static void jld() { }
    internal static unsafe void jlk(global::ATL.CImage.CInitGDIPlus* a0) { }
    internal static unsafe void jlw(global::NativeStd.gg* a0) { }
    internal static unsafe hu* nlj(ProxyLink* a0) { return default; }
    internal static unsafe void nod(ProxyLink* a0) { }
    internal static unsafe void nmp(ForbidDocumentChangeSetter* a0) { }
    internal static unsafe global::Autodesk.Revit.UI.IDropHandler jox(global::Autodesk.Revit.UI.IDropHandlerBridge* a0) { return default; }
    internal static unsafe void nmy(SpecialParameterValue* a0) { }
    internal static unsafe void nml(void* a0) { }
    internal static unsafe void nmx(global::Autodesk.Revit.DB.DoubleParameterValue* a0) { }
    internal static unsafe void nmh(void* a0) { }
    internal static unsafe void nmw(global::Autodesk.Revit.DB.FailureMessage* a0) { }
    internal static unsafe void jqj(global::NativeStd.yp* a0) { }
    internal static unsafe void jqn(wn* a0, wn* a1) { }
    internal static unsafe ReferenceableClass* nlk(ReferenceableClass* a0) { return default; }
    internal static unsafe void nmz(ProxyLink* a0, ReferenceableClass* a1) { }
    internal static unsafe void nms(GRepHolder* a0) { }
    internal static unsafe void jnn(string a0, global::AString* a1, object a2) { }
    internal static unsafe void nmt(global::AString* a0, char* a1, ushort* a2, ushort* a3, ushort* a4, ushort* a5) { }
    internal static unsafe void jnn(string a0, global::AString* a1, ManagedProxyToNativeParameter a2) { }
    internal static unsafe void jsb(void* a0, ulong a1, void* a2, ulong a3) { }
    internal static unsafe void jsi(APIDropHandlerFirewall* a0) { }
    internal static unsafe APIDropHandlerFirewall* noi(ProxyLink* a0) { return default; }
    internal static unsafe void nll(ProxyLink* a0, ReferenceableClass* a1) { }
    internal static unsafe bool nos(IDropHandler* a0) { return default; }
    /// <summary>
    /// In this stub EnterCriticalSection returns at once, so nothing is excluded. The Win32 call
    /// blocks until the calling thread owns the section.
    /// </summary>
    internal static unsafe void EnterCriticalSection(_RTL_CRITICAL_SECTION* a0) { }
    /// <summary>
    /// In this stub LeaveCriticalSection releases nothing. The Win32 call gives up one level of the
    /// calling thread's ownership.
    /// </summary>
    internal static unsafe void LeaveCriticalSection(_RTL_CRITICAL_SECTION* a0) { }
    internal static unsafe global::Autodesk.Revit.UI.IExternalEventHandler jtr(global::Autodesk.Revit.UI.IExternalEventHandlerBridge* a0) { return default; }
    internal static unsafe void nmt(global::AString* a0, char* a1, ushort* a2, ushort* a3, ushort* a4, ushort* a5, ushort* a6) { }
    internal static unsafe bool nph(global::Autodesk.Revit.UI.IExternalEventHandler* a0) { return default; }
    internal static unsafe void jxr(ProxyLinkHandle* a0, ProxyLinkHandle* a1) { }
    internal static void nrb(object a0, APIStatus a1) { }
    internal static unsafe object apiAppInfoForWrite(ADocument* a0) { return default; }
    internal static void nrb(object a0, object a1) { }
    internal static unsafe void khk(void* a0, ulong a1, void* a2, ulong a3) { }
    internal static unsafe void jwo(APIPickFilter* a0) { }
    internal static bool nqk(SnapType a0) { return default; }
    internal static void nqj(SnapType a0, bool a1) { }
    internal static unsafe void npr(SketchingProperties* a0) { }
    internal static unsafe GTransformStack.GTransformData* nqe(long a0) { return default; }
    internal static unsafe void jyy(global::NativeStd.amu* a0) { }
    internal static unsafe void nps(Pick* a0) { }
    internal static unsafe void npj(void* a0) { }
    internal static void ConvertProxyToDuctPressureDropUIDataItemCore(Autodesk.Revit.Proxy.UI.Mechanical.DuctFittingAndAccessoryPressureDropUIDataItemProxy a0, ref global::Autodesk.Revit.UI.Mechanical.DuctFittingAndAccessoryPressureDropUIDataItem a1) { }
    internal static void ConvertProxyToElementIdCore(Autodesk.Revit.Proxy.DB.ElementIdProxy a0, ref global::Autodesk.Revit.DB.ElementId a1) { }
    internal static void ConvertProxyToFabricationPartSizeMapCore(Autodesk.Revit.Proxy.DB.Fabrication.FabricationPartSizeMapProxy a0, ref Autodesk.Revit.DB.Fabrication.FabricationPartSizeMap a1) { }
    internal static void ConvertProxyToExternalResourceLoadDataCore(Autodesk.Revit.Proxy.DB.ExternalResourceLoadDataProxy a0, ref Autodesk.Revit.DB.ExternalResourceLoadData a1) { }
    internal static void DuctPressureDropUIDataItemToPublic(Autodesk.Revit.Proxy.UI.Mechanical.DuctFittingAndAccessoryPressureDropUIDataItemProxy a0, ref global::Autodesk.Revit.UI.Mechanical.DuctFittingAndAccessoryPressureDropUIDataItem a1) { }
    internal static void FabricationPartSizeMapToPublic(Autodesk.Revit.Proxy.DB.Fabrication.FabricationPartSizeMapProxy a0, ref Autodesk.Revit.DB.Fabrication.FabricationPartSizeMap a1) { }
    internal static void ExternalResourceLoadDataToPublic(Autodesk.Revit.Proxy.DB.ExternalResourceLoadDataProxy a0, ref Autodesk.Revit.DB.ExternalResourceLoadData a1) { }
    internal static void kdk(long a0, long a1) { }
    internal static void nrd(long a0) { }
    internal static unsafe void jvo(global::Autodesk.Revit.DB.Element* a0, ref Autodesk.Revit.Proxy.DB.ElementProxy a1) { }
    internal static unsafe bool npx(AObject* a0, ARuntimeClass* a1) { return default; }
    internal static unsafe void jvn(DBView* a0, ref Autodesk.Revit.Proxy.DB.ViewProxy a1) { }
    internal static unsafe void kdk(global::NativeStd.mn* a0, mo* a1) { }
    internal static unsafe NativeStd.kh* nre(ulong a0, ulong a1, long a2) { return default; }
    internal static unsafe ARuntimeClass* npw() { return default; }
    internal static unsafe void kfe(acj* a0, global::NativeStd.adc* a1, global::NativeStd.piecewise_construct_t* a2, global::NativeStd.adb* a3, global::NativeStd.ValueMover* a4) { }
    internal static unsafe void kfm(global::NativeStd.ach* a0, acj* a1) { }
    internal static unsafe long kfo(acj* a0) { return default; }
    internal static unsafe global::NativeStd.na* kgo(mo* a0, long a1, global::Autodesk.Revit.DB.ElementId* a2) { return default; }
    internal static unsafe ARuntimeClass* nqa(ARuntimeClass* a0) { return default; }
    internal static unsafe void kvw(global::NativeStd.ava* a0, global::NativeStd.ava* a1) { }
    internal static unsafe void nsl(IPostCommandHandler* a0) { }
    internal static unsafe void nrx(AddInManifest* a0) { }
    internal static unsafe bool kkj(NativeCore.avu* a0, NativeCore.avs* a1) { return default; }
    internal static void kol(long a0) { }
    internal static unsafe void kni(global::System.Collections.Generic.ICollection<string> a0, ref global::System.Collections.Generic.ICollection<string> a1, crs_impl.avq* a2, global::AString* a3, Autodesk.Revit.Proxy.Exceptions.FunctionIdProxy a4) { }
    internal static void nit(Autodesk.Revit.Proxy.DB.ReferenceProxy a0, ref global::Autodesk.Revit.DB.Reference a1) { }
    internal static void niv(Autodesk.Revit.Proxy.UI.Plumbing.PipeFittingAndAccessoryPressureDropUIDataItemProxy a0, ref Autodesk.Revit.UI.Plumbing.PipeFittingAndAccessoryPressureDropUIDataItem a1) { }
    internal static void niw(Autodesk.Revit.Proxy.UI.ProjectBrowserItemInfoProxy a0, ref global::Autodesk.Revit.UI.ProjectBrowserItemInfo a1) { }
    internal static void nix(Autodesk.Revit.Proxy.UI.RevitFileInfoProxy a0, ref global::Autodesk.Revit.UI.RevitFileInfo a1) { }
    internal static void ReferenceProxyToPublic(Autodesk.Revit.Proxy.DB.ReferenceProxy a0, ref global::Autodesk.Revit.DB.Reference a1) { }
    internal static void PipeFittingPressureDropUIDataItemProxyToPublic(Autodesk.Revit.Proxy.UI.Plumbing.PipeFittingAndAccessoryPressureDropUIDataItemProxy a0, ref PipeFittingAndAccessoryPressureDropUIDataItem a1) { }
    internal static void ProjectBrowserItemInfoProxyToPublic(Autodesk.Revit.Proxy.UI.ProjectBrowserItemInfoProxy a0, ref global::Autodesk.Revit.UI.ProjectBrowserItemInfo a1) { }
    internal static void RevitFileInfoProxyToPublic(Autodesk.Revit.Proxy.UI.RevitFileInfoProxy a0, ref global::Autodesk.Revit.UI.RevitFileInfo a1) { }
    internal static unsafe void lnr(Autodesk.Revit.Proxy.DB.ElementIdProxy a0, global::Autodesk.Revit.DB.ElementId* a1, ManagedProxyToNativeParameter a2) { }
    /// <summary>
    /// In this stub EndDialog leaves the dialog open. The Win32 call ends a modal dialog and makes
    /// its result the return value of the call that created it.
    /// </summary>
    internal static unsafe void EndDialog(HWND__* a0, long a1) { }
    internal static unsafe AFX_MSGMAP* lol() { return default; }
    internal static unsafe void lpv(global::NativeStd.gd* a0) { }
    internal static unsafe void lrh(byte* a0, byte* a1, byte* a2) { }
    internal static unsafe byte* lrl(byte* a0, byte* a1, byte* a2) { return default; }
    internal static unsafe int lrs(CDialog* a0, ulong a1, CWnd* a2) { return default; }
    internal static unsafe int nzc(CWnd* a0) { return default; }
    internal static void AfxTryCleanup() { }
    /// <summary>
    /// In this stub AfxThrowMemoryException returns normally, so the caller runs on past it. The
    /// MFC function throws a CMemoryException and never returns.
    /// </summary>
    internal static void AfxThrowMemoryException() { }
    /// <summary>
    /// In this stub AfxThrowOleException returns normally. The MFC function throws a COleException
    /// that carries the given status code.
    /// </summary>
    internal static void AfxThrowOleException(int a0) { }
    internal static unsafe int nlt(_RTL_CRITICAL_SECTION* a0, uint a1, uint a2) { return default; }
    /// <summary>
    /// In this stub GetLastError always gives 0. The Win32 call gives the calling thread's
    /// last-error code.
    /// </summary>
    internal static uint GetLastError() { return default; }
    /// <summary>
    /// In this stub DeleteCriticalSection frees nothing. The Win32 call releases the resources of a
    /// section that no thread owns.
    /// </summary>
    internal static unsafe void DeleteCriticalSection(_RTL_CRITICAL_SECTION* a0) { }
    /// <summary>
    /// In this stub SysStringByteLen always gives 0. The OLE call gives the byte length of the
    /// BSTR, and 0 only for a null or empty one.
    /// </summary>
    internal static unsafe uint SysStringByteLen(char* a0) { return default; }
    /// <summary>
    /// In this stub SysAllocStringByteLen always gives null, which callers see as the out-of-memory
    /// result. The OLE call allocates a BSTR of a1 bytes and copies them from a0 when a0 is not
    /// null.
    /// </summary>
    internal static unsafe char* SysAllocStringByteLen(sbyte* a0, uint a1) { return default; }
    /// <summary>
    /// In this stub VariantCopy gives 0, which is S_OK, so it reports success without copying. The
    /// OLE call frees the destination and then copies the source into it.
    /// </summary>
    internal static unsafe int VariantCopy(tagVARIANT* a0, tagVARIANT* a1) { return default; }
    /// <summary>
    /// In this stub _atexit_m registers nothing, so a0 never runs. The C runtime registers a0 to
    /// run when the module's runtime shuts down.
    /// </summary>
    internal static unsafe void _atexit_m(delegate*<void> a0) { }
    internal static void lvq() { }
    internal static void lvy() { }
    internal static unsafe void __ExceptionPtrDestroy(void* a0) { }
    internal static unsafe void lye(global::ATL.bra* a0) { }
    internal static unsafe bool oam(global::Autodesk.Revit.DB.ElementId* a0, global::Autodesk.Revit.DB.ElementId* a1) { return default; }
    internal static unsafe long keo(mo* a0) { return default; }
    internal static unsafe void mbr(global::ATL.PointerWrapper* a0, string a1) { }
    /// <summary>
    /// In this stub AfxGetStringManager gives null. MFC gives the string manager that CString uses
    /// for its allocations.
    /// </summary>
    internal static unsafe global::ATL.IAtlStringMgr* AfxGetStringManager() { return default; }
    internal static unsafe long* jkl { get; set; }
    internal static long oaz() { return default; }
    internal static unsafe void mdz(ExternalCommand* a0, ref Autodesk.RevitAddIns.RevitAddInCommand a1) { }
    internal static unsafe bool mfd(NativeCore.cdj* a0, NativeCore.cdh* a1) { return default; }
    internal static void mfo(ulong a0) { }
    internal static unsafe MFCDlgView* nyi() { return default; }
    internal static unsafe bool nyl(MFCDlgView* view) { return default; }
    internal static unsafe void nyk(MFCDlgView* view) { }
    internal static unsafe void nyj(MFCDlgView* view) { }
    /// <summary>
    /// In this stub DestroyWindow leaves the window in place. The Win32 call destroys the window
    /// and its child windows.
    /// </summary>
    internal static void DestroyWindow(long hwnd) { }
    /// <summary>
    /// In this stub operator new gives null. The C++ operator new either returns size bytes of
    /// storage or throws bad_alloc, and never returns null.
    /// </summary>
    internal static unsafe void* @new(ulong size) { return default; }
    /// <summary>
    /// In this stub __ehvec_dtor calls no destructor. The C++ runtime helper runs destructor on
    /// each of the count elements of size bytes, last to first.
    /// </summary>
    internal static unsafe void __ehvec_dtor(void* ptr, ulong size, ulong count, delegate*<void*, void> destructor) { }
}

internal enum __scrt_native_startup_state { Uninitialized, Initializing, Initialized }
