/*
 * A WPF window for choosing one object option from Opts, which passes all Revit work to
 * SelObjectOptHandler through an ExternalEvent. Changing SelOpt, editing (by mouse or OkCommand)
 * and removing after confirmation each set WaitingForRevit, store a request on m_Handler and raise
 * m_ExEvent. While WaitingForRevit is true, the window refuses to close. After closing, it
 * releases its bindings, disposes the event and clears ExtApp.thisApp.SelTransformOpt. Opts,
 * m_Handler and m_ExEvent must be ready before the window loads.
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
public partial class SelObjectOpt : Window
{
    // Handler and ExternalEvent
    public SelObjectOptHandler m_Handler;
    /// <summary>
    /// Raised after m_Handler.request has been set, which tells the handler what to do; disposed
    /// and set to null in Window_Closed.
    /// </summary>
    public ExternalEvent m_ExEvent;

    /// <summary>
    /// Set to true before each request; this class never resets it, and while it is true
    /// Window_Closing blocks closing.
    /// </summary>
    public static readonly DependencyProperty WaitingForRevitProperty = DependencyProperty.Register(nameof(WaitingForRevit), typeof(bool), typeof(SelObjectOpt));
    public bool WaitingForRevit
    {
        get { return (bool)GetValue(WaitingForRevitProperty); }
        set { SetValue(WaitingForRevitProperty, value); }
    }

    public static readonly DependencyProperty SelElemCountProperty = DependencyProperty.Register("SelEntCount", typeof(int), typeof(SelObjectOpt));
    public int SelElemCount
    {
        get { return (int)GetValue(SelElemCountProperty); }
        set { SetValue(SelElemCountProperty, value); }
    }

    public static readonly DependencyProperty OptsProperty = DependencyProperty.Register(nameof(Opts), typeof(ObservableCollection<ObjectOpt>), typeof(SelObjectOpt));
    public ObservableCollection<ObjectOpt> Opts
    {
        get { return (ObservableCollection<ObjectOpt>)GetValue(OptsProperty); }
        set { SetValue(OptsProperty, value); }
    }

    /// <summary>
    /// The callback fires only on a real change of the selected option, including the first
    /// assignment made in Window_Loaded.
    /// </summary>
    public static readonly DependencyProperty SelOptProperty = DependencyProperty.Register(nameof(SelOpt), typeof(ObjectOpt), typeof(SelObjectOpt), new FrameworkPropertyMetadata(OnSelOptChanged));
    public ObjectOpt SelOpt
    {
        get { return (ObjectOpt)GetValue(SelOptProperty); }
        set { SetValue(SelOptProperty, value); }
    }

    public View ActiveView;

    private static void OnSelOptChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
    {
        // The property exists only on this type, so d is this window; m_Handler and m_ExEvent must
        // already be set or these lines throw.
        var window = (d as SelObjectOpt);
        window.WaitingForRevit = true;
        window.m_Handler.request = SelObjectOptRequest.SelChanged;
        window.m_ExEvent.Raise();
    }

    private void Window_Loaded(object sender, RoutedEventArgs e)
    {
        // Picking entry 0 triggers the first SelChanged request; if Opts is empty, this indexer
        // throws.
        SelOpt = Opts[0];
    }
    private void Window_Closing(object sender, CancelEventArgs e)
    {
        // Prevents Window_Closed from disposing the ExternalEvent and releasing the handler while
        // a raised request is still pending.
        if (WaitingForRevit)
            e.Cancel = true;
    }
    private void Window_Closed(object sender, EventArgs e)
    {
        // Detaches XAML bindings before the event and handler are released.
        DataContext = null;
        m_ExEvent.Dispose();
        m_ExEvent = null;
        m_Handler = null;

        ExtApp.thisApp.SelTransformOpt = null;
    }
    /// <summary>
    /// The mouse-event signature lets XAML attach it directly; OkCommand passes nulls, which works
    /// because neither argument is read.
    /// </summary>
    private void EditOption(object sender, MouseButtonEventArgs e)
    {
        Logger.LogDebug($"{nameof(SelObjectOpt)}.{nameof(EditOption)}");
        WaitingForRevit = true;
        m_Handler.request = SelObjectOptRequest.ShowEditDialog;
        m_ExEvent.Raise();
    }
    private void Cancel_Click(object sender, RoutedEventArgs e)
    {
        Logger.LogDebug($"{nameof(SelObjectOpt)}.{nameof(Cancel_Click)}");
        // Routed through Window_Closing, so it has no effect while a request is pending.
        Close();
    }
    #region OkCommand
    /// <summary>
    /// Each read of the property builds a new RelayCommand that can always execute and runs
    /// EditOption.
    /// </summary>
    public ICommand OkCommand => new RelayCommand(OkCommand_Execute, OkCommand_CanExecute);

    private bool OkCommand_CanExecute(object obj)
    {
        return true;
    }

    private void OkCommand_Execute(object obj)
    {
        Logger.LogDebug($"{nameof(SelObjectOpt)}.{nameof(OkCommand_Execute)}");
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
        Logger.LogDebug($"{nameof(SelObjectOpt)}.{nameof(CancelCommand_Execute)}");
        Close();
    }
    #endregion

    #region DeleteCommand
    public ICommand DeleteCommand => new RelayCommand(DeleteCommand_Execute, DeleteCommand_CanExecute);

    private bool DeleteCommand_CanExecute(object obj)
    {
        // Enabled only when an option is selected and its Rule is neither null nor empty; a null
        // SelOpt makes the check see null and disables the command.
        if (string.IsNullOrEmpty(SelOpt?.Rule))
            return false;
        return true;
    }

    private void DeleteCommand_Execute(object obj)
    {
        Logger.LogDebug($"{nameof(SelObjectOpt)}.{nameof(DeleteCommand_Execute)}");

        // The count shown is taken from SelOpt.Elems. Only a Yes raises RemoveOpt; a No changes
        // nothing.
        if (MessageBox.Show("Remove Object Option from (" + SelOpt.Elems.Count + ") object(s)?", "Remove Objecct Option(s)?", MessageBoxButton.YesNo, MessageBoxImage.Question) == MessageBoxResult.Yes)
        {
            WaitingForRevit = true;
            m_Handler.request = SelObjectOptRequest.RemoveOpt;
            m_ExEvent.Raise();
        }
    }
    #endregion

    public SelObjectOpt(View v)
    {
        InitializeComponent();

        ActiveView = v;

        // Starts empty and must be filled by the caller before the window loads, because
        // Window_Loaded reads entry 0.
        Opts = new ObservableCollection<ObjectOpt>();

        // Makes the window its own binding source for the XAML.
        DataContext = this;
    }
}
