/*
 * Dialog window whose closing result follows a view model flag, which releases its view model and
 * the application's reference to it once closed, and which keeps the view model's selected-item
 * count in step as checkboxes are clicked.
 */
using GarbeRen.Revit.Models;
using GarbeRen.Revit.ViewModels;
using System.ComponentModel;
using System.Windows;
using System.Windows.Controls;

namespace GarbeRen.Revit.Views
{
    public partial class ReplaceViewDrafting : Window
    {
        private void Window_Closing(object sender, CancelEventArgs e)
        {
            var viewModel = this.DataContext as ReplaceViewDraftingViewModel;
            // DialogResult becomes true only when the view model's IsNonCloseButtonClicked flag is
            // set; any other close reports false.
            if (!viewModel.IsNonCloseButtonClicked)
                this.DialogResult = false;
            else
                this.DialogResult = true;
        }

        private void Window_Closed(object sender, System.EventArgs e)
        {
            this.DataContext = null;
            // Cleared after closing so the application object no longer refers to this closed
            // window.
            ExtApp.thisApp.ReplaceViewDrafting = null;
        }

        private void OnTreeViewSelectedItemChanged(object sender, RoutedPropertyChangedEventArgs<object> e)
        {
            Logger.LogDebug($"{nameof(ReplaceViewDrafting)}.{nameof(OnTreeViewSelectedItemChanged)}");
        }

        public ReplaceViewDrafting(ReplaceViewDraftingViewModel viewModel)
        {
            InitializeComponent();

            this.DataContext = viewModel;
        }

        private void ButtonBase_OnClick(object sender, RoutedEventArgs e)
        {
            var viewModel = this.DataContext as ReplaceViewDraftingViewModel;
            var checkBox = (CheckBox)sender;
            var viewDraftingModel = (ViewDraftingModel)checkBox.DataContext;
            // The count moves by one per click, following the model's IsSelected value at that
            // moment.
            if (viewDraftingModel.IsSelected)
                viewModel.SelElemCount += 1;
            else
            {
                // Guard keeps the count from going below zero.
                if (viewModel.SelElemCount > 0)
                    viewModel.SelElemCount -= 1;
            }
        }
    }
}
