using System;
using System.Collections.ObjectModel;
using System.Windows;
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;
using GarbeRen.Revit.Models;

namespace GarbeRen.Revit.Views
{
    /// <summary>
    /// The Section/Elevation View Marker window (modeless): the project's section and elevation
    /// views by type, with tools to save each view's marker location, move viewers back to it or to
    /// picked points, open and duplicate views. Each tool runs in ViewSectionMarkerHandler.
    /// </summary>
    public partial class ViewSectionMarker : Window
    {
        public Document doc;
        public ViewSectionMarkerHandler m_Handler;
        public ExternalEvent m_ExEvent;

        public static readonly DependencyProperty ViewSectionGroupsProperty =
            DependencyProperty.Register("ViewSectionGroups", typeof(ObservableCollection<ViewSectionGroup>), typeof(ViewSectionMarker));
        public ObservableCollection<ViewSectionGroup> ViewSectionGroups
        {
            get => (ObservableCollection<ViewSectionGroup>)GetValue(ViewSectionGroupsProperty);
            set => SetValue(ViewSectionGroupsProperty, value);
        }

        /// <summary>True while a request is with Revit; the window takes no new one meanwhile.</summary>
        public static readonly DependencyProperty WaitingForRevitProperty =
            DependencyProperty.Register("WaitingForRevit", typeof(bool), typeof(ViewSectionMarker),
                new PropertyMetadata(false, (d, e) => ((ViewSectionMarker)d).IsEnabled = !(bool)e.NewValue));
        public bool WaitingForRevit
        {
            get => (bool)GetValue(WaitingForRevitProperty);
            set => SetValue(WaitingForRevitProperty, value);
        }

        public ViewSectionMarker(Document doc)
        {
            InitializeComponent();
            this.doc = doc;
            ViewSectionGroups = new ObservableCollection<ViewSectionGroup>();
            DataContext = this;
        }

        /// <summary>Reloads the views from the document.</summary>
        public void RefreshAll() => Send(ViewSectionMarkerHandlerRequest.Refresh, false);

        /// <summary>
        /// Hands the request to Revit; requests about one view wait for a view (not a group) to be
        /// selected.
        /// </summary>
        private void Send(ViewSectionMarkerHandlerRequest request, bool needsView = true)
        {
            if (WaitingForRevit || m_ExEvent == null) return;
            if (needsView && !(tvViewSectionGroups.SelectedItem is ViewSectionModel))
            {
                MessageBox.Show("Select a section or elevation view first.", "GarbeRen", MessageBoxButton.OK, MessageBoxImage.Information);
                return;
            }
            WaitingForRevit = true;
            m_Handler.request = request;
            m_ExEvent.Raise();
        }

        private void tvViewSectionGroups_SelectedItemChanged(object sender, RoutedPropertyChangedEventArgs<object> e)
        {
            if (e.NewValue is ViewSectionModel) Send(ViewSectionMarkerHandlerRequest.SelChanged);
        }

        private void SetLocation_Click(object sender, RoutedEventArgs e) => Send(ViewSectionMarkerHandlerRequest.SetLocation);
        private void UnsetLocation_Click(object sender, RoutedEventArgs e) => Send(ViewSectionMarkerHandlerRequest.UnsetLocation);
        private void MoveToPoint_Click(object sender, RoutedEventArgs e) => Send(ViewSectionMarkerHandlerRequest.MoveToPoint);
        private void MoveFromToPoint_Click(object sender, RoutedEventArgs e) => Send(ViewSectionMarkerHandlerRequest.MoveFromToPoint);
        private void GoToView_Click(object sender, RoutedEventArgs e) => Send(ViewSectionMarkerHandlerRequest.GoToView);
        private void Duplicate_Click(object sender, RoutedEventArgs e) => Send(ViewSectionMarkerHandlerRequest.Duplicate);
        private void DuplicateWithDetailing_Click(object sender, RoutedEventArgs e) => Send(ViewSectionMarkerHandlerRequest.DuplicateWithDetailing);
        private void DuplicateAsDependent_Click(object sender, RoutedEventArgs e) => Send(ViewSectionMarkerHandlerRequest.DuplicateAsDependent);
        private void Refresh_Click(object sender, RoutedEventArgs e) => RefreshAll();
        private void Close_Click(object sender, RoutedEventArgs e) => Close();

        private void MoveToSetLocation_Click(object sender, RoutedEventArgs e)
        {
            if (tvViewSectionGroups.SelectedItem is ViewSectionModel vsm && vsm.Marker == null)
            {
                MessageBox.Show("This view has no set location.", "GarbeRen", MessageBoxButton.OK, MessageBoxImage.Information);
                return;
            }
            Send(ViewSectionMarkerHandlerRequest.MoveToSetLocation);
        }

        private void MoveAllToSetLocations_Click(object sender, RoutedEventArgs e) => Send(ViewSectionMarkerHandlerRequest.MoveAllToSetLocations, false);

        /// <summary>
        /// The external event is released and the application forgets the window, so the command
        /// opens a new one next time.
        /// </summary>
        private void Window_Closed(object sender, EventArgs e)
        {
            DataContext = null;
            m_ExEvent?.Dispose();
            m_ExEvent = null;
            m_Handler = null;
            ExtApp.thisApp.ViewSectionMarker = null;
        }
    }
}
