// Stand-in for the Revit host's native types that 010's native layer (Module1*, std/, ATL/, c/) names:
// empty structs (used through pointers) and plain classes, so that those files compile.
#pragma warning disable CS0067, CS0649
namespace APIUIUnmanaged
{
    internal struct CustomOptionsPage
    {
    }
    internal struct DialogTemplate
    {
    }
}

namespace APIUnmanagedBoxes
{
    internal struct ccd
    {
    }
}

namespace ATL
{
    internal struct bra
    {
    }
    internal struct CAtlReleaseManagedClassFactories
    {
    }
    internal struct CAtlStringMgr
    {
    }
    /// <summary>
    /// The ATL CComBSTR wraps a single BSTR member, m_str. This stub holds nothing.
    /// </summary>
    internal struct CComBSTR
    {
    }
    /// <summary>
    /// The ATL CComCriticalSection holds a CRITICAL_SECTION, m_sec. This stub holds no lock.
    /// </summary>
    internal struct CComCriticalSection
    {
    }
    /// <summary>
    /// The ATL CComVariant derives from VARIANT, which holds a type tag and a value union. This
    /// stub holds neither.
    /// </summary>
    internal struct CComVariant
    {
    }
    internal struct CFileTimeSpan
    {
    }
    /// <summary>
    /// The ATL CHandle owns one Windows handle, m_h, and closes it when destroyed. This stub owns
    /// nothing.
    /// </summary>
    internal struct CHandle
    {
    }
    internal struct CNilStringData
    {
    }
    internal struct IAtlStringMgr
    {
    }
}

namespace ATL.ATLImplementationDetails
{
    internal struct CAtlStringMgrStaticInitializer
    {
    }
    internal struct CImageStaticInitializer
    {
    }
}

namespace ATL.CImage
{
    internal struct CInitGDIPlus
    {
    }
}


namespace DiscardedObjectsHospice
{
    internal struct CriticalBlock
    {
    }
}


namespace EventReturnCode
{
    internal class Enum
    {
    }
}

namespace FramePlacement
{
    internal class __clr_placement_new_t
    {
    }
}

namespace GTransformStack
{
    internal struct GTransformData
    {
    }
}

namespace Gdiplus
{
    internal struct GpPath
    {
    }
    internal struct GraphicsPath
    {
    }
}

