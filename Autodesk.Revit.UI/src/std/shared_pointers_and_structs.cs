/*
 * Declares fixed-size, native-layout structs with static helpers that destroy, transfer or move
 * native data through NativeMethods.
 */
#nullable enable
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;

[StructLayout(LayoutKind.Sequential, Size = 4)]
[NativeCppClass]
internal struct CalculatedParamId
{
  private int m_value;

  public static unsafe void NativeDestroy(CalculatedParamId* paramId)
  {
    NativeMethods.DestroyCalculatedParamId(paramId);
  }
}

[StructLayout(LayoutKind.Sequential, Size = 8)]
[NativeCppClass]
internal struct NativeDockablePaneIdHandle
{
  private long m_paneId;

  public static unsafe void TransferFrom(NativeDockablePaneIdHandle* target, NativeDockablePaneIdHandle* source)
  {
    if (target == null)
      return;
    long paneId = source->m_paneId;
    // Zeroing the source before writing the target hands ownership over, so only the target later
    // releases the pane id. A null target returns early and leaves the source untouched.
    source->m_paneId = 0L;
    target->m_paneId = paneId;
  }

  public static unsafe void ReleasePaneId(NativeDockablePaneIdHandle* handle)
  {
    long paneId = handle->m_paneId;
    // Zero means no pane id is held, so release is skipped. The field is reset either way, which
    // makes a second release harmless.
    if (paneId != 0L)
    {
      NativeMethods.DestroyDockablePaneId((void*) paneId);
      NativeMethods.Delete((void*) paneId, 16UL);
    }
    handle->m_paneId = 0L;
  }
}

namespace std
{
  namespace filesystem
  {
    [StructLayout(LayoutKind.Sequential, Size = 48)]
    [UnsafeValueType]
    [NativeCppClass]
    internal struct NativeStorageBlock
    {
      private long m_data;

      public static unsafe void MoveAssign(NativeStorageBlock* target, NativeStorageBlock* source)
      {
        // A null target makes the move a no-op and leaves the source unchanged.
        if (target != null)
          NativeMethods.MoveStorageBlock(target, source);
      }
    }
  }
}
