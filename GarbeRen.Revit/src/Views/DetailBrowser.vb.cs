using System;
using System.Runtime.CompilerServices;
using System.Collections.ObjectModel;
using System.CodeDom.Compiler;
using System.ComponentModel;
using System.Diagnostics;
using System.Windows.Controls;
using System.Windows.Controls.Primitives;
using GarbeRen.Revit.Models;
using GarbeRen.Revit.ViewModels;
using System.Windows;
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;

namespace GarbeRen.Revit.Views;

[DesignerGenerated]
public class DetailBrowser : Window, System.Windows.Markup.IComponentConnector
{

    [DebuggerBrowsable(DebuggerBrowsableState.Never)]
    [AccessedThroughProperty("dgDetails")]
    private DataGrid _dgDetails;

    [DebuggerBrowsable(DebuggerBrowsableState.Never)]
    [AccessedThroughProperty("dgBubbles")]
    private DataGrid _dgBubbles;

    private bool _contentLoaded;

    private void Window_Closed(object sender, EventArgs e)
    {
        var vm = DataContext as DetailBrowserViewModel;
        vm.m_ExEvent.Dispose();
        vm.m_ExEvent = null;
        vm.m_Handler = null;

        DataContext = null;
        ExtApp.thisApp.DetailBrowser = null;
    }
    public DetailBrowser(DetailBrowserViewModel viewModel)
    {
        this.InitializeComponent();
        this.DataContext = viewModel;
    }

    private void dgDetails_SelectionChanged(object sender, SelectionChangedEventArgs e)
    {
        Logger.LogDebug(string.Format("{0}.{1}", "DetailBrowser", "dgDetails_SelectionChanged"));
        if (DataContext == null) return;

        var vm = DataContext as DetailBrowserViewModel;
        vm.SelDetails = new ObservableCollection<ViewDraftingModel>();
        foreach (ViewDraftingModel d in dgDetails.SelectedItems)
            vm.SelDetails.Add(d);

    }

    private void dgBubbles_SelectionChanged(object sender, SelectionChangedEventArgs e)
    {
        Logger.LogDebug(string.Format("{0}.{1}", "DetailBrowser", "dgBubbles_SelectionChanged"));
        if (DataContext == null) return;

        var vm = DataContext as DetailBrowserViewModel;
        vm.SelDetailBubbles = new ObservableCollection<DetailBubbleModel>();
        foreach (DetailBubbleModel d in dgBubbles.SelectedItems)
            vm.SelDetailBubbles.Add(d);
    }

    internal virtual DataGrid dgDetails
    {
        get { return _dgDetails; }

        [MethodImpl(MethodImplOptions.Synchronized)]
        set { _dgDetails = value; }
    }

    internal virtual DataGrid dgBubbles
    {
        get { return _dgBubbles; }

        [MethodImpl(MethodImplOptions.Synchronized)]
        set { _dgBubbles = value; }
    }

    [DebuggerNonUserCode]
    [GeneratedCode("PresentationBuildTasks", "10.0.7.0")]
    public void InitializeComponent()
    {
        if (this._contentLoaded)
        {
            return;
        }
        _contentLoaded = true;
        Uri resourceLocator = new Uri("/GarbeRen.Revit;V27.1.0.0;component/views/detailbrowser.xaml", UriKind.Relative);
        System.Windows.Application.LoadComponent(this, resourceLocator);
    }

    [DebuggerNonUserCode]
    [GeneratedCode("PresentationBuildTasks", "10.0.7.0")]
    [EditorBrowsable(EditorBrowsableState.Never)]
    public void Connect(int connectionId, object target)
    {
        switch (connectionId)
        {
            case 1:
                ((DetailBrowser)target).Closed += new EventHandler(Window_Closed);
                break;
            case 2:
                dgDetails = (DataGrid)target;
                ((Selector)dgDetails).SelectionChanged += new SelectionChangedEventHandler(dgDetails_SelectionChanged);
                break;
            case 3:
                dgBubbles = (DataGrid)target;
                ((Selector)dgBubbles).SelectionChanged += new SelectionChangedEventHandler(dgBubbles_SelectionChanged);
                break;
            default:
                _contentLoaded = true;
                break;
        }
    }
}
