using System;
using System.Windows.Controls;

namespace GarbeRen.Revit.Helpers
{
    /// <summary>
    /// Shared helpers for WPF focus in Revit add-ins.
    /// </summary>
    public static class WpfFocusHelper
    {
        /// <summary>
        /// Sets keyboard focus to the first TabItem in the given TabControl.
        /// Deferred to the Dispatcher so it runs AFTER the window has been
        /// loaded and the item containers exist — otherwise
        /// ContainerFromIndex returns null.
        /// </summary>
        public static void FocusFirstTabItem(TabControl tabControl)
        {
            Logger.LogDebug($"{nameof(WpfFocusHelper)}.{nameof(FocusFirstTabItem)}");
            // Loaded priority runs after layout and the Loaded pass, when the item containers have
            // been generated.
            tabControl.Dispatcher.BeginInvoke(new Action(() => {
                var container = tabControl.ItemContainerGenerator.ContainerFromIndex(0) as TabItem;
                if (container != null) {
                    container.Focus();
                } else {
                    // With no container, for example an empty TabControl, focus goes to the
                    // control itself.
                    tabControl.Focus();
                }
            }), System.Windows.Threading.DispatcherPriority.Loaded);
        }
    }
}
