/*
 * A WPF window that shows a list of property options and forwards all Revit work for the chosen
 * one to SelPropertyOptHandler by way of an ExternalEvent. Each action follows the same pattern:
 * set WaitingForRevit, store a request on m_Handler, then raise m_ExEvent. The actions are
 * selection changes, editing (by mouse or OkCommand) and confirmed removal. Closing is cancelled
 * while WaitingForRevit is true; after closing, the window disposes the event and clears
 * ExtApp.thisApp.SelPropertyOpt. The creator must fill Opts and set m_Handler and m_ExEvent before
 * the window loads.
 */
using Autodesk.Revit.ApplicationServices;
using Autodesk.Revit.DB;
using Autodesk.Revit.DB.ExtensibleStorage;
using Autodesk.Revit.UI;
using Autodesk.Revit.UI.Events;
using Autodesk.Revit.UI.Selection;
using Autodesk.Windows;
using GarbeRen.Elements;
using GarbeRen.Common;
using GarbeRen.DataIsolation.ElementProperties;
using GarbeRen.Models;
using GarbeRen.QTO.IDS;
using GarbeRen.Revit.Extensions;
using GarbeRen.Revit.Helpers;
using GarbeRen.Revit.Models;
using GarbeRen.Revit.QTO;
using GarbeRen.Revit.Validation;
using GarbeRen.Revit.ViewModels;
using GarbeRen.Validation;
using System;
using System.Collections.ObjectModel;
using System.ComponentModel;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Controls.Ribbon;
using System.Windows.Controls.Ribbon.Primitives;
using System.Windows.Input;
using System.Windows.Threading;
using System.Runtime.Versioning;

namespace GarbeRen.Revit.Views;

[SupportedOSPlatform("windows7.0")]
public partial class SelPropertyOpt : Window
{
    // Handler and ExternalEvent
    public SelPropertyOptHandler m_Handler;
    /// <summary>
    /// Raised after m_Handler.request has been set so that the handler knows which request to run;
    /// disposed and set to null in Window_Closed.
    /// </summary>
    public ExternalEvent m_ExEvent;

    /// <summary>
    /// Set to true before every Raise and never cleared in this class; while it is true,
    /// Window_Closing cancels closing.
    /// </summary>
    public static readonly DependencyProperty WaitingForRevitProperty = DependencyProperty.Register(nameof(WaitingForRevit), typeof(bool), typeof(SelPropertyOpt));
    public bool WaitingForRevit
    {
        get { return (bool)GetValue(WaitingForRevitProperty); }
        set { SetValue(WaitingForRevitProperty, value); }
    }

    public static readonly DependencyProperty SelElemCountProperty = DependencyProperty.Register(nameof(SelElemCount), typeof(int), typeof(SelPropertyOpt));
    public int SelElemCount
    {
        get { return (int)GetValue(SelElemCountProperty); }
        set { SetValue(SelElemCountProperty, value); }
    }

    public static readonly DependencyProperty OptsProperty = DependencyProperty.Register(nameof(Opts), typeof(ObservableCollection<PropertyOpt>), typeof(SelPropertyOpt));
    public ObservableCollection<PropertyOpt> Opts
    {
        get { return (ObservableCollection<PropertyOpt>)GetValue(OptsProperty); }
        set { SetValue(OptsProperty, value); }
    }

    /// <summary>
    /// The callback runs only when the selected option changes to a different value, and this
    /// includes the first selection made in Window_Loaded.
    /// </summary>
    public static readonly DependencyProperty SelOptProperty = DependencyProperty.Register(nameof(SelOpt), typeof(PropertyOpt), typeof(SelPropertyOpt), new FrameworkPropertyMetadata(OnSelOptChanged));
    public PropertyOpt SelOpt
    {
        get { return (PropertyOpt)GetValue(SelOptProperty); }
        set { SetValue(SelOptProperty, value); }
    }

    public View ActiveView;

    private static void OnSelOptChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
    {
        // Registered only on this type, so d is always this window; the handler and event must
        // already be assigned or these lines throw.
        var window = (d as SelPropertyOpt);
        window.WaitingForRevit = true;
        window.m_Handler.request = SelPropertyOptRequest.SelChanged;
        window.m_ExEvent.Raise();
    }

