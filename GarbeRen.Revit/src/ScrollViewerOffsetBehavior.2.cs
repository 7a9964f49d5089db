/*
 * Gives a ScrollViewer a bindable horizontal offset through two attached properties. Setting
 * HorizontalOffset scrolls the viewer to that value. IsEnabled hooks ScrollChanged so that every
 * scroll writes the viewer's actual offset back into HorizontalOffset, which lets a two-way
 * binding both drive and follow the scroll position. The handlers are static, so one set of them
 * serves every viewer.
 */
using System.Windows;
using System.Windows.Controls;

namespace GarbeRen.Revit
{
    public class ScrollViewerOffsetBehavior
    {
        public static readonly DependencyProperty HorizontalOffsetProperty =
            DependencyProperty.RegisterAttached(
                "HorizontalOffset",
                typeof(double),
                typeof(ScrollViewerOffsetBehavior),
                new PropertyMetadata(0.0, OnHorizontalOffsetChanged));

        public static double GetHorizontalOffset(DependencyObject scrollViewer)
        {
            return (double)scrollViewer.GetValue(HorizontalOffsetProperty);
        }

        public static void SetHorizontalOffset(DependencyObject scrollViewer, double value)
        {
            scrollViewer.SetValue(HorizontalOffsetProperty, value);
        }

        /// <summary>
        /// Runs only when the stored value really changes. When the change comes from the
        /// ScrollChanged handler, the viewer is asked to move to the offset it already has. Targets
        /// that are not ScrollViewers are ignored.
        /// </summary>
        private static void OnHorizontalOffsetChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            if (d is ScrollViewer scrollViewer)
            {
                scrollViewer.ScrollToHorizontalOffset((double)e.NewValue);
            }
        }

        public static readonly DependencyProperty IsEnabledProperty =
            DependencyProperty.RegisterAttached(
                "IsEnabled",
                typeof(bool),
                typeof(ScrollViewerOffsetBehavior),
                new PropertyMetadata(false, OnIsEnabledChanged));

        public static bool GetIsEnabled(DependencyObject scrollViewer)
        {
            return (bool)scrollViewer.GetValue(IsEnabledProperty);
        }

        public static void SetIsEnabled(DependencyObject scrollViewer, bool value)
        {
            scrollViewer.SetValue(IsEnabledProperty, value);
        }

        /// <summary>
        /// WPF calls this only when the value actually changes, so setting true twice does not
        /// subscribe twice, and setting false removes the handler.
        /// </summary>
        private static void OnIsEnabledChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            if (d is ScrollViewer scrollViewer)
            {
                if ((bool)e.NewValue)
                    scrollViewer.ScrollChanged += ScrollViewer_ScrollChanged;
                else
                    scrollViewer.ScrollChanged -= ScrollViewer_ScrollChanged;
            }
        }

        private static void ScrollViewer_ScrollChanged(object sender, ScrollChangedEventArgs e)
        {
            if (sender is ScrollViewer scrollViewer)
            {
                SetHorizontalOffset(scrollViewer, scrollViewer.HorizontalOffset);
            }
        }
    }
}
