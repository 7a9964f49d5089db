/*
 * Mirrors the two data grids' selections into a DetailBrowserViewModel and tears down the Revit
 * external event when the window closes. The constructor makes the given view model the
 * DataContext, and both selection handlers cast it back to that type. Closing disposes the event,
 * drops the handler, clears the DataContext and clears the application's reference to this window.
 */
using System;
using Autodesk.Revit.UI;
using System.Windows;
using System.Windows.Controls;
using GarbeRen.Revit.ViewModels;
using GarbeRen.Revit.Models;


namespace GarbeRen.Revit.Views
{
    /// <summary>
    /// Interaction logic for DetailBrowser.xaml
    /// </summary>
    public partial class DetailBrowser : Window
    {
        private void Window_Closed(object sender, EventArgs e)
        {
            var viewModel = DataContext as DetailBrowserViewModel;
            viewModel.m_ExEvent.Dispose();
            viewModel.m_ExEvent = null;
            viewModel.m_Handler = null;
            // Cleared after the event is released, so selection changes raised during teardown hit
            // the null check in the selection handlers and do nothing.
            DataContext = null;
            ExtApp.thisApp.DetailBrowser = null;

        }

        private void dgDetails_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            Logger.LogDebug($"{nameof(DetailBrowser)}.{nameof(dgDetails_SelectionChanged)}");
            if (DataContext is null)
                return;
            var viewModel = DataContext as DetailBrowserViewModel;
            // Each change builds a new collection from SelectedItems, so it holds exactly the
            // current multi-selection rather than adding to the previous one.
            viewModel.SelDetails = new System.Collections.ObjectModel.ObservableCollection<ViewDraftingModel>();
            foreach (ViewDraftingModel item in dgDetails.SelectedItems)
            {
                viewModel.SelDetails.Add(item);
            }
        }

        private void dgBubbles_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            Logger.LogDebug($"{nameof(DetailBrowser)}.{nameof(dgBubbles_SelectionChanged)}");
            if (DataContext is null)
                return;
            var viewModel = DataContext as DetailBrowserViewModel;
            viewModel.SelDetailBubbles = new System.Collections.ObjectModel.ObservableCollection<DetailBubbleModel>();
            foreach (DetailBubbleModel item in dgBubbles.SelectedItems)
            {
                viewModel.SelDetailBubbles.Add(item);
            }
        }

        public DetailBrowser(DetailBrowserViewModel viewModel)
        {
            InitializeComponent();
            DataContext = viewModel;
        }
    }
}
