// Stand-in for the few types of WPF's PresentationFramework that GarbeRen.Common's non-window code
// (models, option rules, the queue, the licence tools), the dispatch window's fields, the AutoCAD
// side's models and the base types of the Revit add-in's window fields (Page, StackPanel) name, so that code runs under Mono, which has no WPF. Nothing is drawn: a window here
// cannot be shown, and ShowDialog says so.
namespace System.Windows
{
    public class FrameworkElement : UIElement
    {
        public object DataContext { get; set; }
        public object Tag { get; set; }
    }

    /// <summary>Property metadata with a change callback, as the AutoCAD side's models register it, and a coerce callback, as the Revit add-in's Detail Browser view model does.</summary>
    public class FrameworkPropertyMetadata : PropertyMetadata
    {
        public FrameworkPropertyMetadata() { }
        public FrameworkPropertyMetadata(object defaultValue) : base(defaultValue) { }
        public FrameworkPropertyMetadata(PropertyChangedCallback propertyChangedCallback) : base(propertyChangedCallback) { }
        public FrameworkPropertyMetadata(PropertyChangedCallback propertyChangedCallback, CoerceValueCallback coerceValueCallback) : base(propertyChangedCallback) { CoerceValueCallback = coerceValueCallback; }
    }

    public class Window : Controls.ContentControl
    {
        public string Title { get; set; }
        public WindowStyle WindowStyle { get; set; }
        public ResizeMode ResizeMode { get; set; }
        public SizeToContent SizeToContent { get; set; }
        public bool ShowInTaskbar { get; set; }
        public WindowStartupLocation WindowStartupLocation { get; set; }
        /// <summary>The Detail Browser's handler minimizes its window before Revit shows what it asked for.</summary>
        public WindowState WindowState { get; set; }
        public event ComponentModel.CancelEventHandler Closing;

        public bool? ShowDialog() => throw new InvalidOperationException("WPF windows cannot be shown here.");
        /// <summary>A plain window filled in code (the Revit add-in's options bar) shows nothing; a window of its own markup cannot be shown.</summary>
        public void Show() { if (GetType() != typeof(Window)) throw new InvalidOperationException("WPF windows cannot be shown here."); }
        public void Close() { }
        public void Hide() { }
    }

    public enum WindowStyle { None, SingleBorderWindow, ThreeDBorderWindow, ToolWindow }
    public enum ResizeMode { NoResize, CanMinimize, CanResize, CanResizeWithGrip }
    public enum WindowStartupLocation { Manual, CenterScreen, CenterOwner }
}

namespace System.Windows.Controls
{
    public class Control : FrameworkElement { }

    public class ContentControl : Control
    {
        public object Content { get; set; }
    }

    public class UserControl : ContentControl { }

    public class Panel : FrameworkElement { }

    public class StackPanel : Panel { }

    /// <summary>A named field of the solved-project preview, which the solve handler's job code names.</summary>
    public class Grid : Panel { }

    /// <summary>The base of the Revit add-in's dockable Options Palette, a field of its application class.</summary>
    public class Page : FrameworkElement { }

    // Named fields of the Revit add-in's dockable panes, which its start registers, and the option tree fields of
    // 008's option picker (ucSelectOptions), a property of the multifamily unit view model.
    public class ItemsControl : Control
    {
        public Collections.IEnumerable ItemsSource { get; set; }
    }

    /// <summary>The item the user selected in the tree (the test host selects it).</summary>
    public class TreeView : ItemsControl
    {
        public object SelectedItem { get; set; }
    }

    public class ComboBox : ItemsControl { }
    public class ListBox : ItemsControl { }
}

namespace System.Windows.Controls.Primitives
{
    public class ButtonBase : ContentControl { }

    public class ToggleButton : ButtonBase
    {
        public bool? IsChecked { get; set; }
    }
}

namespace System.Windows.Controls
{
    public class CheckBox : Primitives.ToggleButton { }
    public class RadioButton : Primitives.ToggleButton { }
}

namespace System.Windows.Interop
{
    public sealed class WindowInteropHelper
    {
        public WindowInteropHelper(Window window) { }
        public IntPtr Owner { get; set; }
    }
}

namespace System.Windows.Documents
{
    /// <summary>A sequence of fixed documents (a solve item's printed sheets).</summary>
    public class FixedDocumentSequence
    {
    }
}

namespace System.Windows
{
    public enum WindowState { Normal = 0, Minimized = 1, Maximized = 2 }
    public enum MessageBoxButton { OK = 0, OKCancel = 1, YesNoCancel = 3, YesNo = 4 }
    public enum MessageBoxImage { None = 0, Hand = 16, Error = 16, Stop = 16, Question = 32, Exclamation = 48, Warning = 48, Asterisk = 64, Information = 64 }
    public enum MessageBoxResult { None = 0, OK = 1, Cancel = 2, Yes = 6, No = 7 }

    /// <summary>No message box can be shown here: Show traces the text (category "WPF message box"), then throws, carrying it.</summary>
    public static class MessageBox
    {
        public static MessageBoxResult Show(string messageBoxText)
        {
            Diagnostics.Trace.WriteLine(messageBoxText, "WPF message box");
            throw new InvalidOperationException("WPF message boxes cannot be shown here: " + messageBoxText);
        }

        public static MessageBoxResult Show(string messageBoxText, string caption, MessageBoxButton button, MessageBoxImage icon) =>
            Show(messageBoxText);

        public static MessageBoxResult Show(string messageBoxText, string caption, MessageBoxButton button) => Show(messageBoxText);
    }
}

namespace System.Windows.Markup
{
    /// <summary>What the markup compiler's generated code implements to hook up events in styles.</summary>
    public interface IStyleConnector
    {
        void Connect(int connectionId, object target);
    }
}