/// <summary>
/// In C# an empty struct has a size of 1 byte. The Windows CRITICAL_SECTION holds the lock count,
/// recursion count, owning thread and spin count, so its size and layout differ from this stub.
/// </summary>
internal struct _RTL_CRITICAL_SECTION
    {
    }
    internal struct acj
    {
    }
    internal class AddInManagerUtils
    {
        public static dynamic getInstance() { return default; }
    }
    internal struct AddInManifest
    {
    }
    internal struct ADocument
    {
    }
    internal struct aft
    {
    }
    internal struct AFX_EXCEPTION_LINK
    {
    }
    /// <summary>
    /// The MFC AFX_MSGMAP points to its base class's map and to an array of message entries. This
    /// stub has no fields.
    /// </summary>
    internal struct AFX_MSGMAP
    {
    }
    internal struct ajb
    {
    }
    internal struct akb
    {
    }
    internal struct akc
    {
    }
    internal struct akd
    {
    }
    internal struct alo
    {
    }
    internal struct AObject
    {
    }
    internal struct APIDockableFrame
    {
    }
    internal struct APIDockableFrameManager
    {
    }
    internal struct APIDockablePaneData
    {
    }
    internal struct APIDockableView
    {
    }
    internal struct APIDropHandlerFirewall
    {
    }
    internal struct APIPickFilter
    {
    }
    internal class APIStatus
    {
        public static object None { get; set; }
    }
    internal struct ARuntimeClass
    {
    }
    internal struct AStringLessWithCase
    {
    }
    internal struct ATaskDialog
    {
    }
    internal struct ATaskDialogImpl
    {
    }
    internal struct ATaskDialogObserver
    {
    }
    internal struct ath
    {
    }
    internal struct awi
    {
    }
    internal struct awj
    {
    }
    internal struct awp
    {
    }
    internal struct axk
    {
    }
    internal struct ayu
    {
    }
    internal struct azl
    {
    }
    internal struct bcw
    {
    }
    internal struct bcz
    {
    }
    internal struct bll
    {
    }
    internal struct BlockTimer
    {
    }
    internal struct BlockTimerCondition
    {
    }
    internal struct bok
    {
    }
    internal struct bol
    {
    }
    internal struct CArchive
    {
    }
    internal struct cce
    {
    }
    internal struct CDataExchange
    {
    }
    internal struct CDialog
    {
    }
    internal struct cdu
    {
    }
    internal struct CDumpContext
    {
    }
    internal struct cfc
    {
    }
    internal struct CFormView
    {
    }
    internal struct cgd
    {
    }
    internal struct cge
    {
    }
    internal struct cho
    {
    }
    internal struct CObject
    {
    }
    internal struct CommandWithSGO
    {
    }
    /// <summary>
    /// The MFC CRect derives from RECT and so holds left, top, right and bottom. This stub has no
    /// fields.
    /// </summary>
    internal struct CRect
    {
    }
    /// <summary>
    /// The MFC CRuntimeClass holds a class name, an object size, a schema number and the creation
    /// and base-class links. Calls that read those fields through a pointer to this stub find
    /// nothing.
    /// </summary>
    internal struct CRuntimeClass
    {
    }
    internal struct CView
    {
    }
    /// <summary>
    /// The MFC CWnd holds the window handle m_hWnd. This stub has no fields.
    /// </summary>
    internal struct CWnd
    {
    }
    internal struct DBView
    {
    }
    internal struct DockablePaneInterop
    {
    }
    internal class DocTranslateUIUtil
    {
    }
    internal class du
    {
    }
    internal struct Editor
    {
    }
    internal class ElemAttribDialogUtil
    {
    }
    internal struct ElementIterationOptions
    {
    }
    internal struct ElemPick
    {
    }
    internal struct EoaType
    {
    }
    internal struct Err
    {
    }
    internal struct ExternalApplication
    {
    }
    internal struct ExternalCommand
    {
    }
    internal struct FieldLocation
    {
    }
    internal class FileOpenDialog
    {
        public FileOpenDialog(object a0) { }
    }
    internal struct fk
    {
    }
    internal struct fl
    {
    }
    internal struct ForbidDocumentChangeSetter
    {
    }
    internal struct gc
    {
    }
    internal struct gr
    {
    }
    internal struct GRepHolder
    {
    }
    internal class GTargetType
    {
        public static GTargetType Nothing { get; set; }
        public static GTargetType Element { get; set; }
        public static GTargetType PointOnElement { get; set; }
        public static GTargetType Edge { get; set; }
        public static GTargetType Face { get; set; }
        public static GTargetType LinkedElement { get; set; }
        public static GTargetType Subelement { get; set; }
    }
    internal struct GUIDvalue
    {
    }
    internal struct hs
    {
    }
    internal struct hu
    {
    }
    internal struct hv
    {
    }
    internal struct HwndSourceRoot
    {
    }
    internal struct IContextMenuCreatorInterfaceWrapperCreatorConstructor
    {
    }
    internal struct ICustomFieldEditPropertiesServerInterfaceWrapperCreatorConstructor
    {
    }
    internal class ICustomFieldPropertiesManagedWrapper : Autodesk.Revit.Proxy.DB.ICustomFieldPropertiesBase
    {
        public object getManagedICustomFieldProperties() { return default; }
    }
    internal class ICustomFieldPropertiesNativeWrapper : Autodesk.Revit.Proxy.DB.ICustomFieldPropertiesBase
    {
    }
    /// <summary>
    /// A COM IDispatch object starts with a pointer to its vtable. This stub has no fields.
    /// </summary>
    internal struct IDispatch
    {
    }
    internal struct IDropHandler
    {
    }
    internal struct IDuctFittingAndAccessoryPressureDropUIServerInterfaceWrapperCreatorConstructor
    {
    }
    internal struct IElectricalAnalyticalLoadCombinationUIServerInterfaceWrapperCreatorConstructor
    {
    }
    internal struct IElectricalAnalyticalLoadSetUIServerInterfaceWrapperCreatorConstructor
    {
    }
    internal class IExternalResourceUIServerInterfaceWrapperCreator
    {
        public static void create() { }
    }
    internal struct IExternalResourceUIServerInterfaceWrapperCreatorConstructor
    {
    }
    internal class IIFCEntityTreeUIServerInterfaceWrapperCreator
    {
        public static void create() { }
    }
    internal struct IIFCEntityTreeUIServerInterfaceWrapperCreatorConstructor
    {
    }
    internal class IMacroManagerUIServerInterfaceWrapperCreator
    {
        public static void create() { }
    }
    internal struct IMacroManagerUIServerInterfaceWrapperCreatorConstructor
    {
    }
    internal struct Int64Wrapper
    {
    }
    internal struct InteropHandle
    {
    }
    internal struct IParamDefExternalButtonUIProviderInterfaceWrapperCreatorConstructor
    {
    }
    internal class IPipeFittingAndAccessoryPressureDropUIServerInterfaceWrapperCreator
    {
        public static void create() { }
    }
    internal struct IPipeFittingAndAccessoryPressureDropUIServerInterfaceWrapperCreatorConstructor
    {
    }
    internal class IPlugInManagerUIServerInterfaceWrapperCreator
    {
        public static void create() { }
    }
    internal struct IPlugInManagerUIServerInterfaceWrapperCreatorConstructor
    {
    }
    internal struct IPostCommandHandler
    {
    }
    internal class IRevisionsOnSheetUIServerInterfaceWrapperCreator
    {
        public static void create() { }
    }
    internal struct IRevisionsOnSheetUIServerInterfaceWrapperCreatorConstructor
    {
    }
    internal struct ISiteLinkerUIServerInterfaceWrapperCreatorConstructor
    {
    }
    internal struct ISnappingServerInterfaceWrapperCreatorConstructor
    {
    }
    internal struct ITemporaryGraphicsHandlerInterfaceWrapperCreatorConstructor
    {
    }
    internal struct IViewSheetSetUIServerInterfaceWrapperCreatorConstructor
    {
    }
    internal struct KeyboardShortcut
    {
    }
    internal class LicensingUtils
    {
    }
    internal enum ManagedProxyToNativeOption { kDefault, kAllowNull }
    internal class ManagedProxyToNativeParameter
    {
        public ManagedProxyToNativeOption Option { get; set; }
        public string ArgName { get; set; }
    }
    internal enum ManagedToNativeOption { Default, AllowNull }
    internal class ManagedToNativeParameter
    {
        public ManagedToNativeOption Option { get; set; }
        public string ArgName { get; set; }
    }
    internal struct MFCDlgView
    {
    }
    internal struct MFCFormView
    {
    }
    internal struct mo
    {
    }
    internal struct MsgHookRoot
    {
    }
    internal struct NativeBlock011
    {
    }
    internal struct NativeBlock012
    {
    }
    internal struct NativeBlock014
    {
    }
    internal struct NativeBlock022
    {
    }
    internal struct NativeBlock061
    {
    }
    internal struct NativeBlock063
    {
    }
    internal struct NativeBlock065
    {
    }
    internal struct NativeBlock073
    {
    }
    internal struct NativeBlock102
    {
    }
    internal struct NativeBlock107
    {
    }
    internal struct NativeBlock112
    {
    }
    internal struct NativeBlock122
    {
    }
    internal struct NativeBlock126
    {
    }
    internal struct NativeBlock128
    {
    }
    internal struct NativeBlock130
    {
    }
    internal struct NativeBlock134
    {
    }
    internal struct NativeBlock139
    {
    }
    internal struct NativeContainer
    {
    }
    internal struct NativeForwardIterator
    {
    }
    internal struct NativeHandleRef
    {
    }
    internal struct NativePaneDataHandle
    {
    }
    internal struct NativeReverseIterator
    {
    }
    internal struct NodeValueAllocator
    {
    }
    internal class ObserverId
    {
    }
    internal struct Pick
    {
    }
    internal struct PickStatusManager
    {
    }
    internal struct placeAirTerminalOnDuctOptionHelper
    {
    }
    internal class PointCloudSnappingUtilities
    {
    }
    internal struct PointSnappingHelper
    {
    }
    internal struct PrivateReferenceCount
    {
    }
    internal class ProjectBrowserDataProvider
    {
    }
    internal struct ProviderDataRoot
    {
    }
    internal struct ProxyLink
    {
    }
    internal struct ProxyLinkHandle
    {
    }
    internal struct ProxyLinkSlot
    {
    }
    internal struct PublicAPIMapsInitializer
    {
    }
    internal class RecentFileProvider
    {
    }
    internal struct ReferenceCount
    {
    }
    internal struct RestrictDocumentChangeSetter
    {
    }
    internal struct ShowButtonHandlerBase
    {
    }
    internal struct SIMPrep
    {
    }
    internal struct SketchingProperties
    {
    }
    internal class SnapType
    {
    }
    internal struct SpecialParameterValue
    {
    }
    internal struct SubPick
    {
    }
    internal struct sx
    {
    }
    /// <summary>
    /// The Windows CREATESTRUCTW carries the creation parameters, instance, menu, parent, size,
    /// position, styles, window name and class name. This stub has no fields.
    /// </summary>
    internal struct tagCREATESTRUCTW
    {
    }
    internal struct ThreadSafeReferenceCount
    {
    }
    internal struct TransactionPhase
    {
    }
    internal class UIFrameworkServices
    {
        public static dynamic ExternalCommandHelper { get; set; }
    }
    internal struct UndoCommitPhaseCore
    {
    }
    internal struct vu
    {
    }
    internal struct wn
    {
    }
    internal struct wr
    {
    }
    internal struct wz
    {
    }
    internal struct xd
    {
    }
    internal struct xx
    {
    }
    internal struct zy
    {
    }

