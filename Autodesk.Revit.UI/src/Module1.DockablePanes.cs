/*
 * Converts Revit dockable-pane objects between three layers: public managed objects, their proxy
 * objects, and native pointers or enum values written into caller memory. Most native handle
 * helpers treat a struct as one 64-bit slot at its start. Reset writes zero, take and move hand
 * the stored pointer over and clear the source, and release destroys and frees the pointee before
 * zeroing the slot. Managed objects held by native structs (provider data, message hooks,
 * HwndSource) live behind a GCHandle kept in that slot, so Alloc must come before any Get or Set,
 * and Free must come last. A static frame manager, set through SetFrameManager, is read when a
 * dockable view is created so the view can register with it.
 */
using System;
using System.Windows.Interop;
using System.Windows.Controls;
using System.Windows;
using System.Runtime.InteropServices;
using System.Diagnostics;
using System.Security;
using Autodesk.Revit;
using Autodesk.Revit.UI;
using Autodesk.Revit.Exceptions;
using Autodesk.Revit.DB;
using Autodesk.Revit.Proxy;
using Autodesk.Revit.Proxy.Exceptions;
using Autodesk.Revit.Proxy.DB;
using Autodesk.Revit.Proxy.UI;

internal partial class Module1
{
  /// <summary>
  /// Forwards to ConvertUIViewToPublic, so a null proxy gives a null public view.
  /// </summary>
  internal static void ToPublicUIView(UIViewProxy pProxyObj, ref Autodesk.Revit.UI.UIView pPublicObj)
  {
    ConvertUIViewToPublic(pProxyObj, ref pPublicObj);
  }

  /// <summary>
  /// The tag is never read; it only selects this overload, and the result matches ToPublicUIView.
  /// </summary>
  internal static void ToPublicUIViewTagged(UIViewProxy pProxyObj, ref Autodesk.Revit.UI.UIView pPublicObj, _api_publictype_tag_commontype tag)
  {
    ConvertUIViewToPublic(pProxyObj, ref pPublicObj);
  }

  /// <summary>
  /// Looks up a creator for the proxy in the public runtime map and builds the public object with
  /// it.
  /// </summary>
  internal static void ConvertUIViewToPublic(UIViewProxy pProxyObj, ref Autodesk.Revit.UI.UIView pPublicObj)
  {
    // A null proxy always clears the output, whatever the caller passed in.
    if (pProxyObj == null)
    {
      pPublicObj = null;
    }
    else
    {
      PublicAPICreator publicAPICreator = PublicAPIRuntimeMap.getPublicAPICreator((object) pProxyObj);
      // With no creator registered, pPublicObj keeps whatever value the caller passed by ref. If
      // the creator returns something that is not a UIView, the as cast yields null.
      if (publicAPICreator != null)
        pPublicObj = publicAPICreator((object) pProxyObj) as Autodesk.Revit.UI.UIView;
    }
  }

  /// <summary>
  /// count is a number of pointer-sized elements, not bytes. For example, 3 elements become 24
  /// bytes, passed as both the destination size and the copy length.
  /// </summary>
  internal static unsafe void CopyPointerElements(void* toObj, void* fromObj, ulong count)
  {
    ulong count1 = count * 8UL;
    MoveMemoryChecked(toObj, count1, fromObj, count1);
  }

  /// <summary>
  /// Has no body: storage supplied by the caller is not released here.
  /// </summary>
  internal static unsafe void delete(void* _This, void* ptr, FramePlacement.__clr_placement_new_t placementTag)
  {
  }

  /// <summary>
  /// Returns the caller's address unchanged and ignores cbSize, so the object is built in storage
  /// the caller already owns.
  /// </summary>
  internal static unsafe void* AllocatePlacement(ulong cbSize, void* _Where, FramePlacement.__clr_placement_new_t placementTag)
  {
    return _Where;
  }

  /// <summary>
  /// Allocates a fixed-size raw block, constructs the frame inside it and returns it as a CObject
  /// pointer. The result is null when the allocation returned null.
  /// </summary>
  internal static unsafe CObject* CreateDockableFrame()
  {
    APIDockableFrame* apiDockableFramePtr1 = (APIDockableFrame*) @new(496UL);
    bool flag1 = false;
    APIDockableFrame* apiDockableFramePtr2;
    try
    {
      // Construction runs only on a non-null block, so a failed allocation skips straight to
      // returning null.
      apiDockableFramePtr2 = apiDockableFramePtr1 != null ? ConstructDockableFrame(apiDockableFramePtr1) : null;
      // The flag is set only after construction returns. If the constructor throws, the flag stays
      // false.
      flag1 = true;
    }
    finally
    {
      // Runs only when construction threw. The raw block is then freed through the unwind helper
      // so it does not outlive the failed object.
      if (!flag1)
        ___CxxCallUnwindDelDtor((delegate*<void*, void>) &FreeRaw, (void*) apiDockableFramePtr1);
    }
    return (CObject*) apiDockableFramePtr2;
  }

  /// <summary>
  /// The dockable frame reports its base frame's runtime class, not a class of its own.
  /// </summary>
  internal static unsafe CRuntimeClass* GetDockableFrameRuntimeClass()
  {
    return GetFrameBaseRuntimeClass();
  }

  /// <summary>
  /// Message routing for the frame uses the base frame's message map.
  /// </summary>
  internal static unsafe AFX_MSGMAP* GetDockableFrameMessageMap(APIDockableFrame* _This) => GetFrameBaseMessageMap();

  /// <summary>
  /// Ignores all arguments and returns the same constant for every call.
  /// </summary>
  internal static unsafe long GetDockableFrameStyleFlags(APIDockableFrame* _This, ulong nflags, long nInitialState) => 65536L;

  /// <summary>
  /// Has no body: no dialog data is exchanged for this window.
  /// </summary>
  internal static unsafe void DoWndDataExchange(CWnd* _This, CDataExchange* pDX)
  {
  }

  internal static unsafe void DumpObject(CObject* _This, CDumpContext* dc)
  {
  }

  internal static unsafe void AssertObjectValid(CObject* _This)
  {
  }

  internal static unsafe void SerializeObject(CObject* _This, CArchive* ar)
  {
  }

  internal static unsafe void delete(void* _This, void* ptr, ManagerPlacement.__clr_placement_new_t placementTag)
  {
  }

  internal static unsafe void* AllocatePlacement(ulong cbSize, void* _Where, ManagerPlacement.__clr_placement_new_t placementTag)
  {
    return _Where;
  }

