/*
 * Hosts a progress window whose state and logic live in SolveMultiFamilyProgressViewModel. The
 * window only creates the view model, binds to it and forwards load and close. One constructor
 * passes full unit, general and request data, the other only a maximum count, and both subscribe
 * to the view model's wake-up event so the view model can bring the window into focus.
 */
using GarbeRen.Common.Models;
using GarbeRen.Common.ViewModels;
using GarbeRen.Revit.Helpers;
using GarbeRen.Revit.ViewModels;
using Microsoft.VisualBasic;
using System;
using System.Collections.Generic;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Interop;
using static Microsoft.VisualBasic.Conversion;
using static Microsoft.VisualBasic.Interaction;
#nullable disable

namespace GarbeRen.Revit.Views;

[Microsoft.VisualBasic.CompilerServices.DesignerGenerated()]
public partial class SolveMultiFamilyProgress : Window
{
    public SolveMultiFamilyProgressViewModel viewModel;

    public SolveMultiFamilyProgress(Autodesk.Revit.UI.UIApplication uiApp, List<UnitTabViewModel> units, GeneralTabViewModel generalInfo, 
                                    SolveRequest requestType, MultiFamilySolveData originalData = null)
    {
        InitializeComponent();
        viewModel = new SolveMultiFamilyProgressViewModel(uiApp, units, generalInfo, requestType, originalData);
        DataContext = viewModel;
        
        viewModel.WakeUpRequested += OnWakeUpRequested;
    }

    public SolveMultiFamilyProgress(int max)
    {
        InitializeComponent();
        viewModel = new SolveMultiFamilyProgressViewModel(max);
        DataContext = viewModel;

        viewModel.WakeUpRequested += OnWakeUpRequested;
    }

    private void Window_Loaded(object sender, RoutedEventArgs e)
    {
        viewModel.OnLoaded();
    }

    private void Window_Closed(object sender, EventArgs e)
    {
        // The view model is told first, and the binding is cut afterwards.
        viewModel.OnClosed();
        DataContext = null;
    }

    private delegate void WakeUpDelegate();

    private void WakeUpInvoke()
    {
        Logger.LogDebug(nameof(SolveMultiFamilyProgress) + "." + nameof(WakeUpInvoke));
        Focus();
    }

    private void OnWakeUpRequested(object sender, EventArgs e)
    {
        Logger.LogDebug(nameof(SolveMultiFamilyProgress) + "." + nameof(OnWakeUpRequested));
        // Focus must run on the window's thread, so the call goes through the progress bar's
        // dispatcher. Invoke waits until it has run at Background priority, after higher-priority
        // queued work.
        pbar.Dispatcher.Invoke(new WakeUpDelegate(WakeUpInvoke), System.Windows.Threading.DispatcherPriority.Background);
    }
}