    private void Window_Loaded(object sender, RoutedEventArgs e)
    {
        // Selecting entry 0 raises the first SelChanged request; if Opts is empty, this indexer
        // throws.
        SelOpt = Opts[0];
    }
    private void Window_Closing(object sender, CancelEventArgs e)
    {
        // Blocks closing so that Window_Closed does not dispose the ExternalEvent and drop the
        // handler while a raised request is still waiting.
        if (WaitingForRevit)
            e.Cancel = true;
    }
    private void Window_Closed(object sender, EventArgs e)
    {
        // Releases the XAML bindings before the event and handler go away.
        DataContext = null;
        m_ExEvent.Dispose();
        m_ExEvent = null;
        m_Handler = null;

        ExtApp.thisApp.SelPropertyOpt = null;
    }
    /// <summary>
    /// The mouse-event signature allows direct XAML wiring; OkCommand calls it with nulls, which
    /// works because neither argument is used.
    /// </summary>
    private void EditOption(object sender, MouseButtonEventArgs e)
    {
        Logger.LogDebug($"{nameof(SelPropertyOpt)}.{nameof(EditOption)}");
        WaitingForRevit = true;
        m_Handler.request = SelPropertyOptRequest.ShowEditDialog;
        m_ExEvent.Raise();
    }
    private void Cancel_Click(object sender, RoutedEventArgs e)
    {
        Logger.LogDebug($"{nameof(SelPropertyOpt)}.{nameof(Cancel_Click)}");
        // Goes through Window_Closing, so the window stays open while WaitingForRevit is true.
        Close();
    }
    #region OkCommand
    /// <summary>
    /// A fresh RelayCommand is built on each read of the property; it can always execute and runs
    /// EditOption.
    /// </summary>
    public ICommand OkCommand => new RelayCommand(OkCommand_Execute, OkCommand_CanExecute);

    private bool OkCommand_CanExecute(object obj)
    {
        return true;
    }

    private void OkCommand_Execute(object obj)
    {
        Logger.LogDebug($"{nameof(SelPropertyOpt)}.{nameof(OkCommand_Execute)}");
        EditOption(null, null);
    }
    #endregion

    #region CancelCommand
    public ICommand CancelCommand => new RelayCommand(CancelCommand_Execute, CancelCommand_CanExecute);

    private bool CancelCommand_CanExecute(object obj)
    {
        return true;
    }

    private void CancelCommand_Execute(object obj)
    {
        Logger.LogDebug($"{nameof(SelPropertyOpt)}.{nameof(CancelCommand_Execute)}");
        Close();
    }
    #endregion

    #region DeleteCommand
    public ICommand DeleteCommand => new RelayCommand(DeleteCommand_Execute, DeleteCommand_CanExecute);

    private bool DeleteCommand_CanExecute(object obj)
    {
        // Disabled only when the option has at least one condition and the first condition's Rule
        // is null or empty. With SelOpt null, null > 0 evaluates to false, so the command is
        // enabled, as it is when there are no conditions.
        if (SelOpt?.Conditions.Count > 0 && string.IsNullOrEmpty(SelOpt.Conditions[0].Rule))
            return false;
        return true;
    }

    private void DeleteCommand_Execute(object obj)
    {
        Logger.LogDebug($"{nameof(SelPropertyOpt)}.{nameof(DeleteCommand_Execute)}");

        // The number shown is SelOpt.Elems.Count. Only a Yes sends RemoveOpt to Revit; a No
        // changes nothing.
        if (MessageBox.Show("Remove Property Option from (" + SelOpt.Elems.Count + ") object(s)?", "Remove Property Option(s)?", MessageBoxButton.YesNo, MessageBoxImage.Question) == MessageBoxResult.Yes)
        {
            WaitingForRevit = true;
            m_Handler.request = SelPropertyOptRequest.RemoveOpt;
            m_ExEvent.Raise();
        }
    }
    #endregion

    public SelPropertyOpt(View _view)
    {
        InitializeComponent();

        ActiveView = _view;

        // Starts empty; the caller must add at least one option before the window loads, because
        // Window_Loaded reads entry 0.
        Opts = new ObservableCollection<PropertyOpt>();

        // The window binds to itself, so the XAML resolves these dependency properties and
        // commands directly.
        DataContext = this;
    }
}