  /// <summary>
  /// Clears the slot without freeing what it pointed to. A handle that owns a pane id should go
  /// through ReleasePaneId instead, or the id is lost.
  /// </summary>
  internal static unsafe NativeDockablePaneIdHandle* ResetPaneIdHandle(NativeDockablePaneIdHandle* _This)
  {
    *(long*) _This = 0L;
    return _This;
  }

  /// <summary>
  /// Both manager runtime-class helpers ignore _This and differ only in which function supplies the
  /// class.
  /// </summary>
  internal static unsafe CRuntimeClass* GetFrameManagerRuntimeClass(APIDockableFrameManager* _This) => GetManagerRuntimeClassCore();

  internal static unsafe CRuntimeClass* GetFrameManagerClassAlt(APIDockableFrameManager* _This) => GetManagerThisClass();

  internal static unsafe void ResetBfxSlot(NativeCore.PaneSlot* _This)
  {
  }

  internal static unsafe void ResetBfvSlot(NativeCore.RefCountedSlot* _This)
  {
  }

  /// <summary>
  /// True when the slots differ, by negating AreSlotsEqual. U1 marshals the bool as a single byte.
  /// </summary>
  [return: MarshalAs(UnmanagedType.U1)]
  internal static unsafe bool IsDifferentSlot(NativeCore.PaneSlotView* _This, NativeCore.PaneSlot* _Right) => !AreSlotsEqual(_This, _Right);

  /// <summary>
  /// Reads the stored pointer without taking ownership; the handle still owns the pane data.
  /// </summary>
  internal static unsafe APIDockablePaneData* GetPaneDataPointer(NativePaneDataHandle* _This) => (APIDockablePaneData*) *(long*) _This;

  internal static unsafe APIDockablePaneData* GetPaneDataHandle(NativePaneDataHandle* _This) => (APIDockablePaneData*) *(long*) _This;

  /// <summary>
  /// Turns the stored slot value back into a GCHandle and returns its target. The slot must hold a
  /// live handle from AllocProviderHandle. A zero slot makes the GCHandle conversion throw
  /// InvalidOperationException, and a target of another type makes the cast throw.
  /// </summary>
  [SecuritySafeCritical]
  internal static unsafe Autodesk.Revit.UI.DockablePaneProviderData GetProviderDataFromHandle(ProviderDataRoot* _This)
  {
    IntPtr pIntPtr = new IntPtr(*(long*) _This);
    GCHandle gcHandle = (GCHandle) pIntPtr;
    return (Autodesk.Revit.UI.DockablePaneProviderData) gcHandle.Target;
  }

  /// <summary>
  /// Borrows the pane id pointer. The handle keeps ownership, unlike TakePaneId.
  /// </summary>
  internal static unsafe DockablePaneId* GetPaneIdPointer(NativeDockablePaneIdHandle* _This) => (DockablePaneId*) *(long*) _This;

  /// <summary>
  /// Destroys and frees a 16-byte pane id only when the slot is non-zero, then always zeroes the
  /// slot. A second call on the same handle therefore does nothing.
  /// </summary>
  internal static unsafe void ReleasePaneId(NativeDockablePaneIdHandle* _This)
  {
    DockablePaneId* dockablePaneIds = (DockablePaneId*) *(long*) _This;
    if ((IntPtr) dockablePaneIds != IntPtr.Zero)
    {
      DestructPaneId(dockablePaneIds);
      delete((void*) dockablePaneIds, 16UL);
    }
    *(long*) _This = 0L;
  }

  /// <summary>
  /// Reads _Right before clearing it, so a self-move keeps the pointer. For example, with both
  /// arguments equal and holding P, it reads P, writes 0, then writes P back.
  /// </summary>
  internal static unsafe NativeDockablePaneIdHandle* MovePaneIdHandle(NativeDockablePaneIdHandle* _This, NativeDockablePaneIdHandle* _Right)
  {
    long dockablePaneIds = *(long*) _Right;
    *(long*) _Right = 0L;
    *(long*) _This = dockablePaneIds;
    return _This;
  }

  internal static unsafe NativeCore.ResourceSlot* ResetBgcSlot(NativeCore.ResourceSlot* _This)
  {
    *(long*) _This = 0L;
    return _This;
  }

  /// <summary>
  /// Always runs the destructor. Bit 1 of flags decides whether the 24-byte block is also freed:
  /// flags 0 only destructs, flags 1 destructs and frees. After a free the returned pointer must
  /// not be used.
  /// </summary>
  internal static unsafe void* DestroyPaneData(APIDockablePaneData* _This, uint flags)
  {
    DestructPaneData(_This);
    if (((int) flags & 1) != 0)
      delete((void*) _This, 24UL);
    return (void*) _This;
  }

  /// <summary>
  /// Same pattern as DestroyPaneData, for a 16-byte pane id block.
  /// </summary>
  internal static unsafe void* DestroyPaneId(DockablePaneId* _This, uint flags)
  {
    DestructPaneId(_This);
    if (((int) flags & 1) != 0)
      delete((void*) _This, 16UL);
    return (void*) _This;
  }

  internal static unsafe NativeStd.TreeIterator* ResetStdBfr(NativeStd.TreeIterator* _This)
  {
    *(long*) _This = 0L;
    return _This;
  }

  internal static unsafe NativeStd.ListIterator* ResetStdBfq(NativeStd.ListIterator* _This)
  {
    *(long*) _This = 0L;
    return _This;
  }

  internal static unsafe void ReleaseBgfSlot(NativeCore.ReleasableSlot* _This)
  {
  }

  internal static unsafe void ReleaseBfySlot(NativeCore.PaneSlotView* _This)
  {
  }

  /// <summary>
  /// Clears the iterator through the shared base routine and returns the same pointer for chaining.
  /// </summary>
  internal static unsafe NativeStd.TreeIterator* ClearStdBfr(NativeStd.TreeIterator* _This)
  {
    ClearIteratorBase((NativeStd.IteratorBase*) _This);
    return _This;
  }

  /// <summary>
  /// Two iterators are equal only when they store the same node address; nothing else is compared.
  /// </summary>
  [return: MarshalAs(UnmanagedType.U1)]
  internal static unsafe bool AreIteratorsEqual(NativeStd.ListIterator* _This, NativeStd.ListIterator* _Right) => *(long*) _This == *(long*) _Right;

  internal static unsafe NativeStd.IteratorBase* ResetBggNode(NativeStd.IteratorBase* _This)
  {
    *(long*) _This = 0L;
    return _This;
  }

