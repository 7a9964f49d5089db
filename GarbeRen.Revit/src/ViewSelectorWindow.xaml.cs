/*
 * Shows a dialog for picking a view, bound to a ViewSelectorViewModel, and provides a static event
 * that lets other code ask an open dialog to close. The window subscribes to WindowEvents when it
 * loads and unsubscribes when it closes. RaiseViewSelectorCloseWindow clears isOpen and then
 * invokes every subscribed handler, and a guard flag lets each window close only once. The radio
 * button swaps the view model's filtered list between section and elevation views. A combo box
 * selection pushes the chosen item into the view model and calls ChangeView once an origin is set.
 */
using GarbeRen.Revit.ViewModels;
using System;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using System.Windows.Media;
using ComboBox = System.Windows.Controls.ComboBox;

namespace GarbeRen.Revit
{
    /// <summary>
    /// Interaction logic for ViewSelectorWindow.xaml
    /// </summary>
    public partial class ViewSelectorWindow : Window
    {
        public ViewSelectorViewModel ViewModel { get; set; }
        bool isClosing;

        public ViewSelectorWindow( ViewSelectorViewModel viewModel)
        {
            // The close-request subscription waits until Loaded and is removed on Closed, so the
            // static event holds no reference to a window that has closed.
            Loaded += MyWindow_Loaded;
            Closed += MyWindow_Closed;
            isClosing = false;
            InitializeComponent();
            ViewModel = viewModel;
            DataContext = viewModel;
        }

        private void OK_Click(object sender, RoutedEventArgs e)
        {
            // For a window shown with ShowDialog, setting DialogResult makes ShowDialog return
            // true.
            DialogResult = true;
            this.Close();

        }

        private void NumericOnly(object sender, TextCompositionEventArgs e)
        {
            // Marking input as handled stops it from reaching the text box, so "5" is accepted and
            // "a" is swallowed.
            e.Handled = !Microsoft.VisualBasic.Information.IsNumeric(e.Text);
        }

        private void Window_Closing(object sender, System.ComponentModel.CancelEventArgs e)
        {
          
            ViewModel.OnWindowClosing();
        }

        private void MyWindow_Loaded(object sender, RoutedEventArgs e)
        {
            WindowEvents.RequestViewSelectorCloseWindow += HandleCloseRequest;
        }

        private void MyWindow_Closed(object sender, EventArgs e)
        {
            WindowEvents.RequestViewSelectorCloseWindow -= HandleCloseRequest;
            isClosing = false;
        }

        private void HandleCloseRequest()
        {
            PerformWindowClose();
        }

        private void PerformWindowClose()
        {
            // This guard ignores requests that arrive before the window loads or while a close is
            // already under way, so repeated raises cause only one Close.
            if (IsLoaded && !isClosing)
            {
                isClosing = true;
               WindowEvents.isOpen = true;
                this.Close(); 
            }
        }

        private void RadioButton_Checked(object sender, RoutedEventArgs e)
        {
            // Checked shows section views and unchecked shows elevation views, so the radio
            // button's state alone decides which list is shown.
            this.ViewModel.FilteredViews = this.ViewModel.SectionViews;
        }

        private void RadioButton_Unchecked(object sender, RoutedEventArgs e)
        {
            this.ViewModel.FilteredViews = this.ViewModel.ElevationViews;
        }

        private void ComboBox_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            // This assumes the sender is a ComboBox holding ViewItem objects, and an empty
            // selection casts to null.
            ViewModel.SelectedView = (ViewItem)((ComboBox)sender).SelectedItem;
            this.ViewModel.IsVisible = Visibility.Visible;
            this.ViewModel.IsReferencePlaneEnabled =  Brushes.Black;

            // With no origin chosen, the selection is only stored and the view is not changed yet.
            if (this.ViewModel.SelectedOrigin != null)
            {
                this.ViewModel.ChangeView();
            } 
        }
    }

    public static class WindowEvents
    {
        public static bool isOpen = false;
        public delegate void RequestViewSelectorCloseWindowEventHandler();

        /// <summary>
        /// This private backing event can be fired only from RaiseViewSelectorCloseWindow, and
        /// other code can only add or remove handlers through the public accessor.
        /// </summary>
        private static event RequestViewSelectorCloseWindowEventHandler RequestViewSelectorCloseWindowEvent;

        public static event RequestViewSelectorCloseWindowEventHandler RequestViewSelectorCloseWindow
        {
            add { RequestViewSelectorCloseWindowEvent += value; }
            remove { RequestViewSelectorCloseWindowEvent -= value; }
        }

        public static void RaiseViewSelectorCloseWindow()
        {
            isOpen = false;
            // The null-conditional call skips the invoke when no window is subscribed, but isOpen
            // has already been cleared by then.
            RequestViewSelectorCloseWindowEvent?.Invoke();
        }
    }
}
