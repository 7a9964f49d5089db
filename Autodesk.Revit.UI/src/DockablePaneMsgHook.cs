/*
 * Hooks an HwndSource so the pane claims all keyboard input and its WPF root element follows each
 * window resize. The constructor adds the hook delegate held in a field; detach removes that same
 * delegate and clears both fields.
 */
using System;
using System.Windows;
using System.Windows.Interop;

/// <summary>
/// Implement a class to allow a Dockable pane, embedded with a Wpf2 element, to resize properly.
/// </summary>
internal class DockablePaneMsgHook
{
  private HwndSource m_source;
  private HwndSourceHook m_hook;

  public DockablePaneMsgHook(HwndSource source)
  {
    m_source = source;
    m_hook = this.HookProc;
    m_source.AddHook(this.m_hook);
    GC.KeepAlive(this);
  }

  public void detach()
  {
    m_source.RemoveHook(m_hook);
    m_hook = null;
    m_source = null;
  }

  public IntPtr HookProc(IntPtr hwnd, int msg, IntPtr wParam, IntPtr lParam, ref bool handled)
  {
    const int WM_SIZE = 0x0005;

    if (msg == 135 /*WM_GETDLGCODE*/)
    {
      // Value 4 (DLGC_WANTALLKEYS)
      handled = true;
      IntPtr hgc = new IntPtr(4);
      GC.KeepAlive(this);
      return hgc;
    }

    if (msg == WM_SIZE)
    {
      FrameworkElement wpf2Element = m_source.RootVisual as FrameworkElement;
      if (wpf2Element != null)
      {
        // WM_SIZE packs the client width in the low 16 bits of lParam and the height in the high
        // 16 bits; each half passes through nwp before assignment.
        wpf2Element.Width = Module1.nwp((ushort)lParam.ToInt32());
        wpf2Element.Height = Module1.nwp((ushort)(lParam.ToInt32() >> 16));
      }
    }
    GC.KeepAlive(this);
    return IntPtr.Zero;
  }
}
