internal partial class Module1 {
    /// <summary>
    /// Copies the 8-byte value at source into target and returns target so assignments can chain;
    /// no other bytes are touched.
    /// </summary>
    [System.Runtime.CompilerServices.SpecialName]
    internal static unsafe d.__l2.bjw* AssignLongValue(d.__l2.bjw* target, d.__l2.bjw* source) {
        *(long*)target = *(long*)source;
        return target;
    }
    /// <summary>
    /// A null ElementId maps to a null proxy; otherwise the proxy comes from getProxy on the
    /// ElementId. The result goes through the ref parameter, so the caller's previous proxy value
    /// is overwritten in both cases.
    /// </summary>
    internal static void ConvertElementIdToProxy(Autodesk.Revit.DB.ElementId pPublicObj, ref Autodesk.Revit.Proxy.DB.ElementIdProxy pProxyObj) {
        if (pPublicObj == (Autodesk.Revit.DB.ElementId)null) {
            pProxyObj = null;
        } else {
            pProxyObj = pPublicObj.getProxy();
        }
    }
    /// <summary>
    /// Forwards the ref proxy, the native target and convParam to lnr unchanged; this method adds
    /// no logic of its own.
    /// </summary>
    internal static unsafe void ConvertProxyToNativeElementId(ref Autodesk.Revit.Proxy.DB.ElementIdProxy managedObj, ElementId* nativeObj, ManagedProxyToNativeParameter convParam) {
        lnr(managedObj, nativeObj, convParam);
    }
    /// <summary>
    /// Same null-to-null mapping as ConvertElementIdToProxy; the tag argument is never read and
    /// only makes this a different overload.
    /// </summary>
    internal static void ConvertElementIdToProxyTagged(Autodesk.Revit.DB.ElementId pPublicObj, ref Autodesk.Revit.Proxy.DB.ElementIdProxy pProxyObj, _api_publictype_tag_commontype tag) {
        if (pPublicObj == (Autodesk.Revit.DB.ElementId)null) {
            pProxyObj = null;
        } else {
            pProxyObj = pPublicObj.getProxy();
        }
    }
    /// <summary>
    /// Behaves exactly like the untagged version by forwarding to lnr; the tag is not read.
    /// </summary>
    internal static unsafe void ConvertProxyToNativeElementIdTagged(Autodesk.Revit.Proxy.DB.ElementIdProxy managedObj, ElementId* nativeObj, ManagedProxyToNativeParameter convParam, _api_proxytype_tag_elementid tag) {
        lnr(managedObj, nativeObj, convParam);
    }
    /// <summary>
    /// Shares the null check and the getProxy path with ConvertElementIdToProxy, so the two give
    /// the same result for the same input.
    /// </summary>
    internal static void CopyElementIdToProxy(Autodesk.Revit.DB.ElementId pPublicObj, ref Autodesk.Revit.Proxy.DB.ElementIdProxy pProxyObj) {
        if (pPublicObj == (Autodesk.Revit.DB.ElementId)null) {
            pProxyObj = null;
        } else {
            pProxyObj = pPublicObj.getProxy();
        }
    }
    /// <summary>
    /// Placement delete counterpart: releases nothing, because the storage at place was supplied by
    /// the caller rather than allocated by AllocatePlacement.
    /// </summary>
    internal static unsafe void delete(void* pointer, void* place, aw.__clr_placement_new_t tag) {
    }
    /// <summary>
    /// Placement allocation ignores size and returns the caller-supplied address, so the caller
    /// owns that storage and must make sure it is large enough.
    /// </summary>
    internal static unsafe void* AllocatePlacement(ulong size, void* _Where, aw.__clr_placement_new_t tag) {
        return _Where;
    }
    /// <summary>
    /// Returns 1 only for message 272 and 0 for every other message. For message 273 it ends the
    /// dialog with result 0 when the low 16 bits of wParam equal 2; e.g. wParam 0x00010002 also
    /// qualifies, because the ushort cast discards the high word.
    /// </summary>
    internal static unsafe long DlgProc(HWND__* hwnd, uint wm, ulong wParam, long lParam) {
        if (wm != 272u) {
            if (wm == 273u && (ushort)(uint)wParam == 2) {
                EndDialog(hwnd, 0L);
            }
            return 0L;
        }
        return 1L;
    }
    /// <summary>
    /// The page argument is not used; the message map comes solely from lol.
    /// </summary>
    internal static unsafe AFX_MSGMAP* GetCustomOptionsMessageMap(APIUIUnmanaged.CustomOptionsPage* page) {
        return lol();
    }
    /// <summary>
    /// Sets the 8-byte pointer slot to null without freeing what it held; use ReleasePointerSlot
    /// when the old template must also be destroyed.
    /// </summary>
    internal static unsafe bll* ZeroPointerSlot(bll* slot) {
        *(long*)slot = 0L;
        return slot;
    }
    /// <summary>
    /// For message 135 it sets handled and returns 4. Any other message returns 0 and leaves
    /// handled exactly as the caller passed it.
    /// </summary>
    internal static nint ChildHwndSourceHook(nint hwnd, int msg, nint wParam, nint lParam, ref bool handled) {
        nint result;
        if (msg == 135) {
            handled = true;
            nint dialogCode = new System.IntPtr(4);
            return dialogCode;
        }
        result = new System.IntPtr(0);
        return result;
    }
    /// <summary>
    /// Moves ownership out of the slot: the stored template pointer is returned and the slot is
    /// zeroed. A later ReleasePointerSlot on the same slot therefore frees nothing, and the caller
    /// becomes responsible for destroying the template.
    /// </summary>
    internal static unsafe APIUIUnmanaged.DialogTemplate* TakePointerSlot(bll* slot) {
        APIUIUnmanaged.DialogTemplate* template = *(APIUIUnmanaged.DialogTemplate**)slot;
        *(long*)slot = 0L;
        return template;
    }
    /// <summary>
    /// Reads the stored template without changing the slot, so ownership stays with the slot.
    /// </summary>
    internal static unsafe APIUIUnmanaged.DialogTemplate* ReadPointerSlot(bll* slot) {
        return *(APIUIUnmanaged.DialogTemplate**)slot;
    }
    /// <summary>
    /// Destroys the owned template, if there is one: lpv first runs on its contents, then its
    /// 24-byte block is freed. The slot is zeroed even when it was already null, so a second call
    /// finds null and frees nothing.
    /// </summary>
    internal static unsafe void ReleasePointerSlot(bll* slot) {
        APIUIUnmanaged.DialogTemplate* template = *(APIUIUnmanaged.DialogTemplate**)slot;
        if (template != null) {
            lpv((NativeStd.gd*)template);
            delete((void*)template, 24ul);
        }
        *(long*)slot = 0L;
    }
    /// <summary>
    /// The old pointer is simply replaced, so any template it referred to must already have been
    /// taken or released.
    /// </summary>
    internal static unsafe bll* SetPointerSlot(bll* slot, APIUIUnmanaged.DialogTemplate* p) {
        *(APIUIUnmanaged.DialogTemplate**)slot = p;
        return slot;
    }
    /// <summary>
    /// Returns the buffer's first pointer plus _Pos bytes, with the offset applied as given; e.g. a
    /// buffer starting at 0x1000 with _Pos 5 yields 0x1005.
    /// </summary>
    internal static unsafe byte* OffsetBufferPointer(NativeStd.gd* buffer, ulong _Pos) {
        return *(byte**)buffer + (long)_Pos;
    }
    /// <summary>
    /// Runs lpv on the buffer, the same cleanup step the template destructors perform before
    /// freeing storage.
    /// </summary>
    internal static unsafe void ReleaseBufferBlock(NativeStd.gd* buffer) {
        lpv(buffer);
    }
    /// <summary>
    /// lpv releases the template's contents first. The 24-byte object itself is freed only when bit
    /// 0 of flags is set, so flags 1 or 3 free it and 0 or 2 do not. The pointer is returned either
    /// way.
    /// </summary>
    internal static unsafe void* DestroyDialogTemplate(APIUIUnmanaged.DialogTemplate* template, uint flags) {
        lpv((NativeStd.gd*)template);
        if ((flags & 1u) != 0u) {
            delete((void*)template, 24ul);
        }
        return (void*)template;
    }
    /// <summary>
    /// Stores the raw byte position in the iterator; the container argument is not read.
    /// </summary>
    internal static unsafe NativeStd.ge* InitIteratorFromPointer(NativeStd.ge* iterator, byte* pointer, NativeStd._Container_base0* container) {
        *(byte**)iterator = pointer;
        return iterator;
    }
    /// <summary>
    /// Releases only the contents through lpv; the 24-byte template object itself stays allocated.
    /// </summary>
    internal static unsafe void FreeDialogTemplateData(APIUIUnmanaged.DialogTemplate* template) {
        lpv((NativeStd.gd*)template);
    }
    internal static unsafe void ResetEmptyState(NativeStd.iy* state) {
    }
    internal static unsafe NativeStd.gf* InitPointerWrapper(NativeStd.gf* iterator, byte* _Parg, NativeStd._Container_base0* _Pvector) {
        *(byte**)iterator = _Parg;
        return iterator;
    }
    /// <summary>
    /// Writes the buffer start plus _Offset bytes into result and returns result; e.g. a start of
    /// 0x2000 with offset 16 gives 0x2010.
    /// </summary>
    internal static unsafe NativeStd.ge* ComputeOffsetIterator(NativeStd.gd* buffer, NativeStd.ge* result, ulong _Offset) {
        *(byte**)result = *(byte**)buffer + (long)_Offset;
        return result;
    }
    /// <summary>
    /// Reinterprets the buffer pointer as a view at the same address; nothing is copied or checked.
    /// </summary>
    internal static unsafe NativeStd.ja* CastToBufferView(NativeStd.gd* buffer) {
        return (NativeStd.ja*)buffer;
    }
    internal static unsafe void ValidateRange(NativeStd.gd* buffer, byte* first, byte* last) {
    }
    /// <summary>
    /// The size ceiling is fixed at the largest signed 64-bit value and does not depend on the
    /// buffer.
    /// </summary>
    internal static unsafe ulong GetMaxSize(NativeStd.gd* buffer) {
        return 9223372036854775807ul;
    }
    internal static unsafe NativeStd.ja* CastToAllocatorBase(NativeStd.jr* source) {
        return (NativeStd.ja*)source;
    }
    internal static unsafe NativeStd.ja* CastBufferToAllocator(NativeStd.gd* buffer) {
        return (NativeStd.ja*)buffer;
    }
    /// <summary>
    /// The allocation count limit is reported as the largest unsigned 64-bit value, whatever
    /// allocator is passed.
    /// </summary>
    internal static unsafe ulong GetMaxAllocationCount(NativeStd.ja* allocator) {
        return ulong.MaxValue;
    }
    internal static unsafe NativeStd.ja* CastJrToAllocator(NativeStd.jr* source) {
        return (NativeStd.ja*)source;
    }
    internal static unsafe NativeStd.lo* ForwardIdentity(NativeStd.lo* _Val) {
        return _Val;
    }
    /// <summary>
    /// Reads the requested count from *_Count and chooses an allocation path by size. Counts of
    /// 4096 or more go through kxl, counts from 1 to 4095 go through new, and zero returns null
    /// without allocating; e.g. 5000 uses kxl and 10 uses new.
    /// </summary>
    internal static unsafe byte* AllocateBytesFromCount(NativeStd.ja* _Al, ulong* _Count) {
        ulong count = (ulong)(*(long*)_Count);
        void* memory;
        if (count >= 4096ul) {
            memory = kxl(count);
        } else if (count != 0ul) {
            memory = @new(count);
        } else {
            memory = null;
        }
        return (byte*)memory;
    }
    /// <summary>
    /// After lrh copies [_First, _Last) to _Dest, this returns the end of the written range, _Dest
    /// plus (_Last - _First); e.g. copying 8 bytes to 0x500 returns 0x508.
    /// </summary>
    internal static unsafe byte* CopyBytesForward(byte* _First, byte* _Last, byte* _Dest, NativeStd.ja* _Al) {
        lrh(_First, _Last, _Dest);
        return (byte*)((nint)_Last - (nint)_First + (nint)_Dest);
    }
    internal static unsafe byte* DereferenceIterator(byte** _It) {
        return *_It;
    }
    /// <summary>
    /// Bytes need no destruction, so the range is left untouched.
    /// </summary>
    internal static unsafe void NoOpDeallocateRange(byte* _First, byte* _Last, NativeStd.ja* _Al) {
    }
    internal static unsafe byte* IdentityPointer(byte* _Val) {
        return _Val;
    }
    /// <summary>
    /// Returns whatever lrl returns for copying the range to _Dest.
    /// </summary>
    internal static unsafe byte* CopyRangeBytes(byte* _First, byte* _Last, byte* _Dest) {
        return lrl(_First, _Last, _Dest);
    }
    internal static unsafe byte* OffsetIteratorPointer(byte** _It, ulong _Off) {
        return *_It;
    }
    internal static unsafe void DeallocateBlock(NativeStd.ja* allocator, byte* _Ptr) {
    }
    internal static unsafe void NoOpDestroyNode(NativeStd.lt* node) {
    }
    /// <summary>
    /// Uses the same size rule as AllocateBytesFromCount but takes the count by value: 4096 and up
    /// via kxl, 1 to 4095 via new, and 0 gives null. Callers must handle a null result when the
    /// count is zero.
    /// </summary>
    internal static unsafe byte* AllocateBytes(NativeStd.ja* allocator, ulong _Count) {
        void* memory;
        if (_Count >= 4096ul) {
            memory = kxl(_Count);
        } else if (_Count != 0ul) {
            memory = @new(_Count);
        } else {
            memory = null;
        }
        return (byte*)memory;
    }
    internal static unsafe NativeStd.ja* IdentityAllocator(NativeStd.ja* allocator) {
        return allocator;
    }
    internal static unsafe byte* IdentityBytePointer(byte* _Arg) {
        return _Arg;
    }
    /// <summary>
    /// Copies a single byte from value to _Ptr; the allocator is not consulted.
    /// </summary>
    internal static unsafe void AssignByteAtAllocator(NativeStd.ja* allocator, byte* _Ptr, byte* value) {
        *_Ptr = *value;
    }
    internal static unsafe byte* PassThroughBytePointer(byte* _Ptr) {
        return _Ptr;
    }
    internal static unsafe byte* ReadIteratorValue(byte** _Val) {
        return *_Val;
    }
    internal static unsafe byte* ForwardBytePointer(byte* _Arg) {
        return _Arg;
    }
    internal static unsafe void AssignByteValue(byte* _Obj, byte* value) {
        *_Obj = *value;
    }
    internal static unsafe void NoOpIteratorRange(byte** _First, byte** _Last) {
    }
    /// <summary>
    /// Copies the 8-byte iterator position, so afterwards both iterators point at the same byte.
    /// </summary>
    internal static unsafe void AssignIterator(byte** _It, byte** _UIt) {
        *(long*)_It = *(long*)_UIt;
    }
    internal static unsafe void AssignIteratorCopy(byte** _It, byte** _UIt) {
        *(long*)_It = *(long*)_UIt;
    }
    internal static unsafe byte* ForwardBytePointerCopy(byte* _Arg) {
        return _Arg;
    }
    internal static unsafe void AssignByteAtAllocatorCopy(NativeStd.ja* allocator, byte* _Ptr, byte* value) {
        *_Ptr = *value;
    }
    internal static unsafe byte** IdentityIteratorRef(byte** _Arg) {
        return _Arg;
    }
    internal static unsafe byte** ForwardIteratorRef(byte** _Arg) {
        return _Arg;
    }
    /// <summary>
    /// Narrows nIDTemplate to 16 bits before widening it for lrs; e.g. 0x00012345 is passed as
    /// 0x2345.
    /// </summary>
    internal static unsafe int CreateDialogFromResourceId(CDialog* dialog, uint nIDTemplate, CWnd* pParentWnd) {
        return lrs(dialog, (ulong)(uint)(ushort)nIDTemplate, pParentWnd);
    }
    /// <summary>
    /// Ignores lpCreateStruct and returns the result of nzc on the window, truncated to 32 bits.
    /// </summary>
    internal static unsafe int GetWindowHandleValue(CWnd* window, tagCREATESTRUCTW* lpCreateStruct) {
        return (int)nzc(window);
    }
    /// <summary>
    /// The link itself is not read; AfxTryCleanup is called regardless of its contents.
    /// </summary>
    internal static unsafe void CleanupExceptionLink(AFX_EXCEPTION_LINK* link) {
        AfxTryCleanup();
    }
    internal static unsafe void delete(void* pointer, void* place, ac.__clr_placement_new_t tag) {
    }
    internal static unsafe void* AllocatePlacement(ulong size, void* _Where, ac.__clr_placement_new_t tag) {
        return _Where;
    }
    internal static unsafe void* AllocatePlacement(ulong size, void* _Where, ba.__clr_placement_new_t tag) {
        return _Where;
    }
    /// <summary>
    /// The value -2147024882 (0x8007000E) leads to AfxThrowMemoryException. Any other value,
    /// including 0, is passed to AfxThrowOleException.
    /// </summary>
    internal static void ThrowOnFailedHresult(int hr) {
        if (hr == -2147024882) {
            AfxThrowMemoryException();
        }
        AfxThrowOleException(hr);
    }
    internal static unsafe void NoOpCriticalSectionInit(ATL.CComCriticalSection* section) {
    }
    /// <summary>
    /// Returns 0 when nlt succeeds. When nlt returns 0, the last Win32 error becomes the result:
    /// values that are zero or negative as int pass through unchanged, while positive ones keep
    /// their low 16 bits and gain 0x80070000. For example, error 5 yields 0x80070005, which is
    /// -2147024891, and an error of 0 yields 0.
    /// </summary>
    internal static unsafe int InitializeCriticalSectionResult(ATL.CComCriticalSection* section) {
        uint error;
        int result = 0;
        if (nlt((_RTL_CRITICAL_SECTION*)section, 0u, 0u) == 0) {
            error = GetLastError();
            uint hresult;
            if ((int)error <= 0) {
                hresult = error;
            } else {
                hresult = error & 65535u | 2147942400u;
            }
            result = (int)hresult;
        }
        return result;
    }
    /// <summary>
    /// Always reports success after deleting the critical section.
    /// </summary>
    internal static unsafe int DeleteCriticalSectionWrapper(ATL.CComCriticalSection* section) {
        DeleteCriticalSection((_RTL_CRITICAL_SECTION*)section);
        return 0;
    }
    /// <summary>
    /// A null BSTR yields null. Otherwise a new BSTR of the same byte length is allocated from the
    /// source bytes, so odd byte lengths and embedded zeros are kept. The caller owns the returned
    /// BSTR.
    /// </summary>
    internal static unsafe char* CopyBstr(ATL.CComBSTR* source) {
        char* bstr = *(char**)source;
        if (bstr == null) {
            return null;
        }
        uint byteLength = SysStringByteLen(bstr);
        return SysAllocStringByteLen((sbyte*)bstr, byteLength);
    }
    /// <summary>
    /// Tests only for a null BSTR pointer; an allocated zero-length string counts as not empty.
    /// </summary>
    [return: System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.U1)]
    internal static unsafe bool IsBstrEmpty(ATL.CComBSTR* source) {
        return *(long*)source == 0L;
    }
    /// <summary>
    /// Returns VariantCopy's HRESULT unchanged; target is treated as a VARIANT at the same address.
    /// </summary>
    internal static unsafe int CopyVariant(ATL.CComVariant* target, tagVARIANT* pSrc) {
        return VariantCopy((tagVARIANT*)target, pSrc);
    }
    /// <summary>
    /// Stores the manager in the first pointer-sized field of the nil string data.
    /// </summary>
    internal static unsafe void SetNilStringManager(ATL.CNilStringData* data, ATL.IAtlStringMgr* pMgr) {
        *(ATL.IAtlStringMgr**)data = pMgr;
    }
    [System.Runtime.CompilerServices.SpecialName]
    internal static unsafe ATL.CFileTimeSpan* AssignFileTimeSpan(ATL.CFileTimeSpan* target, ATL.CFileTimeSpan* span) {
        *(long*)target = *(long*)span;
        return target;
    }
    internal static int _AfxInitManaged() {
        return 0;
    }
    [System.Runtime.CompilerServices.SpecialName]
    internal static unsafe CDumpContext* AssignDumpContext(CDumpContext* target, CDumpContext* dcSrc) {
        return target;
    }
    /// <summary>
    /// The handle is read first, then the source is cleared, then the target is set, so afterwards
    /// only the target holds it. Moving a handle onto itself keeps it, because the value is
    /// captured before the source is cleared. The target's previous handle is overwritten.
    /// </summary>
    [System.Runtime.CompilerServices.SpecialName]
    internal static unsafe ATL.CHandle* MoveHandle(ATL.CHandle* target, ATL.CHandle* source) {
        void* handle = *(void**)source;
        *(void**)source = null;
        *(void**)target = handle;
        return target;
    }
    internal static unsafe void SetHandleValue(ATL.CHandle* target, void* h) {
        *(void**)target = h;
    }
    /// <summary>
    /// Hands the raw handle to the caller and leaves the holder empty, so the holder no longer
    /// refers to it.
    /// </summary>
    internal static unsafe void* DetachHandle(ATL.CHandle* source) {
        void* handle = *(void**)source;
        *(void**)source = null;
        return handle;
    }
    internal static unsafe ATL.CAtlReleaseManagedClassFactories* ReturnFactoryHolder(ATL.CAtlReleaseManagedClassFactories* holder) {
        return holder;
    }
    /// <summary>
    /// Registers lvq to run at exit through _atexit_m.
    /// </summary>
    internal static unsafe void RegisterAtExitCleanup() {
        _atexit_m((delegate*<void>)(&lvq));
    }
    internal static unsafe ATL.IAtlStringMgr* CastToStringMgr(ATL.CAtlStringMgr* manager) {
        return (ATL.IAtlStringMgr*)manager;
    }
    /// <summary>
    /// Runs lvy and returns the same initializer; RunStringMgrInitializer makes the same lvy call
    /// without needing an object.
    /// </summary>
    internal static unsafe ATL.ATLImplementationDetails.CAtlStringMgrStaticInitializer* InitializeStringMgrStatics(ATL.ATLImplementationDetails.CAtlStringMgrStaticInitializer* initializer) {
        lvy();
        return initializer;
    }
    internal static unsafe void* CastInitializerToVoid(ATL.ATLImplementationDetails.CAtlStringMgrStaticInitializer* initializer) {
        return (void*)initializer;
    }
    internal static unsafe void RunStringMgrInitializer() {
        lvy();
    }
    internal static unsafe void DestroyExceptionPtr(NativeStd.exception_ptr* exception) {
        __ExceptionPtrDestroy((void*)exception);
    }
    internal static unsafe NativeStd._Iterator_base12* AssignIteratorBase(NativeStd._Iterator_base12* target, NativeStd._Iterator_base12* _Right) {
        *(long*)target = *(long*)_Right;
        return target;
    }
    /// <summary>
    /// Assignment sets the target's count to 0 instead of copying the source's count, so an
    /// assigned object does not take over the other's count. The two variants below follow the same
    /// rule.
    /// </summary>
    [System.Runtime.CompilerServices.SpecialName]
    internal static unsafe ReferenceCount* ResetReferenceCount(ReferenceCount* target, ReferenceCount* source) {
        *(int*)target = 0;
        return target;
    }
    [System.Runtime.CompilerServices.SpecialName]
    internal static unsafe PrivateReferenceCount* ResetPrivateReferenceCount(PrivateReferenceCount* target, PrivateReferenceCount* source) {
        *(int*)target = 0;
        return target;
    }
    [System.Runtime.CompilerServices.SpecialName]
    internal static unsafe ThreadSafeReferenceCount* ResetThreadSafeReferenceCount(ThreadSafeReferenceCount* target, ThreadSafeReferenceCount* source) {
        *(int*)target = 0;
        return target;
    }
    /// <summary>
    /// Clears the held pointer so the holder starts empty.
    /// </summary>
    internal static unsafe ReferenceableClass.ProxyHolder* ClearProxyHolder(ReferenceableClass.ProxyHolder* holder) {
        *(long*)holder = 0L;
        return holder;
    }
    /// <summary>
    /// Stores ptr in the proxy's first field; the tag is not read.
    /// </summary>
    internal static unsafe void InitProxyObject(ProxyObject* proxy, du tag, ReferenceableClass* ptr) {
        *(ReferenceableClass**)proxy = ptr;
    }
    internal static unsafe void NoOpFieldLocationInit(FieldLocation* location) {
    }
    /// <summary>
    /// Reports every location as valid, whatever it holds.
    /// </summary>
    [return: System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.U1)]
    internal static unsafe bool IsFieldLocationValid(FieldLocation* location) {
        return true;
    }
    [System.Runtime.CompilerServices.SpecialName]
    internal static unsafe bol* AssignBolValue(bol* target, bol* source) {
        return target;
    }
    /// <summary>
    /// Both size helpers return fixed values, 16 here and 8 below, without reading the value.
    /// </summary>
    internal static unsafe ulong GetSixteenByteSize(bok* value) {
        return 16ul;
    }
    internal static unsafe ulong GetEightByteSize(bok* value) {
        return 8ul;
    }
    [System.Runtime.CompilerServices.SpecialName]
    internal static unsafe NativeStd.ss* AssignStringState(NativeStd.ss* target, NativeStd.ss* source) {
        return target;
    }
    internal static unsafe void NoOpAssignGk(NativeStd.gk* target, NativeStd.gk* _Right) {
    }
    [System.Runtime.CompilerServices.SpecialName]
    internal static unsafe NativeStd.ayg* AssignAyg(NativeStd.ayg* target, NativeStd.ayg* source) {
        return target;
    }
    internal static unsafe void ReleaseBra(ATL.bra* value) {
        lye(value);
    }
    /// <summary>
    /// Rounds n up to the next multiple of nAlign by adding nAlign - 1 and masking off the low
    /// bits. This needs nAlign to be a power of two; e.g. n 13 with nAlign 8 gives 20 &amp; ~7 =
    /// 16, and n 16 stays 16.
    /// </summary>
    internal static int AlignToBoundary(int n, uint nAlign) {
        return n + (int)nAlign - 1 & ~((int)nAlign - 1);
    }
    internal static unsafe NativeStd.ss* IdentityStringState(NativeStd.ss* _Arg) {
        return _Arg;
    }
    internal static unsafe void AssignSbyteIterator(sbyte** _Obj, sbyte** source) {
        *(long*)_Obj = *(long*)source;
    }
    internal static unsafe NativeStd.rx* IdentityRxA(NativeStd.rx* _Val) {
        return _Val;
    }
    internal static unsafe NativeStd.rx* IdentityRxB(NativeStd.rx* _Val) {
        return _Val;
    }
    internal static unsafe sbyte** IdentitySbyteIterator(sbyte** _Arg) {
        return _Arg;
    }
    internal static unsafe void NoOpResetAje(NativeStd.aje* value) {
    }
    internal static unsafe void NoOpDisposeAls(NativeCore.als* value) {
    }
    internal static unsafe void NoOpDisposeCbh(NativeCore.cbh* value) {
    }
    /// <summary>
    /// Reads the first pointer field of the jc value.
    /// </summary>
    internal static unsafe NativeStd.kh* GetJcInnerPointer(NativeCore.jc* value) {
        return *(NativeStd.kh**)value;
    }
    /// <summary>
    /// Stores the node; the list pointer is not kept.
    /// </summary>
    internal static unsafe NativeStd.aho* InitNodeList(NativeStd.aho* target, NativeStd.na* _Pnode, NativeStd.mn* _Plist) {
        *(NativeStd.na**)target = _Pnode;
        return target;
    }
    internal static unsafe ElementId* IdentityElementId(ElementId* _Arg) {
        return _Arg;
    }
    internal static unsafe NativeStd.ahm* InitHashNode(NativeStd.ahm* target, NativeStd.na* node, NativeStd.mn* list) {
        *(NativeStd.na**)target = node;
        return target;
    }
    /// <summary>
    /// oam decides whether the two ElementIds are equal; the comparer object is not read.
    /// </summary>
    [return: System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.U1)]
    internal static unsafe bool ElementIdEquals(NativeStd.apa* comparer, ElementId* _Left, ElementId* _Right) {
        return oam(_Left, _Right);
    }
    internal static unsafe ElementId* IdentityElementIdVal(ElementId* _Val) {
        return _Val;
    }
    internal static unsafe ElementId* IdentityElementIdArg(ElementId* _Arg) {
        return _Arg;
    }
    internal static unsafe NativeCore.als* IdentityAls(NativeCore.als* _Arg) {
        return _Arg;
    }
    internal static unsafe ElementId* IdentityElementIdRef(ElementId* _Val) {
        return _Val;
    }
    internal static unsafe NativeStd.ahm* IdentityAhm(NativeStd.ahm* _Arg) {
        return _Arg;
    }
    /// <summary>
    /// Replaces the first 8 bytes of target with keo's result, which keo computes from that same
    /// target.
    /// </summary>
    internal static unsafe void AssignFromKeo(NativeStd.mj* target) {
        *(long*)target = keo((mo*)target);
    }
    internal static unsafe NativeStd.na** IdentityNaIterator(NativeStd.na** _Arg) {
        return _Arg;
    }
    internal static unsafe NativeStd.apa* IdentityApa(NativeStd.apa* _Arg) {
        return _Arg;
    }
    internal static unsafe mo* IdentityMo(mo* node) {
        return node;
    }
    internal static unsafe void delete(void* pointer, void* place, bx.__clr_placement_new_t tag) {
    }
    internal static unsafe void* AllocatePlacement(ulong size, void* _Where, bx.__clr_placement_new_t tag) {
        return _Where;
    }
    /// <summary>
    /// Rejects null with ArgumentNullException. After trimming, rejects an empty result with
    /// ArgumentException, so whitespace-only input such as three spaces also fails. The trim
    /// changes only the local copy, not the caller's string.
    /// </summary>
    internal static void VerifyStringArgumentNotEmpty(string argument, string argName) {
        if (argument == (string)null) {
            throw new Autodesk.Revit.Exceptions.ArgumentNullException(new Autodesk.Revit.Exceptions.FunctionId("F:\\Ship25.2\\2025_px64\\Source\\API\\RevitAPIUI\\Source\\APIUtility.cpp", 32, "APIUtility::verifyStringArgumentIsNotNullOrEmpty"), argName);
        }
        argument = argument.Trim();
        if (argument.CompareTo(string.Empty) == 0) {
            throw new Autodesk.Revit.Exceptions.ArgumentException(new Autodesk.Revit.Exceptions.FunctionId("F:\\Ship25.2\\2025_px64\\Source\\API\\RevitAPIUI\\Source\\APIUtility.cpp", 36, "APIUtility::verifyStringArgumentIsNotNullOrEmpty"), "The value cannot be empty.", argName);
        }
    }
    internal static unsafe void delete(void* pointer, void* place, bz.__clr_placement_new_t tag) {
    }
    internal static unsafe void* AllocatePlacement(ulong size, void* _Where, bz.__clr_placement_new_t tag) {
        return _Where;
    }
    /// <summary>
    /// Zeroes the wrapped pointer before mbr fills it from pString, so mbr never starts from
    /// leftover memory.
    /// </summary>
    internal static unsafe AString* InitAStringFromString(AString* target, string pString) {
        *(long*)target = 0L;
        mbr((PointerWrapper*)target, pString);
        return target;
    }
    internal static unsafe ATL.IAtlStringMgr* GetStringManager() {
        return AfxGetStringManager();
    }
    /// <summary>
    /// Sets the container's data pointer to null.
    /// </summary>
    internal static unsafe NativeContainer* ZeroAssPointer(NativeContainer* container) {
        *(long*)container = 0L;
        return container;
    }
    /// <summary>
    /// Frees the GCHandle held in the box; the box's own storage is left to the caller.
    /// </summary>
    internal static unsafe void ReleaseHandleBox(APIUnmanagedBoxes.ccd* box) {
        FreeGcHandle((cce*)box);
    }
    /// <summary>
    /// Reads the application referenced by source and retargets target's existing GCHandle to it.
    /// Target must therefore already hold an allocated handle, such as one from AllocEmptyGcHandle,
    /// because no new handle is created.
    /// </summary>
    internal static unsafe APIUnmanagedBoxes.ccd* AssignExternalAppHandle(APIUnmanagedBoxes.ccd* target, APIUnmanagedBoxes.ccd* source) {
        nint handlePointer;
        Autodesk.Revit.UI.IExternalApplication application = GetExternalApplication((cce*)source);
        handlePointer = new System.IntPtr(*(long*)target);
        System.Runtime.InteropServices.GCHandle handle = (System.Runtime.InteropServices.GCHandle)handlePointer;
        handle.Target = (object)application;
        return target;
    }
    internal static unsafe NativeReverseIterator* AssignBbq(NativeReverseIterator* target, NativeReverseIterator* source) {
        *(long*)target = *(long*)source;
        return target;
    }
    /// <summary>
    /// Steps back one 8-byte slot from the iterator's position to reach the element just before it;
    /// e.g. position 0x1010 yields 0x1008.
    /// </summary>
    internal static unsafe APIUnmanagedBoxes.ccd* SubtractHeaderOffset(NativeReverseIterator* iterator) {
        return (APIUnmanagedBoxes.ccd*)(*(long*)iterator - 8L);
    }
    /// <summary>
    /// Same retargeting as AssignExternalAppHandle: the object behind r becomes the target of the
    /// handle already stored in target.
    /// </summary>
    internal static unsafe cce* AssignGcHandleFrom(cce* target, cce* r) {
        nint handlePointer;
        Autodesk.Revit.UI.IExternalApplication application = GetExternalApplication(r);
        handlePointer = new System.IntPtr(*(long*)target);
        System.Runtime.InteropServices.GCHandle handle = (System.Runtime.InteropServices.GCHandle)handlePointer;
        handle.Target = (object)application;
        return target;
    }
    /// <summary>
    /// Frees the GCHandle stored in target, then zeroes the slot so the stale handle value is not
    /// used again.
    /// </summary>
    [System.Security.SecurityCritical]
    [System.Diagnostics.DebuggerStepThrough]
    internal static unsafe void FreeGcHandle(cce* target) {
        nint handlePointer = new System.IntPtr(*(long*)target);
        System.Runtime.InteropServices.GCHandle handle = (System.Runtime.InteropServices.GCHandle)handlePointer;
        handle.Free();
        *(long*)target = 0L;
    }
    /// <summary>
    /// Iterators compare equal only when they hold the same 8-byte address.
    /// </summary>
    [return: System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.U1)]
    internal static unsafe bool NotEqualsBbp(NativeForwardIterator* iterator, NativeForwardIterator* _Right) {
        return *(long*)iterator != *(long*)_Right;
    }
    [return: System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.U1)]
    internal static unsafe bool EqualsBbp(NativeForwardIterator* iterator, NativeForwardIterator* _Right) {
        return *(long*)iterator == *(long*)_Right;
    }
    internal static unsafe APIUnmanagedBoxes.ccd* GetBbpPointer(NativeForwardIterator* iterator) {
        return *(APIUnmanagedBoxes.ccd**)iterator;
    }
    /// <summary>
    /// Returns the address of element n in an array of 8-byte boxes; e.g. base 0x4000 with n 3
    /// gives 0x4018.
    /// </summary>
    internal static unsafe APIUnmanagedBoxes.ccd* OffsetAssPointer(NativeContainer* container, int n) {
        return (APIUnmanagedBoxes.ccd*)(n * 8L + *(long*)container);
    }
    internal static unsafe NativeReverseIterator* CopyAssToBbq(NativeContainer* container, NativeReverseIterator* result) {
        *(long*)result = *(long*)container;
        return result;
    }
    /// <summary>
    /// Unlike CopyAssToBbq, this passes the stored pointer through nqc before storing it.
    /// </summary>
    internal static unsafe NativeReverseIterator* CopyAssDecodedToBbq(NativeContainer* container, NativeReverseIterator* result) {
        *(long*)result = nqc(*(long*)container);
        return result;
    }
    internal static unsafe NativeForwardIterator* CopyAssDecodedToBbp(NativeContainer* container, NativeForwardIterator* result) {
        *(long*)result = nqc(*(long*)container);
        return result;
    }
    internal static unsafe NativeForwardIterator* CopyAssToBbp(NativeContainer* container, NativeForwardIterator* result) {
        *(long*)result = *(long*)container;
        return result;
    }
    [System.Runtime.CompilerServices.SpecialName]
    internal static unsafe NativeReverseIterator* AssignBbqFromBbq(NativeReverseIterator* target, NativeReverseIterator* source) {
        *(long*)target = *(long*)source;
        return target;
    }
    /// <summary>
    /// Moves count 8-byte elements, so the byte length is count * 8; e.g. 3 elements move 24 bytes.
    /// memmove tolerates overlapping ranges, and isTrivial is not read.
    /// </summary>
    internal static unsafe void MoveMemoryBlocks(void* toObj, void* fromObj, ulong count, [System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.U1)] bool isTrivial) {
        memmove(toObj, fromObj, count * 8ul);
    }
    internal static unsafe NativeReverseIterator* AssignBbqFromBbp(NativeReverseIterator* target, NativeForwardIterator* _Right) {
        *(long*)target = *(long*)_Right;
        return target;
    }
    /// <summary>
    /// Rebuilds the GCHandle from the stored pointer and casts its target to IExternalApplication.
    /// A handle whose target is null yields null, and a target of another type throws
    /// InvalidCastException.
    /// </summary>
    [System.Security.SecuritySafeCritical]
    internal static unsafe Autodesk.Revit.UI.IExternalApplication GetExternalApplication(cce* source) {
        nint handlePointer = new System.IntPtr(*(long*)source);
        System.Runtime.InteropServices.GCHandle handle = (System.Runtime.InteropServices.GCHandle)handlePointer;
        return (Autodesk.Revit.UI.IExternalApplication)handle.Target;
    }
    /// <summary>
    /// Moves the iterator back by one 8-byte element.
    /// </summary>
    internal static unsafe NativeForwardIterator* DecrementBbp(NativeForwardIterator* iterator) {
        *(long*)iterator = *(long*)iterator + -8L;
        return iterator;
    }
    [System.Runtime.CompilerServices.SpecialName]
    internal static unsafe NativeForwardIterator* AssignBbpFromIter(NativeForwardIterator* target, NativeForwardIterator* _Iter) {
        *(long*)target = *(long*)_Iter;
        return target;
    }
    internal static unsafe NativeForwardIterator* AssignBbpFromPointer(NativeForwardIterator* target, APIUnmanagedBoxes.ccd* _Ptr) {
        *(APIUnmanagedBoxes.ccd**)target = _Ptr;
        return target;
    }
    internal static unsafe APIUnmanagedBoxes.ccd* GetAssPointer(NativeContainer* container) {
        return *(APIUnmanagedBoxes.ccd**)container;
    }
    /// <summary>
    /// Frees the handle first, then frees the 8-byte box only when bit 0 of flags is set; e.g.
    /// flags 1 frees it and 0 leaves it for the caller. The pointer is returned either way.
    /// </summary>
    internal static unsafe void* DestroyHandleBox(APIUnmanagedBoxes.ccd* box, uint flags) {
        FreeGcHandle((cce*)box);
        if ((flags & 1u) != 0u) {
            delete((void*)box, 8ul);
        }
        return (void*)box;
    }
    /// <summary>
    /// Gives target its own new handle to the source's object, so the two boxes can later be freed
    /// independently.
    /// </summary>
    internal static unsafe APIUnmanagedBoxes.ccd* AssignHandleBox(APIUnmanagedBoxes.ccd* target, APIUnmanagedBoxes.ccd* source) {
        AssignGcHandleCopy((cce*)target, (cce*)source);
        return target;
    }
    /// <summary>
    /// Fills the box with a freshly allocated handle that has no target.
    /// </summary>
    internal static unsafe APIUnmanagedBoxes.ccd* ResetHandleBox(APIUnmanagedBoxes.ccd* box) {
        AllocEmptyGcHandle((cce*)box);
        return box;
    }
    /// <summary>
    /// Allocates a new handle to the same object that r refers to, so target and r can be freed
    /// separately. Whatever handle target held before is overwritten.
    /// </summary>
    [System.Runtime.CompilerServices.SpecialName]
    internal static unsafe cce* AssignGcHandleCopy(cce* target, cce* r) {
        nint sourcePointer = new System.IntPtr(*(long*)r);
        nint newPointer;
        System.Runtime.InteropServices.GCHandle sourceHandle = (System.Runtime.InteropServices.GCHandle)sourcePointer;
        newPointer = (nint)System.Runtime.InteropServices.GCHandle.Alloc(sourceHandle.Target);
        *(void**)target = newPointer.ToPointer();
        return target;
    }
    /// <summary>
    /// Allocates a handle with a null target, giving a slot that later assignments can retarget in
    /// place.
    /// </summary>
    [System.Diagnostics.DebuggerStepThrough]
    [System.Security.SecuritySafeCritical]
    internal static unsafe cce* AllocEmptyGcHandle(cce* target) {
        nint handlePointer = (nint)System.Runtime.InteropServices.GCHandle.Alloc((object)null);
        *(void**)target = handlePointer.ToPointer();
        return target;
    }
    internal static unsafe APIUnmanagedBoxes.ccd* GetBbpPointerValue(NativeForwardIterator* iterator) {
        return *(APIUnmanagedBoxes.ccd**)iterator;
    }
    [return: System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.U1)]
    internal static unsafe bool EqualsBbq(NativeReverseIterator* _Left, NativeReverseIterator* _Right) {
        return *(long*)_Left == *(long*)_Right;
    }
    [return: System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.U1)]
    internal static unsafe bool NotEqualsBbq(NativeReverseIterator* _Left, NativeReverseIterator* _Right) {
        return *(long*)_Left != *(long*)_Right;
    }
    /// <summary>
    /// Returns the application as object; a handle with a null target yields null.
    /// </summary>
    internal static unsafe object BoxExternalApplication(APIUnmanagedBoxes.ccd* source) {
        return GetExternalApplication((cce*)source);
    }
    internal static unsafe APIUnmanagedBoxes.ccd* IdentityHandleBox(APIUnmanagedBoxes.ccd* _Arg) {
        return _Arg;
    }
    internal static unsafe NativeForwardIterator* IdentityBbp(NativeForwardIterator* _Arg) {
        return _Arg;
    }
    internal static unsafe NativeForwardIterator* CastBbqToBbp(NativeReverseIterator* iterator) {
        return (NativeForwardIterator*)iterator;
    }
    internal static unsafe Autodesk.Revit.UI.IExternalApplication GetExternalApplicationFromBox(APIUnmanagedBoxes.ccd* box) {
        return GetExternalApplication((cce*)box);
    }
    /// <summary>
    /// Allocates a new handle that keeps pObject reachable until the handle is freed, and stores it
    /// in the box.
    /// </summary>
    internal static unsafe APIUnmanagedBoxes.ccd* AssignHandleFromApp(APIUnmanagedBoxes.ccd* box, Autodesk.Revit.UI.IExternalApplication pObject) {
        nint handlePointer = (nint)System.Runtime.InteropServices.GCHandle.Alloc((object)pObject);
        *(void**)box = handlePointer.ToPointer();
        return box;
    }
    internal static unsafe cce* AssignGcHandleFromApp(cce* target, Autodesk.Revit.UI.IExternalApplication t) {
        nint handlePointer = (nint)System.Runtime.InteropServices.GCHandle.Alloc((object)t);
        *(void**)target = handlePointer.ToPointer();
        return target;
    }
    internal static unsafe Autodesk.Revit.UI.IExternalApplication GetExternalApplicationHandle(APIUnmanagedBoxes.ccd* box) {
        return GetExternalApplication((cce*)box);
    }
    /// <summary>
    /// Creates the shared extrema object lazily: a call that finds the stored pointer at zero fills
    /// it from oaz, and later calls return the stored pointer.
    /// </summary>
    internal static unsafe Limits.Extrema* GetExtremaSingleton() {
        if (*(long*)jkl == 0L) {
            *(long*)jkl = oaz();
        }
        return (Limits.Extrema*)(*(long*)jkl);
    }
    internal static unsafe void delete(void* pointer, void* place, bt.__clr_placement_new_t tag) {
    }
    internal static unsafe void* AllocatePlacement(ulong size, void* _Where, bt.__clr_placement_new_t tag) {
        return _Where;
    }
    /// <summary>
    /// Starts from warning 0, then maps each native code through the switch; e.g. native 0 becomes
    /// 7 and native 8 becomes 2. Codes 10 to 14 keep their number, while native 1 and any code
    /// outside 0 to 14 stay at 0.
    /// </summary>
    internal static unsafe void ConvertErrorTypeToWarning(AddInError.ErrorType* nativeObj, ref Autodesk.RevitAddIns.WarningType managedObj) {
        managedObj = (Autodesk.RevitAddIns.WarningType)0;
        switch (*(int*)nativeObj) {
        case 0:
            managedObj = (Autodesk.RevitAddIns.WarningType)7;
            break;
        case 2:
            managedObj = (Autodesk.RevitAddIns.WarningType)3;
            break;
        case 3:
            managedObj = (Autodesk.RevitAddIns.WarningType)5;
            break;
        case 4:
            managedObj = (Autodesk.RevitAddIns.WarningType)6;
            break;
        case 5:
            managedObj = (Autodesk.RevitAddIns.WarningType)8;
            break;
        case 6:
            managedObj = (Autodesk.RevitAddIns.WarningType)9;
            break;
        case 7:
            managedObj = (Autodesk.RevitAddIns.WarningType)4;
            break;
        case 8:
            managedObj = (Autodesk.RevitAddIns.WarningType)2;
            break;
        case 9:
            managedObj = (Autodesk.RevitAddIns.WarningType)1;
            break;
        case 10:
            managedObj = (Autodesk.RevitAddIns.WarningType)10;
            break;
        case 11:
            managedObj = (Autodesk.RevitAddIns.WarningType)11;
            break;
        case 12:
            managedObj = (Autodesk.RevitAddIns.WarningType)12;
            break;
        case 13:
            managedObj = (Autodesk.RevitAddIns.WarningType)13;
            break;
        case 14:
            managedObj = (Autodesk.RevitAddIns.WarningType)14;
            break;
        default:
            break;
        }
    }
    /// <summary>
    /// Converts the native command to an add-in command through mdz. It then adds the command for
    /// regression only when the add-in manager reports it as not internal and as available for
    /// regression.
    /// </summary>
    internal static unsafe void addExternalCommandForRegression(ExternalCommand* externalCommand) {
        Autodesk.RevitAddIns.RevitAddInCommand command = null;
        mdz(externalCommand, ref command);
        if (!AddInManagerUtils.getInstance().isInternalAddIn((Autodesk.RevitAddIns.RevitAddInItem)command) && AddInManagerUtils.getInstance().isAddInAvailableForRegression((Autodesk.RevitAddIns.RevitAddInItem)command)) {
            AddInManagerUtils.getInstance().addAddInForRegression((Autodesk.RevitAddIns.RevitAddInItem)command);
        }
    }
    internal static unsafe void NoOpCdi(NativeCore.cdi* value) {
    }
    internal static unsafe void NoOpCdh(NativeCore.cdh* value) {
    }
    /// <summary>
    /// Returns the negation of mfd's answer for x in the set.
    /// </summary>
    [return: System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.U1)]
    internal static unsafe bool NotContainsCdh(NativeCore.cdj* set, NativeCore.cdh* x) {
        return !mfd(set, x);
    }
    internal static unsafe NativeCore.cdg* ZeroCdgPointer(NativeCore.cdg* value) {
        *(long*)value = 0L;
        return value;
    }
    /// <summary>
    /// Calls mfo on the stored value only when it is non-zero; the stored value is not cleared
    /// afterwards.
    /// </summary>
    internal static unsafe void ReleaseCdl(NativeCore.cdl* value) {
        ulong pointer = (ulong)(*(long*)value);
        if (pointer != 0ul) {
            mfo(pointer);
        }
    }
    internal static unsafe void NoOpReleaseYr(NativeCore.yr* value) {
    }
}
