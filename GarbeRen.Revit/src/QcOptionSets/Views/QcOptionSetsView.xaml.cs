/*
 * A WPF user control whose code-behind only loads its markup.
 */
using System.Windows.Controls;

namespace GarbeRen.Revit.QcOptionSets.Views
{
  public partial class QcOptionSetsView : UserControl
  {
    public QcOptionSetsView()
    {
      InitializeComponent();
    }
  }
}
