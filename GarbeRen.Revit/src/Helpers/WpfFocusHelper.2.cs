using System.Windows.Controls;
using Microsoft.VisualBasic.CompilerServices;

namespace GarbeRen.Revit.Helpers
{
    [StandardModule]
    public sealed class WpfFocusHelper
    {
        /// <summary>
        /// Focuses the first TabItem header in the supplied TabControl, or the
        /// TabControl itself when no item container exists yet.
        /// The focus change is queued at Loaded priority.
        /// </summary>
        public static void FocusFirstTabItem(System.Windows.Controls.TabControl tabControl)
        {
            Logger.LogDebug($"{nameof(WpfFocusHelper)}.{nameof(FocusFirstTabItem)}");

            // Deferred to Loaded priority so item containers have been generated before
            // ContainerFromIndex is asked.
            tabControl.Dispatcher.BeginInvoke(System.Windows.Threading.DispatcherPriority.Loaded, (System.Delegate)(() =>
            {
                // Returns null when there are no items or the container is not generated yet;
                // focus then falls back to the TabControl.
                var tabItem = tabControl.ItemContainerGenerator.ContainerFromIndex(0) as TabItem;
                if (tabItem is not null)
                    tabItem.Focus();
                else
                {
                    tabControl.Focus();
                }
            }));
        }
    }

}
