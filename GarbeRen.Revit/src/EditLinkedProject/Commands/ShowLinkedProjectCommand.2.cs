/*
 * Shows and hides the options bar for editing a linked project. ShowOptBar builds a view model
 * from the application and document, wraps it in a view and hands it to RibbonController, while
 * HideOptBar only asks RibbonController to hide the bar.
 */
using Autodesk.Revit.Attributes;
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;
using GarbeRen.Revit.EditLinkedProject.ViewModels;
using GarbeRen.Revit.EditLinkedProject.Views;
using GarbeRen.Revit.Views.Utils;

namespace GarbeRen.Revit.EditLinkedProject.Commands
{
    [Transaction(TransactionMode.Manual)]

    public class ShowLinkedProjectCommand
    {
        public void HideOptBar()
        {
            Logger.LogInfo($"{nameof(ShowLinkedProjectCommand)}.{nameof(HideOptBar)}");
            RibbonController.HideOptionsBar();
        }

        public void ShowOptBar(UIApplication ui, Autodesk.Revit.DB.Document doc)
        {
            Logger.LogInfo($"{nameof(ShowLinkedProjectCommand)}.{nameof(ShowOptBar)}");

            // The view model reads the current edit session in its constructor, so the session
            // must be set before this call.
            EditLinkedProjectViewModel viewModel = new(ui, doc);

            EditLinkedProjectView view = new(viewModel);

            RibbonController.ShowOptionsBar(view);
        }
    }
}
