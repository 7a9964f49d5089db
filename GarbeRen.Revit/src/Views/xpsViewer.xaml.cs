/*
 * Displays a FixedDocumentSequence passed in at construction. It is stored in the fds dependency
 * property, and the window is its own data context so that XAML bindings can reach fds.
 */
using System.Windows;
using System.Windows.Controls;
using System.Windows.Documents;

namespace GarbeRen.Revit.Views
{
    /// <summary>
    /// Interaction logic for xpsViewer.xaml
    /// </summary>
    public partial class xpsViewer : Window
    {

        public xpsViewer(FixedDocumentSequence _fds)
        {
            InitializeComponent();
            fds = _fds;
            DataContext = this;
        }

        /// <summary>
        /// The property is registered without metadata, so it defaults to null, and replacing it
        /// later still notifies bindings.
        /// </summary>
        public static readonly DependencyProperty fdsProperty = DependencyProperty.Register("fds", typeof(FixedDocumentSequence), typeof(xpsViewer));

        public FixedDocumentSequence fds
        {
            get { return (FixedDocumentSequence)GetValue(fdsProperty); }
            set { SetValue(fdsProperty, value); }
        }

    }

   
}