  /// <summary>
  /// Hands ownership to the caller. The returned id must later be destroyed by the caller, because
  /// the handle is left empty.
  /// </summary>
  internal static unsafe DockablePaneId* TakePaneId(NativeDockablePaneIdHandle* _This)
  {
    long dockablePaneIds = *(long*) _This;
    *(long*) _This = 0L;
    return (DockablePaneId*) dockablePaneIds;
  }

  /// <summary>
  /// Returns the slot's own address so the caller can write a new node pointer. GetNodePointer
  /// returns the stored value instead.
  /// </summary>
  internal static unsafe NativeStd.Node** GetNodePointerRef(NativeCore.NodeHolder* _This) => (NativeStd.Node**) _This;

  internal static unsafe NativeStd.Node* GetNodePointer(NativeCore.NodeHolder* _This) => (NativeStd.Node*) *(long*) _This;

  /// <summary>
  /// An empty holder is one whose slot is zero.
  /// </summary>
  [return: MarshalAs(UnmanagedType.U1)]
  internal static unsafe bool HasNode(NativeCore.NodeHolder* _This) => *(long*) _This != 0L;

  internal static unsafe NativeCore.NodeHolder* ResetNodeTree(NativeCore.NodeHolder* _This)
  {
    *(long*) _This = 0L;
    return _This;
  }

  /// <summary>
  /// Stores the node found by FindTreeNode into the result slot and returns result, so the call can
  /// be used as an expression.
  /// </summary>
  internal static unsafe NativeStd.TreeIterator* FindPaneNode(NativeStd.NodeContainer* _This, NativeStd.TreeIterator* result, DockablePaneId* _Keyval)
  {
    *(long*) result = (long) FindTreeNode(_This, _Keyval);
    return result;
  }

  /// <summary>
  /// The result slot receives the container's first stored pointer.
  /// </summary>
  internal static unsafe NativeStd.ListIterator* GetBeginIterator(NativeStd.NodeContainer* _This, NativeStd.ListIterator* result)
  {
    *(long*) result = *(long*) _This;
    return result;
  }

  /// <summary>
  /// Starts the tree iterator at the container's first stored pointer, the same way
  /// GetBeginIterator does for lists.
  /// </summary>
  internal static unsafe NativeStd.TreeIterator* GetBeginTreeIterator(NativeStd.NodeContainer* _This, NativeStd.TreeIterator* result)
  {
    *(long*) result = *(long*) _This;
    return result;
  }

  /// <summary>
  /// Only the node pointer is stored; _Plist is ignored, so the iterator keeps no link to its list.
  /// </summary>
  internal static unsafe NativeStd.TreeIterator* InitTreeIterator(NativeStd.TreeIterator* _This, NativeStd.NodeBase* _Pnode, NativeStd.NodeList* _Plist)
  {
    *(long*) _This = (long) _Pnode;
    return _This;
  }

  internal static unsafe NativeStd.ListIterator* InitIterator(NativeStd.ListIterator* _This, NativeStd.NodeBase* _Pnode, NativeStd.NodeList* _Plist)
  {
    *(long*) _This = (long) _Pnode;
    return _This;
  }

  /// <summary>
  /// Returns an address 32 bytes past the stored node pointer. For example, a node at 0x1000 yields
  /// 0x1020.
  /// </summary>
  internal static unsafe NativeStd.PaneEntry* GetHeadNode(NativeStd.TreeIterator* _This) => (NativeStd.PaneEntry*) (*(long*) _This + 32L);

  internal static unsafe NativeStd.ListIterator* ClearIterator(NativeStd.ListIterator* _This)
  {
    ClearIteratorBase((NativeStd.IteratorBase*) _This);
    return _This;
  }

  /// <summary>
  /// Stores only _Pnode, matching the other iterator initializers.
  /// </summary>
  internal static unsafe NativeStd.IteratorBase* InitNode(NativeStd.IteratorBase* _This, NativeStd.NodeBase* _Pnode, NativeStd.NodeList* _Plist)
  {
    *(long*) _This = (long) _Pnode;
    return _This;
  }

  internal static unsafe void ReleaseBgkSlot(NativeCore.OwnedSlot* _This)
  {
  }

  /// <summary>
  /// Zeroes the slot without running ReleaseBgkSlot first.
  /// </summary>
  internal static unsafe NativeCore.OwnedSlot* ResetBgkSlot(NativeCore.OwnedSlot* _This)
  {
    *(long*) _This = 0L;
    return _This;
  }

  internal static unsafe NativeStd.Node** GetNodeRefAlt(NativeCore.NodeHolder* _This) => (NativeStd.Node**) _This;

  /// <summary>
  /// On an empty holder nothing happens. Otherwise the container is destructed, its memory freed,
  /// and only then the slot zeroed, so the slot never points to freed memory after the call.
  /// </summary>
  internal static unsafe void ClearNodeTree(NativeCore.NodeHolder* _This)
  {
    long node = *(long*) _This;
    if (node != 0L)
    {
      DestructNodeContainer((NativeStd.NodeContainer*) node);
      FreeMemory((void*) *(long*) _This);
      *(long*) _This = 0L;
    }
  }

  internal static unsafe NativeStd.NodeList* CastToNodeValue(NativeStd.NodeContainer* _This) => (NativeStd.NodeList*) _This;

  internal static unsafe NativeStd.NodeList* CastToNodeValueAlt(NativeStd.NodeContainer* _This) => (NativeStd.NodeList*) _This;

  /// <summary>
  /// _Al and _Count are ignored. A single FreeMemory call releases the whole block, however many
  /// nodes it held.
  /// </summary>
  internal static unsafe void DeallocateNodes(NativeCore.NodeAllocator* _Al, NativeStd.Node* _Ptr, ulong _Count) => FreeMemory((void*) _Ptr);

  internal static unsafe NativeStd.PaneEntry* GetHeadNodeOf(NativeStd.ListIterator* _This) => (NativeStd.PaneEntry*) (*(long*) _This + 32L);

  internal static unsafe NativeCore.NodeAllocator* CastToNodeAllocator(NativeCore.NodeHolder* _This) => (NativeCore.NodeAllocator*) _This;

  internal static unsafe void DeallocateRaw(NativeCore.NodeAllocator* _This, void* p, ulong count) => FreeMemory(p);

  internal static unsafe NativeDockablePaneIdHandle* ReturnPaneIdHandle(NativeDockablePaneIdHandle* _Arg) => _Arg;