namespace InteropPlacement
{
    internal class __clr_placement_new_t
    {
    }
}

namespace Limits
{
    internal struct Extrema
    {
    }
}

namespace ManagerPlacement
{
    internal class __clr_placement_new_t
    {
    }
}

namespace NativeCore
{
    internal struct abt
    {
    }
    internal struct acg
    {
    }
    internal struct als
    {
    }
    internal struct aoc
    {
    }
    internal struct avs
    {
    }
    internal struct avt
    {
    }
    internal struct avu
    {
    }
    internal struct awo
    {
    }
    internal struct aww
    {
    }
    internal struct awz
    {
    }
    internal struct axv
    {
    }
    internal struct ayc
    {
    }
    internal struct ayq
    {
    }
    internal struct azu
    {
    }
    internal struct azx
    {
    }
    internal struct cbh
    {
    }
    internal struct cdg
    {
    }
    internal struct cdh
    {
    }
    internal struct cdi
    {
    }
    internal struct cdj
    {
    }
    internal struct cdl
    {
    }
    internal struct jc
    {
    }
    internal struct ju
    {
    }
    internal struct kg
    {
    }
    internal struct NodeAllocator
    {
    }
    internal struct NodeHolder
    {
    }
    internal struct OwnedSlot
    {
    }
    internal struct PaneSlot
    {
    }
    internal struct PaneSlotView
    {
    }
    internal struct RefCountedSlot
    {
    }
    internal struct ReleasableSlot
    {
    }
    internal struct ResourceSlot
    {
    }
    internal struct wl
    {
    }
    internal struct yr
    {
    }
    internal struct yv
    {
    }
}

