/*
 * Code-behind for the options-bar panel. It sets the view model as DataContext so the markup's
 * bindings resolve against its commands.
 */
using GarbeRen.Revit.EditLinkedProject.ViewModels;

namespace GarbeRen.Revit.EditLinkedProject.Views;

[Microsoft.VisualBasic.CompilerServices.DesignerGenerated()]
public partial class EditLinkedProjectView : System.Windows.Controls.StackPanel
{
    public EditLinkedProjectView(EditLinkedProjectViewModel viewModel)
    {
        InitializeComponent();
        DataContext = viewModel;
    }
}
