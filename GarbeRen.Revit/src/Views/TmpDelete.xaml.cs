/*
 * Window that only loads its XAML-defined content and has no logic of its own.
 */
using System.Windows;
using System.Windows.Controls;
using System.Windows.Interop;

namespace GarbeRen.Revit.Views
{
    /// <summary>
    /// Interaction logic for TmpDelete.xaml
    /// </summary>
    public partial class TmpDelete : Window
    {
        public TmpDelete()
        {
            InitializeComponent();
        }
    }
}