namespace NativeHost
{
    internal class __clr_placement_new_t
    {
    }
    internal struct PostCommandHandler
    {
    }
}

namespace NativeStd
{
    internal struct _Container_base0
    {
    }
    internal class _Exact_args_t
    {
    }
    internal struct _Fake_allocator
    {
    }
    internal struct _Fake_proxy_ptr_impl
    {
    }
    internal struct _Iterator_base0
    {
    }
    internal struct _Iterator_base12
    {
    }
    internal struct _One_then_variadic_args_t
    {
    }
    internal struct _Zero_then_variadic_args_t
    {
    }
    internal struct abu
    {
    }
    internal struct ace
    {
    }
    internal struct ach
    {
    }
    internal struct aci
    {
    }
    internal struct acp
    {
    }
    internal struct adb
    {
    }
    internal struct adc
    {
    }
    internal struct ade
    {
    }
    internal struct adf
    {
    }
    internal struct adm
    {
    }
    internal struct ahm
    {
    }
    internal struct aho
    {
    }
    internal struct aje
    {
    }
    internal struct ake
    {
    }
    internal struct AllocatorRef
    {
    }
    internal struct AllocatorSource
    {
    }
    internal struct amu
    {
    }
    internal struct amx
    {
    }
    internal struct apa
    {
    }
    internal struct apd
    {
    }
    internal struct atr
    {
    }
    internal struct ats
    {
    }
    internal struct auc
    {
    }
    internal struct ava
    {
    }
    internal struct awx
    {
    }
    internal struct awy
    {
    }
    internal struct axa
    {
    }
    internal struct axj
    {
    }
    internal struct axq
    {
    }
    internal struct axr
    {
    }
    internal struct axz
    {
        internal struct _Bxty { }
    }
    internal struct aye
    {
    }
    internal struct ayf
    {
    }
    internal struct ayg
    {
    }
    internal struct ayw
    {
    }
    internal struct ayz
    {
    }
    internal struct aza
    {
    }
    internal struct azb
    {
    }
    internal struct azj
    {
    }
    internal struct azk
    {
    }
    internal struct azm
    {
    }
    internal struct azn
    {
    }
    internal struct azr
    {
    }
    internal struct azs
    {
    }
    internal struct azw
    {
    }
    internal struct azy
    {
    }
    internal struct baa
    {
    }
    internal struct bab
    {
    }
    internal struct bad
    {
    }
    internal struct bar
    {
    }
    internal struct ContainerStorage
    {
    }
    internal struct exception_ptr
    {
    }
    internal struct gd
    {
    }
    internal struct ge
    {
    }
    internal struct gf
    {
    }
    internal struct gg
    {
    }
    internal struct gk
    {
    }
    internal struct IteratorBase
    {
    }
    internal struct iy
    {
    }
    internal struct ja
    {
    }
    internal struct jr
    {
    }
    internal struct kh
    {
    }
    internal struct ListIterator
    {
    }
    internal struct lo
    {
    }
    internal struct lt
    {
    }
    internal struct mj
    {
    }
    internal struct mn
    {
    }
    internal struct mv
    {
    }
    internal struct na
    {
    }
    internal struct Node
    {
    }
    internal struct NodeBase
    {
    }
    internal struct NodeContainer
    {
    }
    internal struct NodeList
    {
    }
    internal struct PaneEntry
    {
    }
    internal struct PaneIdArgument
    {
    }
    internal struct PaneIdTuple
    {
    }
    internal struct piecewise_construct_t
    {
    }
    internal struct rx
    {
        internal struct _Bxty { }
    }
    internal struct sr
    {
    }
    internal struct ss
    {
    }
    internal struct TreeIterator
    {
    }
    internal struct yp
    {
    }
}

