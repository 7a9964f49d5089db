/*
 * Hosts the multi-family solve progress view and leaves the solve, timing and cleanup to its view
 * model. Either constructor builds the view model, with full solve inputs or with just a maximum
 * count, binds it as DataContext and subscribes to its wake-up event. Loaded and Closed are
 * forwarded to the view model, and a wake-up request brings focus back to the window on its UI
 * thread.
 */
using System;
using System.Windows;
using System.Windows.Threading;
using System.Collections.Generic;
using Autodesk.Revit.UI;
using WinForms = System.Windows.Forms;

namespace GarbeRen.Revit.Views
{
    public partial class SolveMultiFamilyProgress : Window
    {
        public GarbeRen.Revit.ViewModels.SolveMultiFamilyProgressViewModel viewModel;

        public SolveMultiFamilyProgress(UIApplication uiApp, List<GarbeRen.Common.ViewModels.UnitTabViewModel> units, GarbeRen.Common.ViewModels.GeneralTabViewModel generalInfo, SolveRequest requestType, GarbeRen.Common.Models.MultiFamilySolveData originalData = null)
        {
            InitializeComponent();
            viewModel = new GarbeRen.Revit.ViewModels.SolveMultiFamilyProgressViewModel(uiApp, units, generalInfo, requestType, originalData);
            DataContext = viewModel;
            viewModel.WakeUpRequested += OnWakeUpRequested;
        }

        public SolveMultiFamilyProgress(int max)
        {
            InitializeComponent();
            viewModel = new GarbeRen.Revit.ViewModels.SolveMultiFamilyProgressViewModel(max);
            DataContext = viewModel;
            viewModel.WakeUpRequested += OnWakeUpRequested;
        }

        private void Window_Loaded(object sender, RoutedEventArgs e)
        {
            viewModel.OnLoaded();
        }

        /// <summary>
        /// OnClosed runs before DataContext is cleared, so the view model still has its binding
        /// context while it shuts down.
        /// </summary>
        private void Window_Closed(object sender, EventArgs e)
        {
            viewModel.OnClosed();
            // 'Dispose logic is inside ViewModel. View helper cleareance
            DataContext = null;
        }

        private delegate void WakeUpDelegate();

        private void WakeUpInvoke()
        {
            Logger.LogDebug($"{nameof(SolveMultiFamilyProgress)}.{nameof(WakeUpInvoke)}");

            Focus();
        }

        private void OnWakeUpRequested(object sender, EventArgs e)
        {
            Logger.LogDebug($"{nameof(SolveMultiFamilyProgress)}.{nameof(OnWakeUpRequested)}");
            // Dispatcher.Invoke runs Focus synchronously on the thread that owns the progress bar,
            // so the view model may raise the event from another thread, and the raising thread
            // waits until Focus has run.
            pbar.Dispatcher.Invoke(new WakeUpDelegate(WakeUpInvoke), DispatcherPriority.Normal);
        }
    }
}
