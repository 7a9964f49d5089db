/*
 * A modal window for replacing drafting views, bound to a view model passed in by the caller. When
 * the window closes, the view model's button flag decides the dialog result. After it closes, both
 * its data context and the app's stored reference to it are cleared. Checkbox clicks keep the view
 * model's selected count in step.
 */
using GarbeRen.Revit.ViewModels;
using System.Windows.Controls;
using GarbeRen.Revit.Models;

namespace GarbeRen.Revit.Views;

public partial class ReplaceViewDrafting : Window
{
    #region Fields & Properties

    #endregion

    #region Constructor

    public ReplaceViewDrafting(ReplaceViewDraftingViewModel viewModel)
    {
        InitializeComponent();
        DataContext = viewModel;
    }

    #endregion

    #region Events Handlers

    private void Window_Closing(object? sender, System.ComponentModel.CancelEventArgs e)
    {
        var viewModel = DataContext as ReplaceViewDraftingViewModel;

        // closing without the non-close button reports a cancelled dialog
        if (viewModel.IsNonCloseButtonClicked == false)
        {
            DialogResult = false;
            return;
        }

        // Closing through the non-close button reports success to ShowDialog's caller.
        DialogResult = true;
    }

    private void Window_Closed(object? sender, EventArgs e)
    {
        DataContext = null;
        // Clearing the app-level reference lets a new window be created the next time.
        ExtApp.thisApp.ReplaceViewDrafting = null;
    }

    private void OnTreeViewSelectedItemChanged(object sender, RoutedPropertyChangedEventArgs<object> e)
    {
        Logger.LogDebug($"{nameof(ReplaceViewDrafting)}.{nameof(OnTreeViewSelectedItemChanged)}");
        var selectedItem = tvDraftingTreeview.SelectedItem;
        if (selectedItem == null) return;


    }

    #endregion

    // Checkbox count updated
    private void ButtonBase_OnClick(object sender, RoutedEventArgs e)
    {
        var vm = DataContext as ReplaceViewDraftingViewModel;
        var checkbox = (CheckBox)sender;
        var dataContext = checkbox.DataContext;
        var model = (ViewDraftingModel)dataContext;
        // IsSelected is read after the click, so it already holds the new state. Checking raises
        // the count, for example from 2 to 3. Unchecking lowers it but never below zero, so a
        // count of 0 stays 0.
        if (model.IsSelected)
            vm.SelElemCount += 1;
        else
            if (vm.SelElemCount > 0) vm.SelElemCount -= 1;
    }
}
