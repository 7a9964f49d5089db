/*
 * A WPF window that lets the user pick one linked-file option from Opts and passes every
 * Revit-side action to SelLinkedFileOptHandler through an ExternalEvent. Each action follows the
 * same three steps: set WaitingForRevit, store a request on m_Handler, then raise m_ExEvent.
 * Selecting an option, editing it (by the mouse handler or OkCommand) and removing it
 * (DeleteCommand after a Yes) all take this path. Closing is refused while WaitingForRevit is
 * true; once closed, the window disposes the event and clears ExtApp.thisApp.SelLinkedFileOpt. The
 * creator must fill Opts and assign m_Handler and m_ExEvent before the window loads.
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
using GarbeRen.Revit.Extensions;
using GarbeRen.Revit.Helpers;
using GarbeRen.Revit.Models;
using GarbeRen.Revit.Validation;
using GarbeRen.Revit.ViewModels;
using GarbeRen.Validation;
using GarbeRen.Revit.QTO;
using System;
using System.Collections.ObjectModel;
using System.ComponentModel;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Controls.Ribbon;
using System.Windows.Controls.Ribbon.Primitives;
using System.Windows.Input;
using System.Windows.Media;
using System.Windows.Threading;
using System.Runtime.Versioning;

namespace GarbeRen.Revit.Views;

[SupportedOSPlatform("windows7.0")]
public partial class SelLinkedFileOpt : Window
{
    // Handler and ExternalEvent
    public SelLinkedFileOptHandler m_Handler;
    /// <summary>
    /// Raised only after m_Handler.request has been set, so the handler reads that value to choose
    /// its work; disposed and set to null in Window_Closed.
    /// </summary>
    public ExternalEvent m_ExEvent;

    /// <summary>
    /// Busy flag set before each Raise. Nothing in this class sets it back to false, and while it
    /// is true Window_Closing cancels every attempt to close.
    /// </summary>
    public static readonly DependencyProperty WaitingForRevitProperty = DependencyProperty.Register(nameof(WaitingForRevit), typeof(bool), typeof(SelLinkedFileOpt));
    public bool WaitingForRevit
    {
        get { return (bool)GetValue(WaitingForRevitProperty); }
        set { SetValue(WaitingForRevitProperty, value); }
    }

    public static readonly DependencyProperty SelElemCountProperty = DependencyProperty.Register(nameof(SelElemCount), typeof(int), typeof(SelLinkedFileOpt));
    public int SelElemCount
    {
        get { return (int)GetValue(SelElemCountProperty); }
        set { SetValue(SelElemCountProperty, value); }
    }

    public static readonly DependencyProperty OptsProperty = DependencyProperty.Register(nameof(Opts), typeof(ObservableCollection<LinkedFileOpt>), typeof(SelLinkedFileOpt));
    public ObservableCollection<LinkedFileOpt> Opts
    {
        get { return (ObservableCollection<LinkedFileOpt>)GetValue(OptsProperty); }
        set { SetValue(OptsProperty, value); }
    }

    /// <summary>
    /// The callback runs only when the selected option really changes, so choosing the same
    /// instance again raises nothing; the first assignment in Window_Loaded also goes through it.
    /// </summary>
    public static readonly DependencyProperty SelOptProperty = DependencyProperty.Register(nameof(SelOpt), typeof(LinkedFileOpt), typeof(SelLinkedFileOpt), new FrameworkPropertyMetadata(OnSelOptChanged));
    public LinkedFileOpt SelOpt
    {
        get { return (LinkedFileOpt)GetValue(SelOptProperty); }
        set { SetValue(SelOptProperty, value); }
    }

    public static readonly DependencyProperty SelLinkPathProperty = DependencyProperty.Register(nameof(SelLinkPath), typeof(string), typeof(SelLinkedFileOpt));
    public string SelLinkPath
    {
        get { return (string)GetValue(SelLinkPathProperty); }
        set { SetValue(SelLinkPathProperty, value); }
    }

    public static readonly DependencyProperty RevitLinksProperty = DependencyProperty.Register(nameof(RevitLinks), typeof(ObservableCollection<RevitLinkModel>), typeof(SelLinkedFileOpt));
    public ObservableCollection<RevitLinkModel> RevitLinks
    {
        get { return (ObservableCollection<RevitLinkModel>)GetValue(RevitLinksProperty); }
        set { SetValue(RevitLinksProperty, value); }
    }

    public View ActiveView;

    private static void OnSelOptChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
    {
        // The property is registered on this type only, so d is always this window; m_Handler and
        // m_ExEvent must already be assigned or the next lines throw.
        var window = (d as SelLinkedFileOpt);
        window.WaitingForRevit = true;
        window.m_Handler.request = SelLinkedFileOptRequest.SelChanged;
        window.m_ExEvent.Raise();
    }

    private void Window_Loaded(object sender, RoutedEventArgs e)
    {
        // Selecting the first entry fires OnSelOptChanged and with it the first Revit request; if
        // Opts is empty, this indexer throws.
        SelOpt = Opts[0];
    }
    private void Window_Closing(object sender, CancelEventArgs e)
    {
        // Keeps the window open until the pending request is done, so Window_Closed does not
        // dispose the ExternalEvent and drop the handler while a raised request is still waiting.
        if (WaitingForRevit)
            e.Cancel = true;
    }
    private void Window_Closed(object sender, EventArgs e)
    {
        // Clearing DataContext detaches the XAML bindings from this window before the event and
        // handler are released.
        DataContext = null;
        m_ExEvent.Dispose();
        m_ExEvent = null;
        m_Handler = null;

        ExtApp.thisApp.SelLinkedFileOpt = null;
    }
    /// <summary>
    /// The signature fits a mouse event so XAML can wire it directly; OkCommand calls it with
    /// nulls, which works because neither argument is read.
    /// </summary>
    private void EditOption(object sender, MouseButtonEventArgs e)
    {
        Logger.LogDebug($"{nameof(SelLinkedFileOpt)}.{nameof(EditOption)}");
        WaitingForRevit = true;
        m_Handler.request = SelLinkedFileOptRequest.ShowEditDialog;
        m_ExEvent.Raise();
    }
    private void Cancel_Click(object sender, RoutedEventArgs e)
    {
        Logger.LogDebug($"{nameof(SelLinkedFileOpt)}.{nameof(Cancel_Click)}");
        // Close passes through Window_Closing, so it does nothing while WaitingForRevit is true.
        Close();
    }
    #region OkCommand
    /// <summary>
    /// Every read of this property builds a new RelayCommand that can always execute and does the
    /// same as EditOption.
    /// </summary>
    public ICommand OkCommand => new RelayCommand(OkCommand_Execute, OkCommand_CanExecute);

    private bool OkCommand_CanExecute(object obj)
    {
        return true;
    }

    private void OkCommand_Execute(object obj)
    {
        Logger.LogDebug($"{nameof(SelLinkedFileOpt)}.{nameof(OkCommand_Execute)}");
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
        Logger.LogDebug($"{nameof(SelLinkedFileOpt)}.{nameof(CancelCommand_Execute)}");
        Close();
    }
    #endregion

    #region DeleteCommand
    public ICommand DeleteCommand => new RelayCommand(DeleteCommand_Execute, DeleteCommand_CanExecute);

    /// <summary>
    /// Disabled only when the option has conditions and the first one has a null or empty Rule. A
    /// null SelOpt gives null &gt; 0, which is false, so the command stays enabled, as it does with
    /// zero conditions.
    /// </summary>
    private bool DeleteCommand_CanExecute(object obj)
    {
        if (SelOpt?.Conditions.Count > 0 && string.IsNullOrEmpty(SelOpt.Conditions[0].Rule))
            return false;
        return true;
    }

    private void DeleteCommand_Execute(object obj)
    {
        Logger.LogDebug($"{nameof(SelLinkedFileOpt)}.{nameof(DeleteCommand_Execute)}");

        // The count shown comes from the option's Elems. Only a Yes sends RemoveOpt to Revit; a No
        // leaves the flag and the handler untouched.
        if (MessageBox.Show("Remove Transform Option from (" + SelOpt.Elems.Count + ") object(s)?", "Remove Transform Option(s)?", MessageBoxButton.YesNo, MessageBoxImage.Question) == MessageBoxResult.Yes)
        {
            WaitingForRevit = true;
            m_Handler.request = SelLinkedFileOptRequest.RemoveOpt;
            m_ExEvent.Raise();
        }
    }
    #endregion

    public SelLinkedFileOpt(View _view)
    {
        InitializeComponent();

        ActiveView = _view;

        // Starts empty; the caller must add entries before the window loads, because Window_Loaded
        // reads entry 0.
        Opts = new ObservableCollection<LinkedFileOpt>();

        // The window is its own binding source, so the XAML binds straight to these dependency
        // properties and command properties.
        DataContext = this;
    }
}
