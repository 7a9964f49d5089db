/*
 * Code-behind for a window that only loads its XAML layout.
 */
using System.Windows;

namespace GarbeRen.Revit.Views;

public partial class BoundryOption : Window
{
    #region Init

    public BoundryOption()
    {
        InitializeComponent();
    }

    #endregion Init
}
