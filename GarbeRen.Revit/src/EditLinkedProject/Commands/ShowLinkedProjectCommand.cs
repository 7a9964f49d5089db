/*
 * Shows and hides the Revit options bar that holds the linked-project edit controls. ShowOptBar
 * wraps a view model, built from the current session state, in the view and hands it to
 * RibbonController; HideOptBar removes the bar.
 */
using GarbeRen.Revit.EditLinkedProject.ViewModels;
using GarbeRen.Revit.EditLinkedProject.Views;

namespace GarbeRen.Revit.EditLinkedProject.Commands;

[Autodesk.Revit.Attributes.Transaction(Autodesk.Revit.Attributes.TransactionMode.Manual)]
public class ShowLinkedProjectCommand
{
    public ShowLinkedProjectCommand()
    {
    }

    public void HideOptBar()
    {
        Logger.LogInfo(nameof(ShowLinkedProjectCommand) + "." + nameof(HideOptBar));
        RibbonController.HideOptionsBar();
    }

    public void ShowOptBar(Autodesk.Revit.UI.UIApplication ui, Autodesk.Revit.DB.Document doc)
    {
        Logger.LogInfo(nameof(ShowLinkedProjectCommand) + "." + nameof(ShowOptBar));

        var viewModel = new EditLinkedProjectViewModel(ui, doc);
        var uc = new EditLinkedProjectView(viewModel);

        RibbonController.ShowOptionsBar(uc);
    }
}
