namespace GarbeRen.Revit.QcOptionSets.Views;

using System.Windows.Controls;
// note: there aren't really any situations where X:Name is truly needed outside of the xaml + xaml.cs
// it's almost exclusively used to either:
//      1. get a handle on an object in xaml.cs (x:Name is the same as in xaml as casted as property)
//      2. build an instance of the xaml in code ...
//              var myControl = new MyControl();                    // constructing an object of a xaml component (x:Name == 'myControl')
//              var parent = (MyControlParent) myControl.Parent;    // casting the parent of the xaml to the expected parent type
public partial class QcOptionSetsView : UserControl
{
    /// <summary>
    /// Behaviour lives in the view model; this file only loads the xaml.
    /// </summary>
    public QcOptionSetsView()
    {
        InitializeComponent();
    }
}
