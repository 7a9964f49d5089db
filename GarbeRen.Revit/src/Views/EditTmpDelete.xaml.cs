/*
 * A window that only loads its XAML content and has no logic of its own.
 */
using System.Windows;
using System.Windows.Controls;

namespace GarbeRen.Revit.Views
{
    public partial class TmpDelete : Window
    {
        public TmpDelete()
        {
            InitializeComponent();
        }
    }
}
