// Stand-in for WPF's ProgressBar and TextBlock (PresentationFramework), the named controls of the
// BP2LSA migration dialog, so that the command that opens it loads under Mono; nothing is drawn.
namespace System.Windows.Controls
{
    public class TextBlock : FrameworkElement
    {
        public string Text { get; set; }
    }

    public class ProgressBar : Control
    {
        public double Value { get; set; }
    }
}
