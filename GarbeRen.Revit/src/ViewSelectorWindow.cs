/*
 * A WPF dialog for picking a view, bound to a ViewSelectorViewModel that holds the lists, the
 * selection and the view change. A radio button switches the combo box's list between section and
 * elevation views. Choosing an item pushes it into the view model and, once an origin exists,
 * applies it. Outside code can close the open window through the static WindowEvents event, which
 * the window listens to only while it is loaded.
 */
using GarbeRen.Revit.ViewModels;
using Microsoft.VisualBasic.CompilerServices;
using System;
using System.Diagnostics;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using System.Windows.Media;

namespace GarbeRen.Revit;
public partial class ViewSelectorWindow : Window
{
    [DebuggerBrowsable(DebuggerBrowsableState.Never)]
    private ViewModels.ViewSelectorViewModel _ViewModel;

    /// <summary>
    /// Guards PerformWindowClose so that repeated close requests call Close at most once per
    /// opening.
    /// </summary>
    private bool isClosing;

    public ViewModels.ViewSelectorViewModel ViewModel
    {
        get
        {
            return _ViewModel;
        }

        set
        {
            _ViewModel = value;
        }
    }

    public ViewSelectorWindow(ViewSelectorViewModel viewModel)
    {
        // Close requests are subscribed at Loaded rather than here, so a window that is built but
        // never shown does not react to them.
        Loaded += MyWindow_Loaded;
        Closed += MyWindow_Closed;
        isClosing = false; // Reset flag when the window is reopened

        InitializeComponent();

        this.ViewModel = viewModel;
        // The view model serves both as the XAML binding source and as the target of the
        // code-behind handlers, so both act on one instance.
        DataContext = viewModel;

    }

    private void OK_Click(object sender, RoutedEventArgs e)
    {
        DialogResult = true;
        Close();
    }

    private void NumericOnly(object sender, TextCompositionEventArgs e)
    {
        // Marking the event handled drops the typed text, so only input such as "5" reaches the
        // box, while "a" is blocked.
        e.Handled = !Versioned.IsNumeric(e.Text);
    }

    private void Window_Closing(object sender, System.ComponentModel.CancelEventArgs e)
    {
        // Runs for every way the window closes: OK, the external request or the title bar.
        ViewModel.OnWindowClosing();
    }

    private void MyWindow_Loaded(object sender, RoutedEventArgs e)
    {
        WindowEvents.RequestViewSelectorCloseWindow += HandleCloseRequest;
    }

    private void MyWindow_Closed(object sender, EventArgs e)
    {
        // Unsubscribe from the event to avoid memory leaks
        WindowEvents.RequestViewSelectorCloseWindow -= HandleCloseRequest;
        isClosing = false; // Reset flag when the window is closed
    }

    private void HandleCloseRequest()
    {
        // Perform the actual window close logic
        PerformWindowClose();
    }

    private void PerformWindowClose()
    {
        // IsLoaded is false before the window is shown and after it closes, so stale requests are
        // ignored.
        if (IsLoaded && !isClosing) // Check if the window is loaded and not already closing
        {
            isClosing = true; // Set a flag to indicate the window is being closed
            WindowEvents.isOpen = true;
            Close(); // Close the window
        }
    }

    private void RadioButton_Checked(object sender, RoutedEventArgs e)
    {
        // Checked shows section views, and unchecking falls back to elevation views.
        ViewModel.FilteredViews = ViewModel.SectionViews;
    }

    private void RadioButton_Unchecked(object sender, RoutedEventArgs e)
    {
        ViewModel.FilteredViews = ViewModel.ElevationViews;
    }

    private void ComboBox_SelectionChanged(object sender, SelectionChangedEventArgs e)
    {
        // Casts assume the sender is a ComboBox of ViewItem entries; a cleared selection yields
        // null.
        ViewModel.SelectedView = (ViewItem)((ComboBox)sender).SelectedItem;
        ViewModel.IsVisible = Visibility.Visible;
        ViewModel.IsReferencePlaneEnabled = Brushes.Black;
        // Without an origin the selection is only recorded, and ChangeView is not run.
        if (ViewModel.SelectedOrigin is not null)
        {
            ViewModel.ChangeView();
        }
    }
}

public static class WindowEvents
{
    public delegate void RequestViewSelectorCloseWindowEventHandler();
    [DebuggerBrowsable(DebuggerBrowsableState.Never)]
    private static RequestViewSelectorCloseWindowEventHandler RequestViewSelectorCloseWindowEvent;

    public static bool isOpen = false;

    // Public event handlers
    public static event RequestViewSelectorCloseWindowEventHandler RequestViewSelectorCloseWindow
    {
        // Delegate.Combine builds a multicast list, so adding the same handler twice makes it run
        // twice.
        add => RequestViewSelectorCloseWindowEvent = (RequestViewSelectorCloseWindowEventHandler)System.Delegate.Combine(RequestViewSelectorCloseWindowEvent, value);
        remove => RequestViewSelectorCloseWindowEvent = (RequestViewSelectorCloseWindowEventHandler)System.Delegate.Remove(RequestViewSelectorCloseWindowEvent, value);
    }

    // Raise the event
    public static void RaiseViewSelectorCloseWindow()
    {
        // isOpen is cleared before the handlers run, so a handler that sets it, as
        // PerformWindowClose does, leaves it true.
        isOpen = false;
        // With no subscriber the call does nothing.
        RequestViewSelectorCloseWindowEvent?.Invoke();
    }
}