  /// <summary>
  /// Runs the container destructor on the node but does not free its memory.
  /// </summary>
  internal static unsafe void DestroyNode(NativeCore.NodeAllocator* _Al, NativeStd.Node* _Ptr) => DestructNodeContainer((NativeStd.NodeContainer*) _Ptr);

  internal static unsafe NativeStd.NodeList* ReturnNodeValue(NativeStd.NodeList* _Val) => _Val;

  internal static unsafe NativeStd.NodeList* ReturnNodeValueAlt(NativeStd.NodeList* _Val) => _Val;

  /// <summary>
  /// Requests _Count elements of 16 bytes each, with no placement hint.
  /// </summary>
  internal static unsafe NativeStd.Node* AllocateNodes(NativeCore.NodeAllocator* _This, ulong _Count) => (NativeStd.Node*) AllocateMemory(_Count, 16UL, null);

  internal static unsafe NativeDockablePaneIdHandle* SetPaneIdHandle(NativeDockablePaneIdHandle* _This, DockablePaneId* paneId)
  {
    *(long*) _This = (long) paneId;
    return _This;
  }

  internal static unsafe NodeValueAllocator* CastToBgqNode(NativeStd.NodeContainer* _This) => (NodeValueAllocator*) _This;

  /// <summary>
  /// Same as AllocateNodes, but forwards the caller's hint to the allocator.
  /// </summary>
  internal static unsafe NativeStd.Node* AllocateNodesWithHint(NativeCore.NodeAllocator* _This, ulong nObjects, void* hint) => (NativeStd.Node*) AllocateMemory(nObjects, 16UL, hint);

  internal static unsafe NodeValueAllocator* CastToBgqFromBgs(NativeStd.ContainerStorage* _This) => (NodeValueAllocator*) _This;

  internal static unsafe NodeValueAllocator* CastToBgqNodeAlt(NativeStd.NodeContainer* _This) => (NodeValueAllocator*) _This;

  internal static unsafe NodeValueAllocator* CastToBgqFromBgsAlt(NativeStd.ContainerStorage* _This) => (NodeValueAllocator*) _This;

  internal static unsafe DockablePaneId* ReturnPaneId(DockablePaneId* _Arg) => _Arg;

  /// <summary>
  /// Stores the pane id pointer itself. The tuple borrows the id and does not copy it.
  /// </summary>
  internal static unsafe NativeStd.PaneIdTuple* SetTupleId(NativeStd.PaneIdTuple* _This, DockablePaneId* _Arg)
  {
    *(long*) _This = (long) _Arg;
    return _This;
  }

  internal static unsafe void DestroyNodeAlt(NativeCore.NodeAllocator* _This, NativeStd.Node* p) => DestructNodeContainer((NativeStd.NodeContainer*) p);

  internal static unsafe void ReleaseNodeRef(NativeStd.NodeBase** _Obj)
  {
  }

  internal static unsafe NativeStd.PaneEntry* ReturnValueRef(NativeStd.PaneEntry* _Val) => _Val;

  internal static unsafe void DestroyValue(NodeValueAllocator* _This, NativeStd.PaneEntry* _Ptr) => DestructPaneEntry(_Ptr);

  /// <summary>
  /// Writes the new pointer and returns the old one, so the caller takes responsibility for the
  /// node that was replaced.
  /// </summary>
  internal static unsafe NativeStd.NodeBase* SwapNodePointer(NativeStd.NodeBase** _Val, void** _New_val)
  {
    NativeStd.NodeBase* pBgi = (NativeStd.NodeBase*) *(long*) _Val;
    *(long*) _Val = *(long*) _New_val;
    return pBgi;
  }

  /// <summary>
  /// Always destructs the node container. When bit 1 of flags is set, the 16-byte node block is
  /// also freed.
  /// </summary>
  internal static unsafe void* DestroyNodeWithFlags(NativeStd.Node* _This, uint flags)
  {
    DestructNodeContainer((NativeStd.NodeContainer*) _This);
    if (((int) flags & 1) != 0)
      delete((void*) _This, 16UL);
    return (void*) _This;
  }

  internal static unsafe void DestroyNodeOnly(NativeStd.Node* _This) => DestructNodeContainer((NativeStd.NodeContainer*) _This);

  internal static unsafe NativeStd.AllocatorRef* CastToBgwNode(NativeStd.NodeContainer* _This) => (NativeStd.AllocatorRef*) _This;

  internal static unsafe NativeStd.AllocatorRef* CastToBgwNodeAlt(NativeStd.AllocatorSource* _This) => (NativeStd.AllocatorRef*) _This;

  internal static unsafe DockablePaneId* CastToPaneId(NativeStd.PaneEntry* _This) => (DockablePaneId*) _This;

  internal static unsafe NativeStd.NodeBase** ReturnNodeRef(NativeStd.NodeBase** _Arg) => _Arg;

  internal static unsafe NativeStd.PaneIdTuple* SetTupleIdAlt(NativeStd.PaneIdTuple* _This, DockablePaneId* _This_arg)
  {
    *(long*) _This = (long) _This_arg;
    return _This;
  }

  internal static unsafe NativeStd.PaneIdTuple* ReturnTupleRef(NativeStd.PaneIdTuple* _Arg) => _Arg;

  /// <summary>
  /// Copies the pointer value only. Afterwards both slots refer to the same node, with no change of
  /// ownership.
  /// </summary>
  internal static unsafe void CopyNodeRef(NativeStd.NodeBase** _Obj, NativeStd.NodeBase** _Right) => *(long*) _Obj = *(long*) _Right;

  internal static unsafe NativeStd.NodeBase** ReturnNodeRefAlt(NativeStd.NodeBase** _Arg) => _Arg;

  internal static unsafe void DestroyValueAlt(NodeValueAllocator* _This, NativeStd.PaneEntry* _Ptr) => DestructPaneEntry(_Ptr);

  /// <summary>
  /// Destructs the pane entry and, when bit 1 of flags is set, frees its 24-byte block.
  /// </summary>
  internal static unsafe void* DestroyValueWithFlags(NativeStd.PaneEntry* _This, uint flags)
  {
    DestructPaneEntry(_This);
    if (((int) flags & 1) != 0)
      delete((void*) _This, 24UL);
    return (void*) _This;
  }

  /// <summary>
  /// Same shape as ReleasePaneId for a 24-byte pane data block. A zero slot skips the destroy, and
  /// the slot is always zeroed.
  /// </summary>
  internal static unsafe void ReleasePaneData(NativePaneDataHandle* _This)
  {
    APIDockablePaneData* dockablePaneDataPtr = (APIDockablePaneData*) *(long*) _This;
    if ((IntPtr) dockablePaneDataPtr != IntPtr.Zero)
    {
      DestructPaneData(dockablePaneDataPtr);
      delete((void*) dockablePaneDataPtr, 24UL);
    }
    *(long*) _This = 0L;
  }

