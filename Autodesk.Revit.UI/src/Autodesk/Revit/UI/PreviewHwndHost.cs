using System;
using System.Runtime.InteropServices;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Interop;
using Autodesk.Revit.DB;
using static Module1;

namespace Autodesk.Revit.UI
{
  /*
  * PreviewHwndHost
  * wraps MFC calls for a View preview
  */
  partial class PreviewHwndHost : HwndHost
  {
    protected override void DestroyWindowCore(HandleRef hwnd)
    {
      destroyHwndWindow();
    }

    internal void destroyHwndWindow()
    {
      unsafe
      {
        // Need to delete the MFCView if the call to ViewPreviewControl.Dispose was skipped
        // like when a view was in preview and then closed with Alt+F4
        // If the view was properly closed, Dispose has done the deletiion, and the vpCtrl would
        // be nullptr, as well as m_vpCtrlDocView.
        MFCDlgView* vpCtrl = nyi();
        // The native view is torn down here only when it is still present and nyl accepts it. A
        // normal Dispose has already deleted it and left nothing to clean up.
        if (vpCtrl != null && nyl(vpCtrl))
        {
          nyk(vpCtrl);
          nyj(vpCtrl);
          // nyk and nyj run before the memory is released, because they still use the object.
          delete((void*)vpCtrl, 2ul);
        }
        // The host window is destroyed on every path, whether or not a preview view existed.
        DestroyWindow(m_hwndHost.ToInt64());
      }
      // Keeps this host alive until the native calls that use its fields have finished.
      GC.KeepAlive(this);
    }

    private unsafe ADocument* m_pADocument;

    internal IntPtr getHwndHost()
    {
      return m_hwndHost;
    }

    // Member variables
    private ScrollbarVisibility m_scrollbarVisibility;
    private ElementId m_viewId;

    internal ScrollbarVisibility ScrollbarVisibility
    {
      get { return m_scrollbarVisibility; }
      set { m_scrollbarVisibility = value; }
    }

    private IntPtr m_hwndHost;
  }
}