namespace NativeStd70
{
    internal struct akf
    {
    }
    internal struct aki
    {
    }
    internal struct atw
    {
    }
    internal struct atx
    {
    }
    internal struct ayr
    {
    }
    internal struct ays
    {
    }
    internal struct bcx
    {
    }
    internal struct bda
    {
    }
}


namespace NativeStd.filesystem
{
    internal struct path
    {
    }
}


namespace PanePlacement
{
    internal class __clr_placement_new_t
    {
    }
}

namespace PreviewPlacement
{
    internal class __clr_placement_new_t
    {
    }
}

namespace ProjectBrowserUtils
{
    internal struct SeletionOptions
    {
    }
}



namespace RevitAPIHelper
{
    internal static class NamespaceMarker { }  // 010 imports this namespace
}

namespace SlogData
{
    internal struct SessionID
    {
    }
}

namespace SlogRL
{
    internal struct DP
    {
    }
    internal struct Read
    {
    }
}


namespace ViewPlacement
{
    internal class __clr_placement_new_t
    {
    }
}

namespace ab
{
    internal class __clr_placement_new_t
    {
    }
}

namespace ac
{
    internal class __clr_placement_new_t
    {
    }
}

namespace ae
{
    internal struct APITaskDialogWrapper
    {
    }
}

