using System;
using System.Diagnostics;
using System.Windows;
using System.Windows.Interop;

namespace GarbeRen.Revit;

/// <summary>
/// The options bar under Revit's ribbon where the add-in shows the controls of a running tool
/// (edit linked project, scope box partial preview): one bar, showing one control at a time, kept
/// in front of Revit's main window.
/// </summary>
public static class RibbonController
{
    private static Window bar;

    /// <summary>Shows the control in the bar, in place of whatever it showed.</summary>
    public static void ShowOptionsBar(FrameworkElement content)
    {
        Logger.LogDebug($"{nameof(RibbonController)}.{nameof(ShowOptionsBar)}");
        if (bar == null)
        {
            bar = new Window
            {
                Title = "GarbeRen",
                WindowStyle = WindowStyle.ToolWindow,
                ResizeMode = ResizeMode.NoResize,
                SizeToContent = SizeToContent.WidthAndHeight,
                ShowInTaskbar = false,
                WindowStartupLocation = WindowStartupLocation.CenterOwner
            };
            new WindowInteropHelper(bar).Owner = Process.GetCurrentProcess().MainWindowHandle;
            // Closing the bar's window only hides it; the tool is ended by its own commands.
            bar.Closing += (s, e) => { e.Cancel = true; HideOptionsBar(); };
        }
        bar.Content = content;
        bar.Show();
    }

    /// <summary>Takes the control out of the bar and hides it; nothing happens when it is not shown.</summary>
    public static void HideOptionsBar()
    {
        Logger.LogDebug($"{nameof(RibbonController)}.{nameof(HideOptionsBar)}");
        if (bar == null) return;
        bar.Content = null;
        bar.Hide();
    }
}
