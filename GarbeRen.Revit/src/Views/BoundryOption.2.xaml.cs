/*
 * Code-behind for a WPF window whose constructor only loads its XAML-defined layout.
 */
using System.Runtime.CompilerServices;
using System.Windows;
using System.Windows.Controls;
using Microsoft.VisualBasic.CompilerServices;

namespace GarbeRen.Revit.Views
{
    [DesignerGenerated]
    public partial class BoundryOption : Window
    {
        public BoundryOption()
        {
            // This call is required by the designer.
            this.InitializeComponent();
        }
    }
}
