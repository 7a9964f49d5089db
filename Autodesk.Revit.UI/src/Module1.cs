internal partial class Module1 {
    /// <summary>
    /// Stores nativePathArg as a raw 64-bit value in the first eight bytes of self. Any pointer
    /// already there is overwritten, not released.
    /// </summary>
    internal static unsafe void SetGraphicsPathNative(Gdiplus.GraphicsPath* self, Gdiplus.GpPath* nativePathArg) {
        *(long*)self = (long)nativePathArg;
    }
    /// <summary>
    /// Runs jlc and then jld in that order, then returns self so the call can be chained.
    /// </summary>
    internal static unsafe ATL.ATLImplementationDetails.CImageStaticInitializer* InitializeImageStatics(ATL.ATLImplementationDetails.CImageStaticInitializer* self) {
        jlc();
        jld();
        return self;
    }
    /// <summary>
    /// Passes self to jlk unchanged and does no other work.
    /// </summary>
    internal static unsafe void InitializeGdiPlus(ATL.CImage.CInitGDIPlus* self) {
        jlk(self);
    }
    /// <summary>
    /// Writes type into the first four bytes of self. Returns self so the result can be chained
    /// into further calls.
    /// </summary>
    internal static unsafe EoaType* SetEoaType(EoaType* self, int type) {
        *(int*)self = type;
        return self;
    }
    /// <summary>
    /// Reinterprets self as NativeStd.gg and hands it to jlw. This is the same routine ReleaseStdGg
    /// uses, so both types go through one release path.
    /// </summary>
    internal static unsafe void ReleaseStdHandle(StreamBuffer64* self) {
        jlw((NativeStd.gg*)self);
    }
    /// <summary>
    /// Returns the held page pointer and clears the slot, so ownership moves to the caller and a
    /// later release of the slot finds zero. An empty slot yields null.
    /// </summary>
    internal static unsafe APIUIUnmanaged.CustomOptionsPage* TakeCustomOptionsPage(gc* self) {
        long held = *(long*)self;
        *(long*)self = 0L;
        return (APIUIUnmanaged.CustomOptionsPage*)held;
    }
    /// <summary>
    /// Overwrites the slot with p without touching the pointer already stored there. A previous
    /// page must be taken or released first, or it can no longer be reached through the slot.
    /// </summary>
    internal static unsafe gc* StoreCustomOptionsPage(gc* self, APIUIUnmanaged.CustomOptionsPage* p) {
        *(long*)self = (long)p;
        return self;
    }
    internal static unsafe void ReleaseStdGg(NativeStd.gg* self) {
        jlw(self);
    }
    /// <summary>
    /// Casts the result of nlj on the link to hu. The pointer is not checked, so a null target
    /// comes back as null.
    /// </summary>
    internal static unsafe hu* GetHuFromProxy(fl* self) {
        return (hu*)nlj((ProxyLink*)self);
    }
    internal static unsafe hv* GetHvFromProxy(fk* self) {
        return (hv*)nlj((ProxyLink*)self);
    }
    /// <summary>
    /// Identity function: returns _Arg unchanged.
    /// </summary>
    internal static unsafe StreamBuffer64* AsStdHandle(StreamBuffer64* _Arg) {
        return _Arg;
    }
    internal static unsafe void ReleaseRestoredTabInfo(CMFCRestoredTabInfo* self) {
        nlw((PointerWrapper*)self);
    }
    /// <summary>
    /// Returns self without reading other, so the contents of self stay as they were.
    /// </summary>
    [System.Runtime.CompilerServices.SpecialName]
    internal static unsafe ValueMover* AssignStdMg(ValueMover* self, ValueMover* other) {
        return self;
    }
    /// <summary>
    /// Signed zero or negative inputs pass through as they are. Positive inputs keep only their low
    /// 16 bits, OR-ed with 0x80070000. Example: 5 becomes 0x80070005, which reads as the int
    /// -2147024891. 65541 (0x10005) gives the same result, because its bit 16 is dropped. 0 stays
    /// 0.
    /// </summary>
    internal static int HRESULT_FROM_WIN32(uint x) {
        uint result;
        if ((int)x <= 0) {
            result = x;
        } else {
            result = x & 65535u | 2147942400u;
        }
        return (int)result;
    }
    internal static unsafe void* AllocateRaw(ulong nSize) {
        return @new(nSize);
    }
    /// <summary>
    /// Placement-delete counterpart of AllocatePlacement. It does nothing, because that overload
    /// never allocates.
    /// </summary>
    internal static unsafe void delete(void* pointer, void* where, az.__clr_placement_new_t tag) {
    }
    /// <summary>
    /// Returns _Where unchanged: the caller supplies the memory. size and tag are never read; the
    /// tag only selects this overload.
    /// </summary>
    internal static unsafe void* AllocatePlacement(ulong size, void* _Where, az.__clr_placement_new_t tag) {
        return _Where;
    }
    internal static unsafe void FreeRaw(void* p) {
        delete(p);
    }
    /// <summary>
    /// Empty handler: all arguments are ignored, so swapping documents has no effect here.
    /// </summary>
    internal static unsafe void HandleDocumentSwapBefore(APIDropHandlerFirewall* self, ADocument* pOldADoc, ADocument* pNewADoc) {
    }
    /// <summary>
    /// Empty handler, like HandleDocumentSwapBefore.
    /// </summary>
    internal static unsafe void HandleDocumentSwapAfter(APIDropHandlerFirewall* self, ADocument* pOldADoc, ADocument* pNewADoc) {
    }
    /// <summary>
    /// Reinterprets self as a ProxyLink and passes it to nod.
    /// </summary>
    internal static unsafe void ReleaseProxyLink(vu* self) {
        nod((ProxyLink*)self);
    }
    /// <summary>
    /// Builds a new proxy from a copy of the native ElementId. Whatever managedObj referred to
    /// before is replaced.
    /// </summary>
    internal static unsafe void ConvertNativeElementIdToProxy(ElementId* nativeObj, ref Autodesk.Revit.Proxy.DB.ElementIdProxy managedObj) {
        managedObj = new Autodesk.Revit.Proxy.DB.ElementIdProxy(*nativeObj);
    }
    /// <summary>
    /// Reads the first eight bytes of the wrapper as a signed 64-bit value.
    /// </summary>
    internal static unsafe long ReadInt64Wrapper(Int64Wrapper* self) {
        return *(long*)self;
    }
    [return: System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.U1)]
    internal static unsafe bool CanChangeElementRestricted(RestrictDocumentChangeSetter* self, ElementId elementId) {
        return false;
    }
    [return: System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.U1)]
    internal static unsafe bool CanDeleteElementRestricted(RestrictDocumentChangeSetter* self, ElementId elementId) {
        return false;
    }
    /// <summary>
    /// Runs nmp first. The 24-byte storage is freed only when bit 0 of flags is set. Without that
    /// bit the object is torn down but its memory stays with the caller. self is returned either
    /// way.
    /// </summary>
    internal static unsafe void* DestroyForbidDocumentChangeSetter(ForbidDocumentChangeSetter* self, uint flags) {
        nmp(self);
        if ((flags & 1u) != 0u) {
            delete((void*)self, 24ul);
        }
        return (void*)self;
    }
    /// <summary>
    /// Zeroes the slot without releasing what it held. Use it only on fresh storage.
    /// </summary>
    internal static unsafe NativeBlock022* InitializeXaNull(NativeBlock022* self) {
        *(long*)self = 0L;
        return self;
    }
    [return: System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.U1)]
    internal static unsafe bool HasDropHandlerBridgeTarget(Autodesk.Revit.UI.IDropHandlerBridge* self) {
        int hasTarget;
        if (null == jox(self)) {
            hasTarget = 0;
        } else {
            hasTarget = 1;
        }
        return (byte)hasTarget != 0;
    }
    /// <summary>
    /// Same teardown as DestroyForbidDocumentChangeSetter with bit 0 set: nmp, then a 24-byte
    /// delete. The slot is zeroed afterwards, so a repeated call finds null and does nothing.
    /// </summary>
    internal static unsafe void ReleaseForbidDocumentChangeSetter(NativeBlock022* self) {
        ForbidDocumentChangeSetter* held = (ForbidDocumentChangeSetter*)*(long*)self;
        if (held != null) {
            nmp(held);
            delete((void*)held, 24ul);
        }
        *(long*)self = 0L;
    }
    [System.Security.SecurityCritical]
    [System.Diagnostics.DebuggerStepThrough]
    internal static unsafe void FreeGCHandleStorage(wz* self) {
        nint handlePointer = new System.IntPtr(*(long*)self);
        System.Runtime.InteropServices.GCHandle handle = (System.Runtime.InteropServices.GCHandle)handlePointer;
        handle.Free();
        *(long*)self = 0L;
    }
    [System.Runtime.CompilerServices.SpecialName]
    internal static unsafe wz* CopyGCHandle(wz* self, wz* source) {
        nint sourcePointer = new System.IntPtr(*(long*)source);
        nint copyPointer;
        System.Runtime.InteropServices.GCHandle sourceHandle = (System.Runtime.InteropServices.GCHandle)sourcePointer;
        copyPointer = (nint)System.Runtime.InteropServices.GCHandle.Alloc(sourceHandle.Target);
        *(long*)self = (long)copyPointer.ToPointer();
        return self;
    }
    /// <summary>
    /// GCHandle.Alloc with the default Normal type keeps target from being collected until
    /// FreeGCHandleStorage frees the handle.
    /// </summary>
    internal static unsafe wz* AllocateGCHandle(wz* self, object target) {
        nint handlePointer = (nint)System.Runtime.InteropServices.GCHandle.Alloc(target);
        *(long*)self = (long)handlePointer.ToPointer();
        return self;
    }
    /// <summary>
    /// Teardown goes through nmy and then nml, the same path DestroySpecialParameterValue takes
    /// when bit 0 of flags is set and bit 2 is clear. The slot is zeroed, so repeat calls do
    /// nothing.
    /// </summary>
    internal static unsafe void ReleaseSpecialParameterValue(NativeBlock130* self) {
        SpecialParameterValue* held = (SpecialParameterValue*)*(long*)self;
        if (held != null) {
            nmy(held);
            nml((void*)held);
        }
        *(long*)self = 0L;
    }
    /// <summary>
    /// Same pattern as ReleaseSpecialParameterValue, using nmx and nmh for the double value.
    /// </summary>
    internal static unsafe void ReleaseDoubleParameterValue(xx* self) {
        DoubleParameterValue* held = (DoubleParameterValue*)*(long*)self;
        if (held != null) {
            nmx(held);
            nmh((void*)held);
        }
        *(long*)self = 0L;
    }
    /// <summary>
    /// Uses nmw and a 184-byte delete, matching DestroyFailureMessage with bit 0 set. The slot is
    /// then cleared.
    /// </summary>
    internal static unsafe void ReleaseFailureMessage(wr* self) {
        FailureMessage* held = (FailureMessage*)*(long*)self;
        if (held != null) {
            nmw(held);
            delete((void*)held, 184ul);
        }
        *(long*)self = 0L;
    }
    /// <summary>
    /// other is cleared before self is written, so when both point at the same slot the pointer is
    /// read, zeroed and written back, and it survives. A pointer previously in a different self is
    /// overwritten, not released.
    /// </summary>
    internal static unsafe wr* MoveFailureMessage(wr* self, wr* other) {
        FailureMessage* held = (FailureMessage*)*(long*)other;
        *(long*)other = 0L;
        *(long*)self = (long)held;
        return self;
    }
    internal static unsafe void ReleaseStdYp(NativeStd.yp* self) {
        jqj(self);
    }
    /// <summary>
    /// self is zeroed before jqn runs, so jqn never sees leftover bytes in self.
    /// </summary>
    internal static unsafe wn* InitializeWnFrom(wn* self, wn* other) {
        *(long*)self = 0L;
        jqn(self, other);
        return self;
    }
    /// <summary>
    /// Deliberately empty: there is nothing to release.
    /// </summary>
    internal static unsafe void NoOpReleaseWl(NativeCore.wl* self) {
    }
    /// <summary>
    /// Reads the target of wp through nlj. A non-null target is converted through nlk; a null
    /// target stays null without calling nlk. The result is stored into self with nmz.
    /// </summary>
    internal static unsafe vu* AssignProxyLinkFromNative(vu* self, vu* wp) {
        ReferenceableClass* referenced;
        APIDropHandlerFirewall* target = (APIDropHandlerFirewall*)nlj((ProxyLink*)wp);
        if (target != null) {
            referenced = nlk((ReferenceableClass*)target);
        } else {
            referenced = null;
        }
        nmz((ProxyLink*)self, referenced);
        return self;
    }
    /// <summary>
    /// nmy always runs. Bit 0 of flags decides whether storage is freed at all. If bit 2 is also
    /// set, the 32-byte sized delete is used; otherwise nml is. Example: flags 1 gives nml, flags 5
    /// gives delete, flags 0 frees nothing.
    /// </summary>
    internal static unsafe void* DestroySpecialParameterValue(SpecialParameterValue* self, uint flags) {
        nmy(self);
        if ((flags & 1u) != 0u) {
            if ((flags & 4u) == 0u) {
                nml((void*)self);
            } else {
                delete((void*)self, 32ul);
            }
        }
        return (void*)self;
    }
    /// <summary>
    /// Same flag handling as DestroySpecialParameterValue, with nmx for teardown and nmh as the
    /// non-sized release.
    /// </summary>
    internal static unsafe void* DestroyDoubleParameterValue(DoubleParameterValue* self, uint flags) {
        nmx(self);
        if ((flags & 1u) != 0u) {
            if ((flags & 4u) == 0u) {
                nmh((void*)self);
            } else {
                delete((void*)self, 32ul);
            }
        }
        return (void*)self;
    }
    /// <summary>
    /// Only bit 0 of flags matters here. When set, the 184-byte block is deleted after nmw;
    /// otherwise only nmw runs.
    /// </summary>
    internal static unsafe void* DestroyFailureMessage(FailureMessage* self, uint flags) {
        nmw(self);
        if ((flags & 1u) != 0u) {
            delete((void*)self, 184ul);
        }
        return (void*)self;
    }
    /// <summary>
    /// count is in 48-byte elements: 3 moves 144 bytes. memmove allows the ranges to overlap. The
    /// bool argument is ignored.
    /// </summary>
    internal static unsafe void CopyMemory48Bytes(void* toObj, void* fromObj, ulong count, [System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.U1)] bool unused) {
        memmove(toObj, fromObj, count * 48ul);
    }
    /// <summary>
    /// count is in 8-byte elements: 4 moves 32 bytes. Overlap is allowed and the bool is ignored.
    /// </summary>
    internal static unsafe void CopyMemory8Bytes(void* toObj, void* fromObj, ulong count, [System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.U1)] bool unused) {
        memmove(toObj, fromObj, count * 8ul);
    }
    /// <summary>
    /// Returns the held message and clears the slot, so ReleaseFailureMessage afterwards will not
    /// destroy it.
    /// </summary>
    internal static unsafe FailureMessage* TakeFailureMessage(wr* self) {
        long held = *(long*)self;
        *(long*)self = 0L;
        return (FailureMessage*)held;
    }
    internal static unsafe void NoOpReleaseYv(NativeCore.yv* self) {
    }
    /// <summary>
    /// Reads the link target through nlj. Compare GetProxyLinkTargetNoInit, which uses noi instead.
    /// </summary>
    internal static unsafe APIDropHandlerFirewall* GetProxyLinkTarget(vu* self) {
        return (APIDropHandlerFirewall*)nlj((ProxyLink*)self);
    }
    /// <summary>
    /// Same steps as AssignProxyLinkFromTarget: nlk for non-null, null otherwise, then nmz. It just
    /// returns nothing.
    /// </summary>
    internal static unsafe void SetProxyLinkTarget(vu* self, APIDropHandlerFirewall* ptr) {
        ReferenceableClass* referenced;
        if (ptr != null) {
            referenced = nlk((ReferenceableClass*)ptr);
        } else {
            referenced = null;
        }
        nmz((ProxyLink*)self, referenced);
    }
    /// <summary>
    /// Runs nms; when bit 0 of flags is set, the 48-byte block is also deleted.
    /// </summary>
    internal static unsafe void* DestroyGRepHolder(GRepHolder* self, uint flags) {
        nms(self);
        if ((flags & 1u) != 0u) {
            delete((void*)self, 48ul);
        }
        return (void*)self;
    }
    /// <summary>
    /// Moves the pointer from other into self and leaves other zero. The third argument is never
    /// read. Anything self held is overwritten.
    /// </summary>
    internal static unsafe NativeBlock102* MoveDoubleParameterValueTo(NativeBlock102* self, xx* other, void* unused) {
        DoubleParameterValue* held = (DoubleParameterValue*)*(long*)other;
        *(long*)other = 0L;
        *(long*)self = (long)held;
        return self;
    }
    /// <summary>
    /// Same move as MoveDoubleParameterValueTo, but from a special-value slot. This lets one
    /// NativeBlock102 slot receive either kind.
    /// </summary>
    internal static unsafe NativeBlock102* MoveSpecialParameterValueTo(NativeBlock102* self, NativeBlock130* other, void* unused) {
        SpecialParameterValue* held = (SpecialParameterValue*)*(long*)other;
        *(long*)other = 0L;
        *(long*)self = (long)held;
        return self;
    }
    /// <summary>
    /// Passes null as the conversion parameter to jnn, unlike ConvertManagedStringToNative, which
    /// forwards its convParam.
    /// </summary>
    internal static unsafe void ConvertStringToNative(string managedObj, AString* nativeObj) {
        jnn(managedObj, nativeObj, null);
    }
    /// <summary>
    /// Wraps a copy of the native id in a proxy, then maps it to the public type. If no creator is
    /// registered, managedObj keeps its previous value.
    /// </summary>
    internal static unsafe void ConvertNativeToElementId(ElementId* nativeObj, ref Autodesk.Revit.DB.ElementId managedObj) {
        ConvertProxyToPublicElementId(new Autodesk.Revit.Proxy.DB.ElementIdProxy(*nativeObj), ref managedObj);
    }
    /// <summary>
    /// Hands the pointer to the caller and clears the slot so the slot's owner no longer frees it.
    /// </summary>
    internal static unsafe SpecialParameterValue* TakeSpecialParameterValue(NativeBlock130* self) {
        long held = *(long*)self;
        *(long*)self = 0L;
        return (SpecialParameterValue*)held;
    }
    /// <summary>
    /// Overwrites without releasing the previous pointer; take or release it first.
    /// </summary>
    internal static unsafe NativeBlock130* StoreSpecialParameterValue(NativeBlock130* self, SpecialParameterValue* p) {
        *(long*)self = (long)p;
        return self;
    }
    /// <summary>
    /// Take counterpart for the double-value slot: returns the pointer and zeroes the slot.
    /// </summary>
    internal static unsafe DoubleParameterValue* TakeDoubleParameterValue(xx* self) {
        long held = *(long*)self;
        *(long*)self = 0L;
        return (DoubleParameterValue*)held;
    }
    /// <summary>
    /// Overwrites without releasing the previous pointer, like StoreSpecialParameterValue.
    /// </summary>
    internal static unsafe xx* StoreDoubleParameterValue(xx* self, DoubleParameterValue* p) {
        *(long*)self = (long)p;
        return self;
    }
    /// <summary>
    /// Identity function: returns _Arg unchanged.
    /// </summary>
    internal static unsafe double* DoublePointerIdentity(double* _Arg) {
        return _Arg;
    }
    /// <summary>
    /// Identity function: returns _Arg unchanged.
    /// </summary>
    internal static unsafe Err* ErrPointerIdentity(Err* _Arg) {
        return _Arg;
    }
    /// <summary>
    /// The managed reference is written into the proxy slot before jnn runs, so the proxy slot is
    /// already set when native conversion starts. A null conversion parameter is passed.
    /// </summary>
    internal static unsafe void ConvertStringToProxyAndNative(string managedObj, string* proxyObj, AString* nativeObj) {
        *(object*)proxyObj = managedObj;
        jnn(managedObj, nativeObj, null);
    }
    /// <summary>
    /// char and ushort are both 16-bit units, so the casts only change the pointer type for nmt.
    /// Exactly four arguments are forwarded after fmt.
    /// </summary>
    internal static unsafe void FormatAString5(AString* self, char* fmt, char* arg1, char* arg2, char* arg3, char* arg4) {
        nmt(self, fmt, (ushort*)arg1, (ushort*)arg2, (ushort*)arg3, (ushort*)arg4);
    }
    /// <summary>
    /// One proxy instance feeds both outputs, so proxyObj and the source of managedObj are the same
    /// object.
    /// </summary>
    internal static unsafe void ConvertNativeElementIdWithBoth(ElementId* nativeObj, ref Autodesk.Revit.Proxy.DB.ElementIdProxy proxyObj, ref Autodesk.Revit.DB.ElementId managedObj) {
        Autodesk.Revit.Proxy.DB.ElementIdProxy proxy = new Autodesk.Revit.Proxy.DB.ElementIdProxy(*nativeObj);
        proxyObj = proxy;
        ConvertProxyToPublicElementId(proxy, ref managedObj);
    }
    /// <summary>
    /// Copies the reference only. Strings are immutable, so sharing the instance is enough.
    /// </summary>
    internal static void CopyStringToProxy(string pPublicObj, ref string pProxyObj) {
        pProxyObj = pPublicObj;
    }
    /// <summary>
    /// managedObj is passed by ref but only read. convParam is forwarded to jnn unchanged.
    /// </summary>
    internal static unsafe void ConvertManagedStringToNative(ref string managedObj, AString* nativeObj, ManagedProxyToNativeParameter convParam) {
        jnn(managedObj, nativeObj, convParam);
    }
    /// <summary>
    /// Same as ConvertNativeElementIdToProxy: a new proxy from a copy of the native id.
    /// </summary>
    internal static unsafe void ConvertNativeElementIdToProxyRef(ElementId* nativeObj, ref Autodesk.Revit.Proxy.DB.ElementIdProxy managedObj) {
        managedObj = new Autodesk.Revit.Proxy.DB.ElementIdProxy(*nativeObj);
    }
    /// <summary>
    /// Delegates to ConvertProxyToPublicElementId with the same null and missing-creator behavior.
    /// </summary>
    internal static void ConvertProxyToElementId(Autodesk.Revit.Proxy.DB.ElementIdProxy pProxyObj, ref Autodesk.Revit.DB.ElementId pPublicObj) {
        ConvertProxyToPublicElementId(pProxyObj, ref pPublicObj);
    }
    /// <summary>
    /// The tag is never read; it only selects this overload. The reference is copied as is.
    /// </summary>
    internal static void CopyStringToProxyTagged(string publicObj, ref string proxyObj, _api_publictype_tag_implicit tag) {
        proxyObj = publicObj;
    }
    /// <summary>
    /// The tag only selects the overload. Conversion is jnn with the given convParam.
    /// </summary>
    internal static unsafe void ConvertStringToNativeTagged(string managedObj, AString* nativeObj, ManagedProxyToNativeParameter convParam, _api_proxytype_tag_astring tag) {
        jnn(managedObj, nativeObj, convParam);
    }
    /// <summary>
    /// The tag only selects the overload; the body matches ConvertNativeElementIdToProxy.
    /// </summary>
    internal static unsafe void ConvertNativeElementIdTagged(ElementId* nativeObj, ref Autodesk.Revit.Proxy.DB.ElementIdProxy managedObj, _api_proxytype_tag_elementid tag) {
        managedObj = new Autodesk.Revit.Proxy.DB.ElementIdProxy(*nativeObj);
    }
    /// <summary>
    /// The tag only selects the overload; it delegates like ConvertProxyToElementId.
    /// </summary>
    internal static void ConvertProxyToElementIdTagged(Autodesk.Revit.Proxy.DB.ElementIdProxy pProxyObj, ref Autodesk.Revit.DB.ElementId pPublicObj, _api_publictype_tag_commontype tag) {
        ConvertProxyToPublicElementId(pProxyObj, ref pPublicObj);
    }
    /// <summary>
    /// A null proxy gives a null public id. Otherwise the creator registered for the proxy's
    /// runtime type builds the public object. The as-cast yields null if the creator returns
    /// another type. When no creator is found, pPublicObj is left untouched rather than cleared.
    /// </summary>
    internal static void ConvertProxyToPublicElementId(Autodesk.Revit.Proxy.DB.ElementIdProxy pProxyObj, ref Autodesk.Revit.DB.ElementId pPublicObj) {
        if (pProxyObj == (Autodesk.Revit.Proxy.DB.ElementIdProxy)null) {
            pPublicObj = null;
        } else {
            PublicAPICreator creator = PublicAPIRuntimeMap.getPublicAPICreator((object)pProxyObj);
            if ((object)creator != null) {
                pPublicObj = creator.Invoke((object)pProxyObj) as Autodesk.Revit.DB.ElementId;
            }
        }
    }
    /// <summary>
    /// Returns _Where unchanged; _Size is not read.
    /// </summary>
    internal static unsafe void* PlacementNewNoTag(ulong _Size, void* _Where) {
        return _Where;
    }
    /// <summary>
    /// count is in 8-byte elements. byteCount is passed to jsb after both toObj and fromObj.
    /// Example: count 4 passes 32 twice.
    /// </summary>
    internal static unsafe void CopyMemory8(void* toObj, void* fromObj, ulong count) {
        ulong byteCount = count * 8ul;
        jsb(toObj, byteCount, fromObj, byteCount);
    }
    /// <summary>
    /// Deliberately empty: count and buffer are ignored.
    /// </summary>
    internal static unsafe void NoOpFreeBuffer(ulong count, void* buffer) {
    }
    /// <summary>
    /// Placement-delete overload selected by the bg tag. It does nothing, because the matching
    /// AllocatePlacement never allocates.
    /// </summary>
    internal static unsafe void delete(void* pointer, void* where, bg.__clr_placement_new_t tag) {
    }
    /// <summary>
    /// Returns the caller's _Where; only the tag type differs from the other overloads.
    /// </summary>
    internal static unsafe void* AllocatePlacement(ulong size, void* _Where, bg.__clr_placement_new_t tag) {
        return _Where;
    }
    /// <summary>
    /// Runs jsi; when bit 0 of flags is set, the 56-byte block is also deleted.
    /// </summary>
    internal static unsafe void* DestroyDropHandlerFirewall(APIDropHandlerFirewall* self, uint flags) {
        jsi(self);
        if ((flags & 1u) != 0u) {
            delete((void*)self, 56ul);
        }
        return (void*)self;
    }
    [return: System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.U1)]
    internal static unsafe bool IsUndoCommitBlocked(UndoCommitPhaseCore* self) {
        return false;
    }
    /// <summary>
    /// Zeroes the slot without releasing its contents.
    /// </summary>
    internal static unsafe NativeBlock139* InitializeAfkNull(NativeBlock139* self) {
        *(long*)self = 0L;
        return self;
    }
    /// <summary>
    /// Reinterprets self as a ProxyLink and passes it to nod.
    /// </summary>
    internal static unsafe void ReleaseZy(zy* self) {
        nod((ProxyLink*)self);
    }
    /// <summary>
    /// Uses noi rather than nlj to read the link target.
    /// </summary>
    internal static unsafe APIDropHandlerFirewall* GetProxyLinkTargetNoInit(vu* self) {
        return (APIDropHandlerFirewall*)noi((ProxyLink*)self);
    }
    /// <summary>
    /// Same steps as SetProxyLinkTarget but returns self for chaining.
    /// </summary>
    internal static unsafe vu* AssignProxyLinkFromTarget(vu* self, APIDropHandlerFirewall* ptr) {
        ReferenceableClass* referenced;
        if (ptr != null) {
            referenced = nlk((ReferenceableClass*)ptr);
        } else {
            referenced = null;
        }
        nmz((ProxyLink*)self, referenced);
        return self;
    }
    /// <summary>
    /// Same null handling as AssignProxyLinkFromTarget, but the result goes to nll instead of nmz.
    /// </summary>
    internal static unsafe vu* SetProxyLinkTargetWeak(vu* self, APIDropHandlerFirewall* ptr) {
        ReferenceableClass* referenced;
        if (ptr != null) {
            referenced = nlk((ReferenceableClass*)ptr);
        } else {
            referenced = null;
        }
        nll((ProxyLink*)self, referenced);
        return self;
    }
    /// <summary>
    /// Reads the stored word as a TransactionPhase pointer; the slot is unchanged.
    /// </summary>
    internal static unsafe TransactionPhase* GetAfkPointer(NativeBlock139* self) {
        return (TransactionPhase*)*(long*)self;
    }
    /// <summary>
    /// Identical to GetAfkPointer: both read the same word.
    /// </summary>
    internal static unsafe TransactionPhase* GetAfkPointerCopy(NativeBlock139* self) {
        return (TransactionPhase*)*(long*)self;
    }
    /// <summary>
    /// Same body as GetProxyLinkTargetNoInit, using noi.
    /// </summary>
    internal static unsafe APIDropHandlerFirewall* GetProxyLinkTargetAlt(vu* self) {
        return (APIDropHandlerFirewall*)noi((ProxyLink*)self);
    }
    /// <summary>
    /// jox is only consulted after nos accepts the native pointer; otherwise the result is null.
    /// </summary>
    internal static unsafe void ConvertNativeDropHandler(IDropHandler* nativeObj, ref Autodesk.Revit.UI.IDropHandler managedObj) {
        if (nos(nativeObj)) {
            managedObj = jox((Autodesk.Revit.UI.IDropHandlerBridge*)nativeObj);
        } else {
            managedObj = null;
        }
    }
    /// <summary>
    /// The section pointer is recorded before entering, so LeaveCriticalBlock later leaves the same
    /// section. EnterCriticalSection blocks until this thread owns the section.
    /// </summary>
    internal static unsafe DiscardedObjectsHospice.CriticalBlock* EnterCriticalBlock(DiscardedObjectsHospice.CriticalBlock* self, _RTL_CRITICAL_SECTION* cs) {
        *(long*)self = (long)cs;
        EnterCriticalSection(cs);
        return self;
    }
    /// <summary>
    /// Uses the pointer saved by EnterCriticalBlock and does not clear it. Each Enter must be
    /// matched by exactly one Leave on the same thread, because Win32 critical sections count
    /// nested entries per owning thread.
    /// </summary>
    internal static unsafe void LeaveCriticalBlock(DiscardedObjectsHospice.CriticalBlock* self) {
        LeaveCriticalSection((_RTL_CRITICAL_SECTION*)*(long*)self);
    }
    /// <summary>
    /// Deliberately empty: the pointer is not freed.
    /// </summary>
    internal static unsafe void NoOpFreeVoid(void* pointer) {
    }
    [return: System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.U1)]
    internal static unsafe bool HasExternalEventHandlerTarget(Autodesk.Revit.UI.IExternalEventHandlerBridge* self) {
        int hasTarget;
        if (null == jtr(self)) {
            hasTarget = 0;
        } else {
            hasTarget = 1;
        }
        return (byte)hasTarget != 0;
    }
    /// <summary>
    /// Returns the event pointer and clears the slot. TakeExternalEventManaged uses the same
    /// transfer when wrapping.
    /// </summary>
    internal static unsafe ExternalEvent* TakeExternalEvent(NativeBlock014* self) {
        long held = *(long*)self;
        *(long*)self = 0L;
        return (ExternalEvent*)held;
    }
    /// <summary>
    /// Overwrites the slot with p; any previous handler pointer is not released.
    /// </summary>
    internal static unsafe NativeBlock063* StoreExternalEventHandler(NativeBlock063* self, IExternalEventHandler* p) {
        *(long*)self = (long)p;
        return self;
    }
    /// <summary>
    /// Reads the link target through nlj as an ExternalEvent pointer.
    /// </summary>
    internal static unsafe ExternalEvent* GetExternalEventTarget(aft* self) {
        return (ExternalEvent*)nlj((ProxyLink*)self);
    }
    /// <summary>
    /// A null ptr is stored as null without calling nlk. Non-null pointers go through nlk and then
    /// nll.
    /// </summary>
    internal static unsafe aft* SetExternalEventTarget(aft* self, ExternalEvent* ptr) {
        ReferenceableClass* referenced;
        if (ptr != null) {
            referenced = nlk((ReferenceableClass*)ptr);
        } else {
            referenced = null;
        }
        nll((ProxyLink*)self, referenced);
        return self;
    }
    /// <summary>
    /// Runs nod on the link. When bit 0 of flags is set, its 8 bytes are also deleted.
    /// </summary>
    internal static unsafe void* DestroyExternalEventHolder(aft* self, uint flags) {
        nod((ProxyLink*)self);
        if ((flags & 1u) != 0u) {
            delete((void*)self, 8ul);
        }
        return (void*)self;
    }
    /// <summary>
    /// Runs the same nod teardown as DestroyExternalEventHolder but never frees the holder's
    /// storage.
    /// </summary>
    internal static unsafe void ReleaseExternalEventHolder(aft* self) {
        nod((ProxyLink*)self);
    }
    /// <summary>
    /// Five-argument variant of FormatAString5; each char* is reinterpreted as 16-bit units for
    /// nmt.
    /// </summary>
    internal static unsafe void FormatAString6(AString* self, char* fmt, char* arg1, char* arg2, char* arg3, char* arg4, char* arg5) {
        nmt(self, fmt, (ushort*)arg1, (ushort*)arg2, (ushort*)arg3, (ushort*)arg4, (ushort*)arg5);
    }
    /// <summary>
    /// Delegates to ConvertProxyToApplicationExceptionCore.
    /// </summary>
    internal static void ConvertProxyToApplicationException(Autodesk.Revit.Proxy.Exceptions.ApplicationExceptionProxy pProxyObj, ref Autodesk.Revit.Exceptions.ApplicationException pPublicObj) {
        ConvertProxyToApplicationExceptionCore(pProxyObj, ref pPublicObj);
    }
    /// <summary>
    /// The tag only selects the overload; it delegates to the core conversion.
    /// </summary>
    internal static void ConvertProxyToApplicationExceptionTagged(Autodesk.Revit.Proxy.Exceptions.ApplicationExceptionProxy pProxyObj, ref Autodesk.Revit.Exceptions.ApplicationException pPublicObj, _api_publictype_tag_commontype tag) {
        ConvertProxyToApplicationExceptionCore(pProxyObj, ref pPublicObj);
    }
    /// <summary>
    /// The null test compares as object, so no equality operator on the proxy type takes part. As
    /// in ConvertProxyToPublicElementId, a missing creator leaves pPublicObj unchanged.
    /// </summary>
    internal static void ConvertProxyToApplicationExceptionCore(Autodesk.Revit.Proxy.Exceptions.ApplicationExceptionProxy pProxyObj, ref Autodesk.Revit.Exceptions.ApplicationException pPublicObj) {
        if ((object)pProxyObj == null) {
            pPublicObj = null;
        } else {
            PublicAPICreator creator = PublicAPIRuntimeMap.getPublicAPICreator((object)pProxyObj);
            if ((object)creator != null) {
                pPublicObj = creator.Invoke((object)pProxyObj) as Autodesk.Revit.Exceptions.ApplicationException;
            }
        }
    }
    /// <summary>
    /// Placement-delete overload selected by the m tag; it does nothing.
    /// </summary>
    internal static unsafe void delete(void* pointer, void* where, m.__clr_placement_new_t tag) {
    }
    /// <summary>
    /// Returns the caller's _Where; only the tag type differs.
    /// </summary>
    internal static unsafe void* AllocatePlacement(ulong size, void* _Where, m.__clr_placement_new_t tag) {
        return _Where;
    }
    /// <summary>
    /// The slot is cleared before the wrapper is built with true as its second argument, so the
    /// native event is no longer reachable through the slot. A zero slot yields null and is left
    /// alone.
    /// </summary>
    internal static unsafe void TakeExternalEventManaged(NativeBlock014* nativeObj, ref Autodesk.Revit.UI.ExternalEvent managedObj) {
        long raw = *(long*)nativeObj;
        if ((byte)(raw == 0L ? 1 : 0) != 0) {
            managedObj = null;
        } else {
            ExternalEvent* nativeEvent = (ExternalEvent*)raw;
            *(long*)nativeObj = 0L;
            managedObj = new Autodesk.Revit.UI.ExternalEvent(nativeEvent, true);
        }
    }
    /// <summary>
    /// Unlike TakeExternalEventManaged, the slot keeps its pointer and the wrapper gets false as
    /// its second argument.
    /// </summary>
    internal static unsafe void ReadExternalEventManaged(NativeBlock014* nativeObj, ref Autodesk.Revit.UI.ExternalEvent managedObj) {
        long raw = *(long*)nativeObj;
        if ((byte)(raw == 0L ? 1 : 0) != 0) {
            managedObj = null;
        } else {
            ExternalEvent* nativeEvent = (ExternalEvent*)raw;
            managedObj = new Autodesk.Revit.UI.ExternalEvent(nativeEvent, false);
        }
    }
    /// <summary>
    /// Null in gives null out. Otherwise the wrapper is built with false, as
    /// ReadExternalEventManaged does.
    /// </summary>
    internal static unsafe void WrapExternalEventNative(ExternalEvent* nativeObj, ref Autodesk.Revit.UI.ExternalEvent managedObj) {
        if (nativeObj == null) {
            managedObj = null;
        } else {
            managedObj = new Autodesk.Revit.UI.ExternalEvent(nativeObj, false);
        }
    }
    /// <summary>
    /// A null event throws ArgumentNullException only when convParam exists and its Option is not
    /// AllowNull. With no convParam, null is accepted and the native pointer is set to zero.
    /// </summary>
    internal static unsafe void ConvertExternalEventToNative(Autodesk.Revit.UI.ExternalEvent managedObj, ExternalEvent** nativeObj, ManagedToNativeParameter convParam) {
        if (managedObj == null) {
            if ((object)convParam != null && convParam.Option != ManagedToNativeOption.AllowNull) {
                throw new Autodesk.Revit.Exceptions.ArgumentNullException(new Autodesk.Revit.Exceptions.FunctionId("F:\\Ship25.2\\2025_px64\\Source\\API\\RevitAPIUI\\Objects\\APIExternalEventTypeConverter.cpp", 70, "APIExternalEventTypeConverter::ManagedToNative"), convParam.ArgName, convParam.ToString());
            }
            *(long*)nativeObj = 0L;
        } else {
            *(long*)nativeObj = (long)managedObj.getNativeObjectAsExternalEvent();
        }
    }
    /// <summary>
    /// Reads the stored event pointer without clearing the slot.
    /// </summary>
    internal static unsafe ExternalEvent* GetAgrExternalEvent(NativeBlock014* self) {
        return (ExternalEvent*)*(long*)self;
    }
    [return: System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.U1)]
    internal static unsafe bool IsAgrEmpty(NativeBlock014* x, void* unused) {
        return (byte)(*(long*)x == 0L ? 1 : 0) != 0;
    }
    /// <summary>
    /// jtr is only called after nph accepts the native pointer; otherwise the result is null.
    /// </summary>
    internal static unsafe void ConvertNativeExternalEventHandler(IExternalEventHandler* nativeObj, ref Autodesk.Revit.UI.IExternalEventHandler managedObj) {
        if (nph(nativeObj)) {
            managedObj = jtr((Autodesk.Revit.UI.IExternalEventHandlerBridge*)nativeObj);
        } else {
            managedObj = null;
        }
    }
    /// <summary>
    /// Zeroes only the first four bytes of self and returns self.
    /// </summary>
    internal static unsafe ThreadSafeReferenceCount* ResetReferenceCount(ThreadSafeReferenceCount* self) {
        *(int*)self = 0;
        return self;
    }
    /// <summary>
    /// Reinterprets the handle as a ProxyLink and passes it to nod.
    /// </summary>
    internal static unsafe void ReleaseAhy(ProxyLinkHandle* self) {
        nod((ProxyLink*)self);
    }
    /// <summary>
    /// Same nod teardown as ReleaseAhy, for the slot type.
    /// </summary>
    internal static unsafe void ReleaseAhz(ProxyLinkSlot* self) {
        nod((ProxyLink*)self);
    }
    /// <summary>
    /// Both slots are viewed as handles and passed to jxr; self is returned for chaining.
    /// </summary>
    internal static unsafe ProxyLinkSlot* AssignAhz(ProxyLinkSlot* self, ProxyLinkSlot* other) {
        jxr((ProxyLinkHandle*)self, (ProxyLinkHandle*)other);
        return self;
    }
    /// <summary>
    /// The document pointer is stored before nrb sets the status, so ClearPickStatus later resets
    /// the same document's app info.
    /// </summary>
    internal static unsafe PickStatusManager* InitializePickStatusManager(PickStatusManager* self, APIStatus status, ADocument* pADoc) {
        *(long*)self = (long)pADoc;
        nrb(apiAppInfoForWrite(pADoc), status);
        return self;
    }
    /// <summary>
    /// Resets the status to APIStatus.None on the document captured by InitializePickStatusManager.
    /// It must follow that call on the same self.
    /// </summary>
    internal static unsafe void ClearPickStatus(PickStatusManager* self) {
        nrb(apiAppInfoForWrite((ADocument*)*(long*)self), APIStatus.None);
    }
    [System.Runtime.CompilerServices.SpecialName]
    internal static unsafe ElementIterationOptions* AssignElementIterationOptions(ElementIterationOptions* self, ElementIterationOptions* rhs) {
        *(int*)self = *(int*)rhs;
        return self;
    }
    /// <summary>
    /// Copies 16 bytes, two doubles, from from into to. to is passed to khk first as the
    /// destination and is returned.
    /// </summary>
    internal static unsafe double* vecCopy2dInline(double* from, double* to) {
        khk((void*)to, 16ul, (void*)from, 16ul);
        return to;
    }
    /// <summary>
    /// Zeroes the slot without releasing its contents.
    /// </summary>
    internal static unsafe ajb* InitializeAjbNull(ajb* self) {
        *(long*)self = 0L;
        return self;
    }
    /// <summary>
    /// Maps each of the seven ObjectType values to the GTargetType of the same name. Any other
    /// value, such as (ObjectType)99 cast from an int, throws ArgumentException naming objectType.
    /// </summary>
    internal static GTargetType ToGTargetType(Autodesk.Revit.UI.Selection.ObjectType objectType) {
        switch (objectType) {
        case Autodesk.Revit.UI.Selection.ObjectType.Nothing:
            return GTargetType.Nothing;
        case Autodesk.Revit.UI.Selection.ObjectType.Element:
            return GTargetType.Element;
        case Autodesk.Revit.UI.Selection.ObjectType.PointOnElement:
            return GTargetType.PointOnElement;
        case Autodesk.Revit.UI.Selection.ObjectType.Edge:
            return GTargetType.Edge;
        case Autodesk.Revit.UI.Selection.ObjectType.Face:
            return GTargetType.Face;
        case Autodesk.Revit.UI.Selection.ObjectType.LinkedElement:
            return GTargetType.LinkedElement;
        case Autodesk.Revit.UI.Selection.ObjectType.Subelement:
            return GTargetType.Subelement;
        default:
            throw new Autodesk.Revit.Exceptions.ArgumentException(new Autodesk.Revit.Exceptions.FunctionId("F:\\Ship25.2\\2025_px64\\Source\\API\\RevitAPIUI\\Objects\\APIModScopeHandwritten.cpp", 114, "`anonymous-namespace'::getGTargetTypeFromObjectType"), "It is not a valid ObjectType.", "objectType");
        }
    }
    /// <summary>
    /// Zeroes the slot without releasing its contents.
    /// </summary>
    internal static unsafe akb* InitializeAkbNull(akb* self) {
        *(long*)self = 0L;
        return self;
    }
    /// <summary>
    /// Zeroes the slot without releasing its contents.
    /// </summary>
    internal static unsafe akc* InitializeAkcNull(akc* self) {
        *(long*)self = 0L;
        return self;
    }
    /// <summary>
    /// Zeroes the slot without releasing its contents.
    /// </summary>
    internal static unsafe sx* InitializeSxNull(sx* self) {
        *(long*)self = 0L;
        return self;
    }
    /// <summary>
    /// Runs jwo; when bit 0 of flags is set, the 24-byte filter is also deleted.
    /// </summary>
    internal static unsafe void* DestroyAPIPickFilter(APIPickFilter* self, uint flags) {
        jwo(self);
        if ((flags & 1u) != 0u) {
            delete((void*)self, 24ul);
        }
        return (void*)self;
    }
    [return: System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.U1)]
    internal static bool IsSnapTypeEnabled(SnapType snapType) {
        return nqk(snapType);
    }
    /// <summary>
    /// Forwards the snap type and flag to nqj.
    /// </summary>
    internal static void SetSnapTypeEnabled(SnapType snapType, [System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.U1)] bool val) {
        nqj(snapType, val);
    }
    /// <summary>
    /// Reads the stored pointer; the slot keeps ownership.
    /// </summary>
    internal static unsafe SketchingProperties* GetSketchingProperties(NativeBlock128* self) {
        return (SketchingProperties*)*(long*)self;
    }
    /// <summary>
    /// Uses npr and a 96-byte delete, matching DestroySketchingProperties with bit 0 set. The slot
    /// is then zeroed.
    /// </summary>
    internal static unsafe void ReleaseSketchingProperties(NativeBlock128* self) {
        SketchingProperties* held = (SketchingProperties*)*(long*)self;
        if (held != null) {
            npr(held);
            delete((void*)held, 96ul);
        }
        *(long*)self = 0L;
    }
    /// <summary>
    /// Overwrites without releasing any properties already held.
    /// </summary>
    internal static unsafe NativeBlock128* StoreSketchingProperties(NativeBlock128* self, SketchingProperties* p) {
        *(long*)self = (long)p;
        return self;
    }
    /// <summary>
    /// Reads the stored helper pointer without changing the slot.
    /// </summary>
    internal static unsafe PointSnappingHelper* GetPointSnappingHelper(NativeBlock112* self) {
        return (PointSnappingHelper*)*(long*)self;
    }
    /// <summary>
    /// Overwrites the slot; the previous helper is not released.
    /// </summary>
    internal static unsafe NativeBlock112* StorePointSnappingHelper(NativeBlock112* self, PointSnappingHelper* p) {
        *(long*)self = (long)p;
        return self;
    }
    [return: System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.U1)]
    internal static unsafe bool NotEqualAkf(NativeStd70.akf* self, NativeStd70.akf* _Right) {
        return (byte)((byte)(*(long*)self == *(long*)_Right ? 1 : 0) == 0 ? 1 : 0) != 0;
    }
    /// <summary>
    /// Reads the stored word as the current ElementId pointer.
    /// </summary>
    internal static unsafe ElementId* GetAkfElementId(NativeStd70.akf* self) {
        return (ElementId*)*(long*)self;
    }
    /// <summary>
    /// Copies the iterator's stored pointer into self, so both refer to the same element.
    /// </summary>
    internal static unsafe NativeStd70.akf* AssignAkfFromIter(NativeStd70.akf* self, NativeStd70.aki* _Iter) {
        *(long*)self = *(long*)_Iter;
        return self;
    }
    /// <summary>
    /// Reads the stored filter pointer; the slot keeps it.
    /// </summary>
    internal static unsafe APIPickFilter* GetAkcPickFilter(akc* self) {
        return (APIPickFilter*)*(long*)self;
    }
    /// <summary>
    /// Identical to GetAkcPickFilter.
    /// </summary>
    internal static unsafe APIPickFilter* GetAkcPickFilterAlt(akc* self) {
        return (APIPickFilter*)*(long*)self;
    }
    /// <summary>
    /// Uses jwo and a 24-byte delete, matching DestroyAPIPickFilter with bit 0 set. The slot is
    /// then zeroed.
    /// </summary>
    internal static unsafe void ReleaseAkcPickFilter(akc* self) {
        APIPickFilter* held = (APIPickFilter*)*(long*)self;
        if (held != null) {
            jwo(held);
            delete((void*)held, 24ul);
        }
        *(long*)self = 0L;
    }
    /// <summary>
    /// Zeroes the slot without releasing its contents.
    /// </summary>
    internal static unsafe akd* InitializeAkdNull(akd* self) {
        *(long*)self = 0L;
        return self;
    }
    /// <summary>
    /// Zeroes the slot without releasing its contents.
    /// </summary>
    internal static unsafe alo* InitializeAloNull(alo* self) {
        *(long*)self = 0L;
        return self;
    }
    /// <summary>
    /// Passes the stored word, not self, to nqe and casts the result.
    /// </summary>
    internal static unsafe GTransformStack.GTransformData* GetTransformData(ajb* self) {
        return (GTransformStack.GTransformData*)nqe(*(long*)self);
    }
    /// <summary>
    /// Passes self to jyy.
    /// </summary>
    internal static unsafe void ReleaseAmu(NativeStd.amu* self) {
        jyy(self);
    }
    /// <summary>
    /// Returns the held AString and clears the slot, so ReleaseAkbString will not destroy it.
    /// </summary>
    internal static unsafe AString* TakeAkbString(akb* self) {
        long held = *(long*)self;
        *(long*)self = 0L;
        return (AString*)held;
    }
    /// <summary>
    /// Tears down with nlz, deletes the 8-byte AString, then zeroes the slot so a repeat call does
    /// nothing.
    /// </summary>
    internal static unsafe void ReleaseAkbString(akb* self) {
        AString* held = (AString*)*(long*)self;
        if (held != null) {
            nlz(held);
            delete((void*)held, 8ul);
        }
        *(long*)self = 0L;
    }
    /// <summary>
    /// Uses nps then npj, the path DestroyPick takes when bit 0 of flags is set and bit 2 is clear.
    /// </summary>
    internal static unsafe void ReleaseXvPick(NativeBlock107* self) {
        Pick* held = (Pick*)*(long*)self;
        if (held != null) {
            nps(held);
            npj((void*)held);
        }
        *(long*)self = 0L;
    }
    /// <summary>
    /// Elements are 40 bytes apart from the stored base. Index 3 gives base + 120. The multiply is
    /// done in 64 bits, so a large int index does not wrap, and a negative index lands before the
    /// base.
    /// </summary>
    internal static unsafe ElemPick* GetElemPickAt(gr* self, int index) {
        return (ElemPick*)(index * 40L + *(long*)self);
    }
    [return: System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.U1)]
    internal static unsafe bool HasSubPick(NativeBlock134* self) {
        int hasSubPick;
        if (0L == *(long*)self) {
            hasSubPick = 0;
        } else {
            hasSubPick = 1;
        }
        return (byte)hasSubPick != 0;
    }
    /// <summary>
    /// Reads the stored SubPick pointer without checking it for null; HasSubPick tells whether it
    /// is set.
    /// </summary>
    internal static unsafe SubPick* GetSubPick(NativeBlock134* self) {
        return (SubPick*)*(long*)self;
    }
    /// <summary>
    /// Stores nqc of the slot's word into the iterator. CopyIterFromSx copies the word unchanged
    /// instead.
    /// </summary>
    internal static unsafe NativeStd70.aki* InitializeIterFromSx(sx* self, NativeStd70.aki* iterator) {
        *(long*)iterator = nqc(*(long*)self);
        return iterator;
    }
    /// <summary>
    /// Copies the slot's word into the iterator as is and returns the iterator.
    /// </summary>
    internal static unsafe NativeStd70.aki* CopyIterFromSx(sx* self, NativeStd70.aki* iterator) {
        *(long*)iterator = *(long*)self;
        return iterator;
    }
    /// <summary>
    /// Runs npr; when bit 0 of flags is set, the 96-byte block is also deleted.
    /// </summary>
    internal static unsafe void* DestroySketchingProperties(SketchingProperties* self, uint flags) {
        npr(self);
        if ((flags & 1u) != 0u) {
            delete((void*)self, 96ul);
        }
        return (void*)self;
    }
    [System.Runtime.CompilerServices.SpecialName]
    internal static unsafe ProxyLinkSlot* AssignAhzSpecial(ProxyLinkSlot* self, ProxyLinkSlot* other) {
        jxr((ProxyLinkHandle*)self, (ProxyLinkHandle*)other);
        return self;
    }
    /// <summary>
    /// Like DestroySpecialParameterValue: nps always runs. With bit 0 set, bit 2 chooses the
    /// 48-byte delete over npj.
    /// </summary>
    internal static unsafe void* DestroyPick(Pick* self, uint flags) {
        nps(self);
        if ((flags & 1u) != 0u) {
            if ((flags & 4u) == 0u) {
                npj((void*)self);
            } else {
                delete((void*)self, 48ul);
            }
        }
        return (void*)self;
    }
    /// <summary>
    /// Deliberately empty: count and buffer are ignored.
    /// </summary>
    internal static unsafe void NoOpFreeAlignedBuffer(ulong count, void* buffer) {
    }
    /// <summary>
    /// count is in 1176-byte elements: 2 moves 2352 bytes. Overlap is allowed and the bool is
    /// ignored.
    /// </summary>
    internal static unsafe void CopyMemory1176Bytes(void* toObj, void* fromObj, ulong count, [System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.U1)] bool unused) {
        memmove(toObj, fromObj, count * 1176ul);
    }
    /// <summary>
    /// Same as CopyMemory8Bytes: count pointers of 8 bytes each.
    /// </summary>
    internal static unsafe void CopyPointers(void* toObj, void* fromObj, ulong count, [System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.U1)] bool unused) {
        memmove(toObj, fromObj, count * 8ul);
    }
    /// <summary>
    /// Reads the stored word as the current ElementId pointer.
    /// </summary>
    internal static unsafe ElementId* GetAkiElementId(NativeStd70.aki* self) {
        return (ElementId*)*(long*)self;
    }
    /// <summary>
    /// Points the iterator at _Ptr and returns it for chaining.
    /// </summary>
    internal static unsafe NativeStd70.aki* SetAkiElementId(NativeStd70.aki* self, ElementId* _Ptr) {
        *(long*)self = (long)_Ptr;
        return self;
    }
    [return: System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.U1)]
    internal static unsafe bool EqualAkf(NativeStd70.akf* self, NativeStd70.akf* _Right) {
        return (byte)(*(long*)self == *(long*)_Right ? 1 : 0) != 0;
    }
    /// <summary>
    /// Deliberately empty: there is nothing to release.
    /// </summary>
    internal static unsafe void NoOpReleaseAoc(NativeCore.aoc* self) {
    }
    /// <summary>
    /// Returns the base pointer, the same address as GetElemPickAt with index 0.
    /// </summary>
    internal static unsafe ElemPick* GetElemPick(gr* self) {
        return (ElemPick*)*(long*)self;
    }
    /// <summary>
    /// Reads the stored word as a NativeStd.kh pointer.
    /// </summary>
    internal static unsafe NativeStd.kh* GetStdKh(NativeCore.jc* self) {
        return (NativeStd.kh*)*(long*)self;
    }
    [return: System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.U1)]
    internal static unsafe bool IsJcEmpty(NativeCore.jc* self) {
        int hasValue;
        if (*(long*)self == 0L) {
            hasValue = 0;
        } else {
            hasValue = 1;
        }
        return (byte)hasValue != 0;
    }
}
