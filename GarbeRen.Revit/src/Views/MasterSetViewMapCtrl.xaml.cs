/*
 * WPF user control whose content comes entirely from its paired XAML markup.
 */
using System.Windows.Controls;

namespace GarbeRen.Revit.Views;

public partial class MasterSetViewMapCtrl : UserControl
{
    /// <summary>
    /// InitializeComponent loads that markup; without it the control renders empty.
    /// </summary>
    public MasterSetViewMapCtrl() => InitializeComponent();
}