namespace ah
{
    internal class __clr_placement_new_t
    {
    }
}

namespace ai
{
    internal class __clr_placement_new_t
    {
    }
}

namespace am
{
    internal class __clr_placement_new_t
    {
    }
}

namespace at
{
    internal class __clr_placement_new_t
    {
    }
}

namespace au
{
    internal class __clr_placement_new_t
    {
    }
}

namespace autodesk.Revit.UI.Macros
{
    internal static class NamespaceMarker { }  // 010 imports this namespace
}

namespace aw
{
    internal class __clr_placement_new_t
    {
    }
}

namespace az
{
    internal class __clr_placement_new_t
    {
    }
}

namespace ba
{
    internal class __clr_placement_new_t
    {
    }
}

namespace bb
{
    internal class __clr_placement_new_t
    {
    }
}

namespace bg
{
    internal class __clr_placement_new_t
    {
    }
}

namespace bi
{
    internal class __clr_placement_new_t
    {
    }
}

namespace bk
{
    internal class __clr_placement_new_t
    {
    }
}

namespace bp
{
    internal class __clr_placement_new_t
    {
    }
}

namespace bt
{
    internal class __clr_placement_new_t
    {
    }
}

namespace bx
{
    internal class __clr_placement_new_t
    {
    }
}

namespace bz
{
    internal class __clr_placement_new_t
    {
    }
}

namespace c
{
    internal struct LanguageSupport
    {
    }
    internal class Progress
    {
        public static global::c.Progress NotStarted { get; set; }
    }
    internal class ThisModule
    {
    }
}

namespace crs
{
    internal struct aan
    {
    }
    internal struct cdj
    {
    }
    internal struct cdl
    {
    }
    internal struct cdo
    {
    }
    internal struct cdt
    {
    }
    internal struct cdw
    {
    }
    internal struct yr
    {
    }
}

namespace crs_impl
{
    internal struct avq
    {
    }
    internal struct hf
    {
    }
}

namespace d.__l2
{
    internal struct bjw
    {
    }
}

namespace j
{
    internal class __clr_placement_new_t
    {
    }
}

namespace k
{
    internal class __clr_placement_new_t
    {
    }
}

namespace m
{
    internal class __clr_placement_new_t
    {
    }
}

namespace std
{
    internal struct ahm
    {
    }
    internal struct aho
    {
    }
    internal struct ayz
    {
    }
    internal struct aza
    {
    }
    internal struct azw
    {
    }
    internal struct ccl
    {
    }
    internal struct ccm
    {
    }
    internal struct cdk
    {
    }
    internal struct cdn
    {
    }
    internal struct cdp
    {
    }
    internal struct cdq
    {
    }
    internal struct cdr
    {
    }
    internal struct cds
    {
    }
    internal struct cdx
    {
    }
    internal struct cee
    {
    }
    internal struct mg
    {
    }
    internal struct mj
    {
    }
    internal struct NativeReverseIterator
    {
    }
    internal struct piecewise_construct_t
    {
    }
}

namespace std70
{
    internal struct NativeForwardIterator
    {
    }
}

namespace std.chrono
{
    internal struct avo
    {
    }
    internal struct btz
    {
    }
}

// Windows and host structs the native layer passes by pointer.
internal struct APropertySheet { }
/// <summary>
/// The OLE VARIANT holds a type tag and a value union. This stub is empty, and its 1-byte size does
/// not match the native layout.
/// </summary>
internal struct tagVARIANT { }
/// <summary>
/// The Windows RECT holds left, top, right and bottom. This stub has no fields.
/// </summary>
internal struct tagRECT { }
/// <summary>
/// Under STRICT, Windows declares HWND__ with a single unused int, only to make window handles a
/// distinct type. This stub is empty.
/// </summary>
internal struct HWND__ { }
internal struct DisplayingOptionsDialogEventArgs { }
internal struct EditorInteractionType
{
    internal enum Enum { Dismiss, KeepAlive }
}
internal struct ExternalEvent { }
