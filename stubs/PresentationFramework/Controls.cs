// Stand-in for the few types of WPF's PresentationFramework that GarbeRen.Common's non-window code
// (models, option rules, the queue) names, so that code runs under Mono, which has no WPF. Windows
// themselves are not provided: they cannot run here.
namespace System.Windows.Controls
{
    /// <summary>A check box: its data and tag, checked or not (EvalSelections reads a sender's DataContext and Tag).</summary>
    public class CheckBox
    {
        public object DataContext { get; set; }
        public object Tag { get; set; }
        public bool? IsChecked { get; set; }
    }
}

namespace System.Windows.Documents
{
    /// <summary>A sequence of fixed documents (a solve item's printed sheets).</summary>
    public class FixedDocumentSequence
    {
    }
}