  /// <summary>
  /// Treats the container as its own allocator to build a head node, then stores that node in the
  /// container's first slot.
  /// </summary>
  internal static unsafe void ResetHeadFromBgq(NativeStd.NodeContainer* _This) => *(long*) _This = (long) BuildHeadNode((NodeValueAllocator*) _This);

  /// <summary>
  /// exactArgs only selects this overload. The tuple ends up holding the pane id pointer, as with
  /// SetTupleId.
  /// </summary>
  internal static unsafe NativeStd.PaneIdTuple* ConstructTupleExact(NativeStd.PaneIdTuple* _This, NativeStd._Exact_args_t exactArgs, DockablePaneId* _This_arg)
  {
    *(long*) _This = (long) _This_arg;
    return _This;
  }

  internal static unsafe NativeStd.NodeBase** ReturnNodeVal(NativeStd.NodeBase** _Val) => _Val;

  internal static unsafe NativeStd.NodeBase** ReturnNodeArg(NativeStd.NodeBase** _Arg) => _Arg;

  internal static unsafe NativeStd.PaneIdArgument* SetBgzPaneId(NativeStd.PaneIdArgument* _This, DockablePaneId* _Arg)
  {
    *(long*) _This = (long) _Arg;
    return _This;
  }

  /// <summary>
  /// Same exchange as SwapNodePointer, with the new value typed as a node pointer.
  /// </summary>
  internal static unsafe NativeStd.NodeBase* SwapNodes(NativeStd.NodeBase** _Val, NativeStd.NodeBase** _New_val)
  {
    NativeStd.NodeBase* pBgi = (NativeStd.NodeBase*) *(long*) _Val;
    *(long*) _Val = *(long*) _New_val;
    return pBgi;
  }

  internal static unsafe NativeStd.AllocatorRef* ReturnBgwRef(NativeStd.AllocatorRef* _Arg) => _Arg;

  internal static unsafe void CopyNodeRefAlt(NativeStd.NodeBase** _Obj, NativeStd.NodeBase** _Right) => *(long*) _Obj = *(long*) _Right;

  internal static unsafe NodeValueAllocator* ReturnBgqRef(NodeValueAllocator* _Arg) => _Arg;

  /// <summary>
  /// Reads the pane id pointer back from the tuple's first slot.
  /// </summary>
  internal static unsafe DockablePaneId* GetTupleId(NativeStd.PaneIdTuple* _Tuple) => (DockablePaneId*) *(long*) _Tuple;

  /// <summary>
  /// Clears the pane data slot without freeing the data. Use ReleasePaneData for an owning handle.
  /// </summary>
  internal static unsafe NativePaneDataHandle* ResetPaneData(NativePaneDataHandle* _This)
  {
    *(long*) _This = 0L;
    return _This;
  }

  internal static unsafe NativeStd.PaneIdTuple* ReturnTupleRefAlt(NativeStd.PaneIdTuple* _Arg) => _Arg;

  internal static unsafe void delete(void* _This, void* ptr, PanePlacement.__clr_placement_new_t placementTag)
  {
  }

  internal static unsafe void* AllocatePlacement(ulong cbSize, void* _Where, PanePlacement.__clr_placement_new_t placementTag)
  {
    return _Where;
  }

  /// <summary>
  /// Replaces the target of the existing GCHandle. The handle value in the slot stays the same, so
  /// native code holding it sees the new object. The slot must already hold a live handle.
  /// </summary>
  [SecurityCritical]
  [DebuggerStepThrough]
  internal static unsafe ProviderDataRoot* SetProviderData(ProviderDataRoot* _This, Autodesk.Revit.UI.DockablePaneProviderData t)
  {
    IntPtr pIntPtr = new IntPtr(*(long*) _This);
    GCHandle gcHandle = (GCHandle) pIntPtr;
    gcHandle.Target = t;
    return _This;
  }

  [DebuggerStepThrough]
  [SecurityCritical]
  internal static unsafe void FreeProviderHandle(ProviderDataRoot* _This)
  {
    IntPtr pIntPtr = new IntPtr(*(long*) _This);
    GCHandle gcHandle = (GCHandle) pIntPtr;
    gcHandle.Free();
    *(long*) _This = 0L;
  }

  /// <summary>
  /// Allocates a normal GCHandle, which keeps t reachable until FreeProviderHandle runs. Any handle
  /// already in the slot is overwritten, not freed, so the slot should be empty first.
  /// </summary>
  internal static unsafe ProviderDataRoot* AllocProviderHandle(ProviderDataRoot* _This, Autodesk.Revit.UI.DockablePaneProviderData t)
  {
    IntPtr handle = (IntPtr) GCHandle.Alloc((object) t);
    *(long*) _This = (long) handle.ToPointer();
    return _This;
  }

  /// <summary>
  /// The interop object routes messages through its base class's message map.
  /// </summary>
  internal static unsafe AFX_MSGMAP* GetInteropMessageMap(DockablePaneInterop* _This) => GetInteropBaseMessageMap();

  /// <summary>
  /// Same lookup as GetProviderDataFromHandle, for the pane message hook stored by
  /// AllocPaneMsgHook.
  /// </summary>
  [SecuritySafeCritical]
  internal static unsafe DockablePaneMsgHook GetPaneMsgHook(MsgHookRoot* _This)
  {
    IntPtr pIntPtr = new IntPtr(*(long*) _This);
    GCHandle gcHandle = (GCHandle) pIntPtr;
    return (DockablePaneMsgHook) gcHandle.Target;
  }

  [SecurityCritical]
  [DebuggerStepThrough]
  internal static unsafe MsgHookRoot* SetPaneMsgHook(MsgHookRoot* _This, DockablePaneMsgHook t)
  {
    IntPtr pIntPtr = new IntPtr(*(long*) _This);
    GCHandle gcHandle = (GCHandle) pIntPtr;
    gcHandle.Target = t;
    return _This;
  }

  [SecuritySafeCritical]
  internal static unsafe HwndSource GetHwndSource(HwndSourceRoot* _This)
  {
    IntPtr pIntPtr = new IntPtr(*(long*) _This);
    GCHandle gcHandle = (GCHandle) pIntPtr;
    return (HwndSource) gcHandle.Target;
  }

