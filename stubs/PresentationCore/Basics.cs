// Stand-in for System.Windows.UIElement, Visibility and RoutedEventArgs of WPF's PresentationCore,
// which the Revit add-in's panes and windows name: an element's visibility, IsVisible and Focus (nothing
// is shown and nothing takes the focus here), a grid column's visibility, and the tree check handlers, which the handlers call
// with no event.
namespace System.Windows
{
    public enum Visibility : byte { Visible = 0, Hidden = 1, Collapsed = 2 }
    public enum SizeToContent { Manual, Width, Height, WidthAndHeight }

    public class RoutedEventArgs : EventArgs { }

    public class UIElement : DependencyObject
    {
        public Visibility Visibility { get; set; }
        public bool IsEnabled { get; set; } = true;
        /// <summary>True only while the element is shown: never here.</summary>
        public bool IsVisible => false;
        public bool Focus() => false;
    }
}
