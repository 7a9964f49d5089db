/*
 * Handles requests from the review detail associations window inside a Revit external event,
 * acting on the window held by ExtApp and on its view model. OK calls RemoveSelElements with false
 * and then closes the window. Cancel only closes it. The select and show requests pass
 * tabSelection to the view model, and the window is minimized before showing. Errors are logged.
 */
using System;
using System.Windows;
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;
using GarbeRen.Revit.ViewModels;
using GarbeRen.Revit.Views;

namespace GarbeRen.Revit;

public class ReviewDetailAssociationsHandler : IExternalEventHandler
{
    public ReviewDetailAssociationsRequest request;
    public string tabSelection;

    public ReviewDetailAssociationsHandler() { }

    public void Execute(UIApplication app)
    {
        Logger.LogInfo($"{nameof(ReviewDetailAssociationsHandler)}.{request.ToString()}");
        ReviewDetailAssociations rdaForm = ExtApp.thisApp.ReviewDetailAssociations;
        // The as cast leaves viewModel null when DataContext is another type. The OK, select and
        // show cases would then throw, and the catch would log the error.
        ReviewDetailAssociationsViewModel viewModel = rdaForm.DataContext as ReviewDetailAssociationsViewModel;
        try
        {
            switch (request)
            {
                case ReviewDetailAssociationsRequest.OK:
                    viewModel.RemoveSelElements(false);
                    rdaForm.Close();
                    break;
                case ReviewDetailAssociationsRequest.Cancel:
                    rdaForm.Close();
                    break;
                case ReviewDetailAssociationsRequest.SelectItem:
                    viewModel.SelectElements(tabSelection);
                    break;
                case ReviewDetailAssociationsRequest.ShowItem:
                    // Minimizing first keeps the window from covering Revit's view while the
                    // elements are shown.
                    rdaForm.WindowState = WindowState.Minimized;
                    viewModel.ShowElements(tabSelection);
                    break;
            }
        }
        catch (Exception ex)
        {
            Logger.LogCritical($"Error in {nameof(ReviewDetailAssociationsHandler)}.{nameof(Execute)}", ex);
        }
    }

    public string GetName() => null;
}
