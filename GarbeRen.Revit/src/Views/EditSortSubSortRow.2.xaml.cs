/*
 * Hosts a `SortSubsortRowViewModel` built from the Revit document, this window, the parent
 * settings view model and, in one constructor, a link model. Once loaded, the window closes itself
 * if the view model's `CloseOnStart` is set. On close it clears `DataContext`.
 */
using Autodesk.Revit.DB;
using GarbeRen.Revit.ViewModels;
using System;
using System.Windows;

namespace GarbeRen.Revit.Views;

/// <summary>
/// Interaction logic for EditSortSubSortRow.xaml
/// </summary>
public partial class EditSortSubSortRow : Window
{
    private void Window_Closed(object sender, EventArgs e)
    {
        // Detaches bindings from the view model once the window is closed.
        DataContext = null;
    }

    private void Window_Loaded(object sender, RoutedEventArgs e)
    {
        SortSubsortRowViewModel viewModel = DataContext as SortSubsortRowViewModel;
        // Checked after load, so a view model built in the constructor can end the dialog before
        // the user acts.
        if (viewModel.CloseOnStart)
            this.Close();
    }

    public EditSortSubSortRow(Document activeDoc, DetailSettingsViewModel viewModel)
    {
        InitializeComponent();
        DataContext = new SortSubsortRowViewModel(activeDoc, this, viewModel);
    }

    public EditSortSubSortRow(Document activeDoc, DetailSettingsViewModel viewModel, Models.RevitLinkModel revitLink)
    {
        InitializeComponent();

        DataContext = new SortSubsortRowViewModel(activeDoc, this, viewModel, revitLink);
    }
}