  [SecuritySafeCritical]
  internal static unsafe HwndSource GetHwndSourceAlt(HwndSourceRoot* _This)
  {
    IntPtr pIntPtr = new IntPtr(*(long*) _This);
    GCHandle gcHandle = (GCHandle) pIntPtr;
    return (HwndSource) gcHandle.Target;
  }

  [DebuggerStepThrough]
  [SecurityCritical]
  internal static unsafe HwndSourceRoot* SetHwndSource(HwndSourceRoot* _This, HwndSource t)
  {
    IntPtr pIntPtr = new IntPtr(*(long*) _This);
    GCHandle gcHandle = (GCHandle) pIntPtr;
    gcHandle.Target = (object) t;
    return _This;
  }

  internal static unsafe void delete(void* _This, void* ptr, InteropPlacement.__clr_placement_new_t placementTag)
  {
  }

  internal static unsafe void* AllocatePlacement(ulong cbSize, void* _Where, InteropPlacement.__clr_placement_new_t placementTag)
  {
    return _Where;
  }

  /// <summary>
  /// Writes the native state pointer for a non-null proxy. For a null proxy, a null convParam
  /// leaves *nativeObj untouched, kAllowNull writes zero, and any other option throws an
  /// argument-null exception naming convParam.ArgName.
  /// </summary>
  internal static unsafe void DockablePaneStateToNative(DockablePaneStateProxy managedObj, DockablePaneState** nativeObj, ManagedProxyToNativeParameter convParam)
  {
    if (managedObj == null)
    {
      if (convParam == null)
        return;
      if (convParam.Option == ManagedProxyToNativeOption.kAllowNull)
      {
        *(long*) nativeObj = 0L;
        return;
      }
      throw new ArgumentNullExceptionProxy(new FunctionIdProxy("F:\\Ship25.2\\2025_px64\\Source\\Revit\\DesktopMFCAPI\\inc\\APIDockablePaneStateProxyTypeConverter.h", 67, "APIDockablePaneStateProxyTypeConverter::ManagedToNative"), convParam.ArgName, convParam.ToString());
    }
    *(long*) nativeObj = (long) managedObj.getNativeObjectAsDockablePaneState();
  }

  /// <summary>
  /// Any non-zero value in the first byte counts as enabled.
  /// </summary>
  [return: MarshalAs(UnmanagedType.U1)]
  internal static unsafe bool IsSelectionEnabled(ProjectBrowserUtils.SeletionOptions* b) => *(byte*) b != (byte) 0;

  internal static unsafe CRuntimeClass* GetViewRuntimeClass() => GetFormViewRuntimeClass();

  internal static unsafe AFX_MSGMAP* GetViewMessageMap(APIDockableView* _This) => GetFormViewMessageMap();

  internal static unsafe InteropHandle* ResetInteropHandle(InteropHandle* _This)
  {
    *(long*) _This = 0L;
    return _This;
  }

  /// <summary>
  /// Registers the view with the shared frame manager, if one is set, before window creation
  /// proceeds through the form view's pre-create step. That step's return value is passed back
  /// unchanged.
  /// </summary>
  internal static unsafe int CreateDockableView(APIDockableView* _This, tagCREATESTRUCTW* cs)
  {
    if (frameManager != null)
      RegisterDockableView(frameManager, _This);
    return FormViewPreCreateWindow((MFCFormView*) _This, cs);
  }

  /// <summary>
  /// Sets the static manager that CreateDockableView reads. Passing null stops later views from
  /// registering.
  /// </summary>
  internal static unsafe void SetFrameManager(APIDockableFrameManager* pManager) => frameManager = pManager;

  [SecurityCritical]
  [DebuggerStepThrough]
  internal static unsafe void FreePaneMsgHook(MsgHookRoot* _This)
  {
    IntPtr pIntPtr = new IntPtr(*(long*) _This);
    GCHandle gcHandle = (GCHandle) pIntPtr;
    gcHandle.Free();
    *(long*) _This = 0L;
  }

  /// <summary>
  /// Same as AllocProviderHandle, for a message hook. An existing handle in the slot is overwritten
  /// without being freed.
  /// </summary>
  internal static unsafe MsgHookRoot* AllocPaneMsgHook(MsgHookRoot* _This, DockablePaneMsgHook t)
  {
    IntPtr handle = (IntPtr) GCHandle.Alloc((object) t);
    *(long*) _This = (long) handle.ToPointer();
    return _This;
  }

  [SecurityCritical]
  [DebuggerStepThrough]
  internal static unsafe void FreeHwndSourceHandle(HwndSourceRoot* _This)
  {
    IntPtr pIntPtr = new IntPtr(*(long*) _This);
    GCHandle gcHandle = (GCHandle) pIntPtr;
    gcHandle.Free();
    *(long*) _This = 0L;
  }

  /// <summary>
  /// Allocates a normal GCHandle for the HwndSource and stores it in the slot.
  /// </summary>
  internal static unsafe HwndSourceRoot* AllocHwndSourceHandle(HwndSourceRoot* _This, HwndSource t)
  {
    IntPtr handle = (IntPtr) GCHandle.Alloc((object) t);
    *(long*) _This = (long) handle.ToPointer();
    return _This;
  }

  /// <summary>
  /// Identical lookup to GetProviderDataFromHandle.
  /// </summary>
  [SecuritySafeCritical]
  internal static unsafe Autodesk.Revit.UI.DockablePaneProviderData GetProviderDataAlt(ProviderDataRoot* _This)
  {
    IntPtr pIntPtr = new IntPtr(*(long*) _This);
    GCHandle gcHandle = (GCHandle) pIntPtr;
    return (Autodesk.Revit.UI.DockablePaneProviderData) gcHandle.Target;
  }

  /// <summary>
  /// The slot is zeroed before the object is destroyed, so the handle is already empty if
  /// destruction throws or reenters.
  /// </summary>
  internal static unsafe void ReleaseInterop(InteropHandle* _This)
  {
    DockablePaneInterop* pPublicObj = (DockablePaneInterop*) *(long*) _This;
    *(long*) _This = 0L;
    if ((IntPtr) pPublicObj == IntPtr.Zero)
      return;
    DestroyInteropObject(pPublicObj, 1U);
  }

  [return: MarshalAs(UnmanagedType.U1)]
  internal static unsafe bool HasInterop(InteropHandle* _This) => *(long*) _This != 0L;

