/*
 * A window that displays a FixedDocumentSequence given at construction. The document is stored in
 * the dependency property fds, and the window is its own DataContext so that XAML can bind to fds.
 */
using Microsoft.VisualBasic.CompilerServices;
using System.Windows;
using System.Windows.Documents;

namespace GarbeRen.Revit.Views;

public partial class xpsViewer : Window
{
    public xpsViewer(FixedDocumentSequence _fds)
    {
        InitializeComponent();
        fds = _fds;
        base.DataContext = this;
    }

    /// <summary>
    /// Registered without metadata, so the property defaults to null.
    /// </summary>
    public static readonly DependencyProperty fdsProperty = DependencyProperty.Register(nameof(fds), typeof(FixedDocumentSequence), typeof(xpsViewer));

    public FixedDocumentSequence fds
    {
        get
        {
            return (FixedDocumentSequence)(GetValue(fdsProperty));
        }
        set
        {
            SetValue(fdsProperty, value);
        }
    }
}
