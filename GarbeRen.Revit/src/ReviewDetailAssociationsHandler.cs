/*
 * Handles requests from the review detail associations window inside Revit's API context. Execute
 * fetches the window from ExtApp.thisApp and its view model, then closes the window, selects
 * elements or shows elements by tab, depending on the request. Exceptions are logged.
 */
using Autodesk.Revit.UI;
using Microsoft.VisualBasic.CompilerServices;
using System;
using System.Windows;
using GarbeRen.Revit.ViewModels;
using GarbeRen.Revit.Views;

namespace GarbeRen.Revit;

public class ReviewDetailAssociationsHandler : IExternalEventHandler

{
	public ReviewDetailAssociationsRequest request;

	public string tabSelection;

    public void Execute(UIApplication app)
	{
		Logger.LogInfo($"{"ReviewDetailAssociationsHandler"}.{request.ToString()}");
		var reviewDetailAssociations = ExtApp.thisApp.ReviewDetailAssociations;
		// The "as" cast yields null if DataContext is another type; the OK, SelectItem and
		// ShowItem calls would then throw, and the catch below logs the error.
		var reviewDetailAssociationsViewModel = reviewDetailAssociations.DataContext as ReviewDetailAssociationsViewModel;
		try
		{
			switch (request)
			{
				case ReviewDetailAssociationsRequest.OK:
					// OK calls RemoveSelElements with transferRevit false before closing; Cancel
					// closes without calling it.
					reviewDetailAssociationsViewModel.RemoveSelElements(transferRevit: false);
					reviewDetailAssociations.Close();
					break;
				case ReviewDetailAssociationsRequest.Cancel:
					reviewDetailAssociations.Close();
					break;
				case ReviewDetailAssociationsRequest.SelectItem:
					reviewDetailAssociationsViewModel.SelectElements(tabSelection);
					break;
				case ReviewDetailAssociationsRequest.ShowItem:
					// The window is minimized before ShowElements, so it does not cover the Revit
					// view where the elements are shown.
					reviewDetailAssociations.WindowState = WindowState.Minimized;
					reviewDetailAssociationsViewModel.ShowElements(tabSelection);
					break;
			}
		}
		catch (Exception ex)
		{
			ProjectData.SetProjectError(ex);
			var ex2 = ex;
			Logger.LogCritical($"Error in {"ReviewDetailAssociationsHandler"}.Execute", ex2);
			ProjectData.ClearProjectError();
		}
	}

    public string GetName()
	{
		return null;
	}
}
