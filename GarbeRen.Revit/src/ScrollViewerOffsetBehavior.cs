/*
 * Attached properties that mirror a ScrollViewer's horizontal scroll position in both directions.
 * Setting HorizontalOffset scrolls the viewer to that value. While IsEnabled is true, a
 * ScrollChanged handler writes the viewer's current offset back into the property, so a binding on
 * it can both follow and drive the position. Targets that are not ScrollViewers are ignored.
 */
using Microsoft.VisualBasic;
using System.Windows;
using System.Windows.Controls;

namespace GarbeRen.Revit
{
    public class ScrollViewerOffsetBehavior
    {
        public static readonly DependencyProperty HorizontalOffsetProperty =
            DependencyProperty.RegisterAttached("HorizontalOffset", typeof(double), typeof(ScrollViewerOffsetBehavior),
                new PropertyMetadata(0.0, OnHorizontalOffsetChanged));

        public static readonly DependencyProperty IsEnabledProperty =
            DependencyProperty.RegisterAttached("IsEnabled", typeof(bool), typeof(ScrollViewerOffsetBehavior),
                new PropertyMetadata(false, OnIsEnabledChanged));

        public static double GetHorizontalOffset(DependencyObject scrollViewer)
        {
            return (double)scrollViewer.GetValue(HorizontalOffsetProperty);
        }

        public static void SetHorizontalOffset(DependencyObject scrollViewer, double value)
        {
            scrollViewer.SetValue(HorizontalOffsetProperty, value);
        }

        private static void OnHorizontalOffsetChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            if (d is ScrollViewer scrollViewer)
            {
                scrollViewer.ScrollToHorizontalOffset((double)e.NewValue);
            }
        }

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
        /// attach the handler twice, and false detaches it again.
        /// </summary>
        private static void OnIsEnabledChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            if (d is ScrollViewer scrollViewer)
            {
                if ((bool)e.NewValue)
                {
                    scrollViewer.ScrollChanged += ScrollViewer_ScrollChanged;
                }
                else
                {
                    scrollViewer.ScrollChanged -= ScrollViewer_ScrollChanged;
                }
            }
        }

        private static void ScrollViewer_ScrollChanged(object sender, ScrollChangedEventArgs e)
        {
            if (sender is ScrollViewer scrollViewer)
            {
                // Writing back the offset just scrolled to triggers OnHorizontalOffsetChanged,
                // which scrolls to that same offset, so no further scroll change follows.
                SetHorizontalOffset(scrollViewer, scrollViewer.HorizontalOffset);
            }
        }
    }
}