  /// <summary>
  /// Borrows the interop pointer; the handle keeps ownership.
  /// </summary>
  internal static unsafe DockablePaneInterop* GetInterop(InteropHandle* _This) => (DockablePaneInterop*) *(long*) _This;

  /// <summary>
  /// Unlike ReleaseInterop, this zeroes the slot only after destruction returns.
  /// </summary>
  internal static unsafe void ReleaseOwnedInterop(InteropHandle* _This)
  {
    DockablePaneInterop* pPublicObj = (DockablePaneInterop*) *(long*) _This;
    if ((IntPtr) pPublicObj != IntPtr.Zero)
      DestroyInteropObject(pPublicObj, 1U);
    *(long*) _This = 0L;
  }

  /// <summary>
  /// Starts with a null proxy that the core conversion fills from managedObj before writing the
  /// native state pointer.
  /// </summary>
  internal static unsafe void DockablePaneStateToNativeChecked(
    Autodesk.Revit.UI.DockablePaneState managedObj,
    DockablePaneState** nativeObj,
    AString* nullNotAllowedParamName,
    FunctionIdProxy functionIdProxy)
  {
    DockablePaneStateProxy pProxyObj = null;
    DockablePaneStateToNativeCore(managedObj, ref pProxyObj, nativeObj, nullNotAllowedParamName, functionIdProxy);
  }

  /// <summary>
  /// The proxy starts at value 0 and is filled by the core conversion before the native enum is
  /// written.
  /// </summary>
  internal static unsafe void EditorInteractionTypeToNative(
    Autodesk.Revit.UI.EditorInteractionType managedObj,
    EditorInteractionType.Enum* nativeObj,
    AString* nullNotAllowedParamName,
    FunctionIdProxy functionIdProxy)
  {
    EditorInteractionTypeProxy pProxyObj = (EditorInteractionTypeProxy) 0;
    EditorInteractionTypeToNativeCore(managedObj, ref pProxyObj, nativeObj, nullNotAllowedParamName, functionIdProxy);
  }

  /// <summary>
  /// A null public state gives a null proxy. Otherwise the proxy comes from getProxy.
  /// </summary>
  internal static void DockablePaneStateToProxy(Autodesk.Revit.UI.DockablePaneState pPublicObj, ref DockablePaneStateProxy pProxyObj)
  {
    if (pPublicObj == null)
      pProxyObj = null;
    else
      pProxyObj = pPublicObj.getProxy();
  }

  /// <summary>
  /// Forwards to DockablePaneStateToNative with the same null rules. The ref parameter is only
  /// read.
  /// </summary>
  internal static unsafe void DockablePaneStateProxyToNative(
    ref DockablePaneStateProxy managedObj,
    DockablePaneState** nativeObj,
    ManagedProxyToNativeParameter convParam)
  {
    DockablePaneStateToNative(managedObj, nativeObj, convParam);
  }

  /// <summary>
  /// The cast keeps the numeric value: a public member with value 2 becomes proxy value 2, whatever
  /// its name.
  /// </summary>
  internal static void EditorInteractionTypeToProxy(Autodesk.Revit.UI.EditorInteractionType pPublicObj, ref EditorInteractionTypeProxy pProxyObj)
  {
    pProxyObj = (EditorInteractionTypeProxy) pPublicObj;
  }

  /// <summary>
  /// Writes the enum's integer value into native memory. convParam is not consulted, because an
  /// enum cannot be null.
  /// </summary>
  internal static unsafe void EditorInteractionTypeProxyToNative(
    ref EditorInteractionTypeProxy managedObj,
    EditorInteractionType.Enum* nativeObj,
    ManagedProxyToNativeParameter convParam)
  {
    *(int*) nativeObj = (int) managedObj;
  }

  /// <summary>
  /// The tag only selects this overload; the behavior matches DockablePaneStateToProxy.
  /// </summary>
  internal static void DockablePaneStateToProxyTagged(
    Autodesk.Revit.UI.DockablePaneState pPublicObj,
    ref DockablePaneStateProxy pProxyObj,
    _api_publictype_tag_commontype tag)
  {
    if (pPublicObj == null)
      pProxyObj = null;
    else
      pProxyObj = pPublicObj.getProxy();
  }

  internal static unsafe void DockablePaneStateProxyToNativeTagged(
    ref DockablePaneStateProxy managedObj,
    DockablePaneState** nativeObj,
    ManagedProxyToNativeParameter convParam,
    _api_proxytype_tag_refclass tag)
  {
    DockablePaneStateToNative(managedObj, nativeObj, convParam);
  }

  /// <summary>
  /// Numeric cast, as in EditorInteractionTypeToProxy; the tag only picks the overload.
  /// </summary>
  internal static void EditorInteractionTypeToProxyTagged(
    Autodesk.Revit.UI.EditorInteractionType publicObj,
    ref EditorInteractionTypeProxy proxyObj,
    _api_publictype_tag_enum tag)
  {
    proxyObj = (EditorInteractionTypeProxy) publicObj;
  }

  /// <summary>
  /// Writes the integer value directly, like EditorInteractionTypeProxyToNative.
  /// </summary>
  internal static unsafe void EditorInteractionTypeProxyToNativeTagged(
    ref EditorInteractionTypeProxy managedObj,
    EditorInteractionType.Enum* nativeObj,
    ManagedProxyToNativeParameter convParam,
    _api_proxytype_tag_enum tag)
  {
    *(int*) nativeObj = (int) managedObj;
  }

  /// <summary>
  /// Same null-to-null and getProxy mapping as DockablePaneStateToProxy.
  /// </summary>
  internal static void DockablePaneStateToProxyCopy(Autodesk.Revit.UI.DockablePaneState pPublicObj, ref DockablePaneStateProxy pProxyObj)
  {
    if (pPublicObj == null)
      pProxyObj = null;
    else
      pProxyObj = pPublicObj.getProxy();
  }

  /// <summary>
  /// The accessibility helpers forward to the window-level implementation, treating the form view
  /// as a plain window.
  /// </summary>
  internal static unsafe int HitTestChild(CFormView* _This, int xLeft, int yTop, tagVARIANT* pvarChild) => AccessibleHitTest((CWnd*) _This, xLeft, yTop, pvarChild);

  internal static unsafe int GetChildRectangle(
    CFormView* _This,
    int* pxLeft,
    int* pyTop,
    int* pcxWidth,
    int* pcyHeight,
    tagVARIANT varChild)
  {
    // The four output pointers receive the child's position and size from the forwarded call.
    return AccessibleLocation((CWnd*) _This, varChild, pxLeft, pyTop, pcxWidth, pcyHeight);
  }

  internal static unsafe int GetChildName(CFormView* _This, tagVARIANT varChild, char** pszName) => GetAccessibleName((CWnd*) _This, varChild, pszName);

  internal static unsafe int GetChildDispatch(CFormView* _This, tagVARIANT varChild, IDispatch** ppdispChild) => GetAccessibleChild((CWnd*) _This, varChild, ppdispChild);

  /// <summary>
  /// Writes the child count and returns 0 in every case, the value COM uses for success.
  /// </summary>
  internal static unsafe int GetChildCount(CFormView* _This, int* pcountChildren)
  {
    *pcountChildren = GetAccessibleChildCount((CWnd*) _This);
    return 0;
  }

  /// <summary>
  /// Reinterprets the CRect as a tagRECT in place, without copying.
  /// </summary>
  internal static unsafe tagRECT* GetRectPointer(CRect* _This) => (tagRECT*) _This;

  internal static unsafe void delete(void* _This, void* ptr, ViewPlacement.__clr_placement_new_t placementTag)
  {
  }

  internal static unsafe void* AllocatePlacement(ulong cbSize, void* _Where, ViewPlacement.__clr_placement_new_t placementTag)
  {
    return _Where;
  }

  /// <summary>
  /// Starts with a null proxy that the core conversion fills before writing the native pane id.
  /// </summary>
  internal static unsafe void DockablePaneIdToNative(
    Autodesk.Revit.UI.DockablePaneId managedObj,
    DockablePaneId* nativeObj,
    AString* nullNotAllowedParamName,
    FunctionIdProxy functionIdProxy)
  {
    DockablePaneIdProxy pProxyObj = null;
    DockablePaneIdToNativeCore(managedObj, ref pProxyObj, nativeObj, nullNotAllowedParamName, functionIdProxy);
  }

  /// <summary>
  /// Compares through the cast to the public id type, so that type's equality operator decides
  /// nullness. A proxy of another type becomes null through the as cast.
  /// </summary>
  internal static void DockablePaneIdToProxy(Autodesk.Revit.UI.DockablePaneId pPublicObj, ref DockablePaneIdProxy pProxyObj)
  {
    if (pPublicObj == (Autodesk.Revit.UI.DockablePaneId) null)
      pProxyObj = null;
    else
      pProxyObj = (object) pPublicObj.getProxy() as DockablePaneIdProxy;
  }

  /// <summary>
  /// Delegates the null handling and the native write to the core routine.
  /// </summary>
  internal static unsafe void DockablePaneIdProxyToNative(
    ref DockablePaneIdProxy managedObj,
    DockablePaneId* nativeObj,
    ManagedProxyToNativeParameter convParam)
  {
    DockablePaneIdProxyToNativeCore(managedObj, nativeObj, convParam);
  }

  internal static void DockablePaneIdToProxyTagged(
    Autodesk.Revit.UI.DockablePaneId pPublicObj,
    ref DockablePaneIdProxy pProxyObj,
    _api_publictype_tag_commontype tag)
  {
    if (pPublicObj == (Autodesk.Revit.UI.DockablePaneId) null)
      pProxyObj = null;
    else
      pProxyObj = (object) pPublicObj.getProxy() as DockablePaneIdProxy;
  }

  /// <summary>
  /// The guid tag only selects the overload; the call is the same as the untagged version.
  /// </summary>
  internal static unsafe void DockablePaneIdProxyToNativeTagged(
    ref DockablePaneIdProxy managedObj,
    DockablePaneId* nativeObj,
    ManagedProxyToNativeParameter convParam,
    _api_proxytype_tag_guid tag)
  {
    DockablePaneIdProxyToNativeCore(managedObj, nativeObj, convParam);
  }

  /// <summary>
  /// Same mapping as DockablePaneIdToProxy.
  /// </summary>
  internal static void DockablePaneIdToProxyCopy(Autodesk.Revit.UI.DockablePaneId pPublicObj, ref DockablePaneIdProxy pProxyObj)
  {
    if (pPublicObj == (Autodesk.Revit.UI.DockablePaneId) null)
      pProxyObj = null;
    else
      pProxyObj = (object) pPublicObj.getProxy() as DockablePaneIdProxy;
  }

  internal static unsafe void delete(void* _This, void* ptr, PreviewPlacement.__clr_placement_new_t placementTag)
  {
  }

  internal static unsafe void* AllocatePlacement(ulong cbSize, void* _Where, PreviewPlacement.__clr_placement_new_t placementTag)
  {
    return _Where;
  }

  /// <summary>
  /// Maps each of the four public values to a fixed native code; for example, Vertical yields 1.
  /// Any other value, such as an integer cast to the enum, throws InternalException.
  /// </summary>
  internal static uint ConvertScrollbarVisibility(Autodesk.Revit.UI.ScrollbarVisibility scrollbarVisibility)
  {
    switch (scrollbarVisibility)
    {
      case Autodesk.Revit.UI.ScrollbarVisibility.None:
        return 4;
      case Autodesk.Revit.UI.ScrollbarVisibility.Horizontal:
        return 0;
      case Autodesk.Revit.UI.ScrollbarVisibility.Vertical:
        return 1;
      case Autodesk.Revit.UI.ScrollbarVisibility.Both:
        return 3;
      default:
        throw new Autodesk.Revit.Exceptions.InternalException(new FunctionId("F:\\Ship25.2\\2025_px64\\Source\\API\\RevitAPIUI\\Source\\APIPreviewControl.cpp", 86, "`anonymous-namespace'::convertTo"), "Invalid scrollbar visibility.");
    }
  }

  /// <summary>
  /// Destructs the dialog view and, when bit 1 of flags is set, frees a 2-byte block at its
  /// address.
  /// </summary>
  internal static unsafe void* DestroyDlgView(MFCDlgView* _This, uint flags)
  {
    DestructDlgView(_This);
    if (((int) flags & 1) != 0)
      delete((void*) _This, 2UL);
    return (void*) _This;
  }

  /// <summary>
  /// Starts with a null proxy that the core conversion fills before writing the native element id.
  /// </summary>
  internal static unsafe void ElementIdToNative(
    Autodesk.Revit.DB.ElementId managedObj,
    ElementId* nativeObj,
    AString* nullNotAllowedParamName,
    FunctionIdProxy functionIdProxy)
  {
    ElementIdProxy pProxyObj = null;
    ElementIdToNativeCore(managedObj, ref pProxyObj, nativeObj, nullNotAllowedParamName, functionIdProxy);
  }
}
