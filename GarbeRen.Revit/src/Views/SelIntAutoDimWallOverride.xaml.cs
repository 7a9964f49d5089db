/*
 * Shows the interior wall override options for the current selection in a modeless window and
 * forwards each choice to Revit as a request on a shared handler, raised through an external
 * event. Selecting an option, editing it or removing it sets WaitingForRevit, stores the matching
 * request value on m_Handler and calls m_ExEvent.Raise. While that flag is true the window cannot
 * be closed. On close it disposes the event and clears its entry on ExtApp.thisApp. The caller
 * supplies the view in the constructor and must set m_Handler, m_ExEvent and at least one entry in
 * Opts before the window loads.
 */
using System;
using System.Collections.ObjectModel;
using System.Linq;
using System.Windows;
using System.Windows.Controls;

namespace GarbeRen.Revit.Views
{
    public partial class SelIntAutoDimWallOverride : Window
    {
        /// <summary>
        /// Set to true by each raise. Closing stays blocked until something sets it back to false.
        /// </summary>
        public static readonly DependencyProperty WaitingForRevitProperty =
        DependencyProperty.Register("WaitingForRevit", typeof(bool), typeof(SelIntAutoDimWallOverride));
        public bool WaitingForRevit
        {
            get { return (bool)GetValue(WaitingForRevitProperty); }
            set { SetValue(WaitingForRevitProperty, value); }
        }
        
        public static readonly DependencyProperty SelElemCountProperty =
        DependencyProperty.Register("SelElemCount", typeof(int), typeof(SelIntAutoDimWallOverride));
        public int SelElemCount
        {
            get { return (int)GetValue(SelElemCountProperty); }
            set { SetValue(SelElemCountProperty, value); }
        }

        public static readonly DependencyProperty OptsProperty =
        DependencyProperty.Register("Opts", typeof(ObservableCollection<Models.IntAutoDimWallOverride>), typeof(SelIntAutoDimWallOverride));
        public ObservableCollection<Models.IntAutoDimWallOverride> Opts
        {
            get { return (ObservableCollection<Models.IntAutoDimWallOverride>)GetValue(OptsProperty); }
            set { SetValue(OptsProperty, value); }
        }

        /// <summary>
        /// The change callback sends a SelChanged request for every actual change of the selected
        /// override, including the first assignment in Window_Loaded.
        /// </summary>
        public static readonly DependencyProperty SelOptProperty =
        DependencyProperty.Register("SelOpt", typeof(Models.IntAutoDimWallOverride), typeof(SelIntAutoDimWallOverride), new FrameworkPropertyMetadata { PropertyChangedCallback = new PropertyChangedCallback(OnSelOptChanged) });
        public Models.IntAutoDimWallOverride SelOpt
        {
            get { return (Models.IntAutoDimWallOverride)GetValue(SelOptProperty); }
            set { SetValue(SelOptProperty, value); }
        }

        /// <summary>
        /// Writes the request before calling Raise so the queued event acts on the new selection.
        /// It needs m_Handler and m_ExEvent already assigned, or it throws.
        /// </summary>
        private static void OnSelOptChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            Logger.LogDebug($"{nameof(SelIntAutoDimWallOverride)}.{nameof(OnSelOptChanged)}");
            SelIntAutoDimWallOverride window = (SelIntAutoDimWallOverride)d;
            window.WaitingForRevit = true;
            window.m_Handler.request = SelIntAutoDimWallOverrideRequest.SelChanged;
            window.m_ExEvent.Raise();
        }

        public SelIntAutoDimWallOverrideHandler m_Handler;
        public Autodesk.Revit.UI.ExternalEvent m_ExEvent;
        /// <summary>
        /// Holds the view passed to the constructor as a public field for other code to read.
        /// </summary>
        public Autodesk.Revit.DB.View ActiveView;
        public SelIntAutoDimWallOverride(Autodesk.Revit.DB.View v)
        {
            InitializeComponent();
            ActiveView = v;
            Opts = new ObservableCollection<Models.IntAutoDimWallOverride>();
            DataContext = this;
        }

        private void Window_Loaded(object sender, RoutedEventArgs e)
        {
            // An empty Opts makes this index throw. A non-empty one selects the first override
            // and, through OnSelOptChanged, sends the initial request to Revit.
            SelOpt = Opts[0];
        }

        /// <summary>
        /// Keeps the window and its external event alive while a request to Revit is still pending.
        /// </summary>
        private void Window_Closing(object sender, System.ComponentModel.CancelEventArgs e)
        {
            if (WaitingForRevit)
                e.Cancel = true;
        }

        /// <summary>
        /// Releases bindings and the external event and clears the ExtApp.thisApp reference.
        /// m_ExEvent must still be set here, because Dispose is called on it without a check.
        /// </summary>
        private void Window_Closed(object sender, EventArgs e)
        {
            DataContext = null;
            m_ExEvent.Dispose();
            m_ExEvent = null;
            m_Handler = null;
            ExtApp.thisApp.SelIntAutoDimWallOverride = null;
        }

        /// <summary>
        /// Shared by a mouse edit and OkCommand; the null arguments from OkCommand are fine because
        /// neither is used.
        /// </summary>
        private void EditOption(object sender, System.Windows.Input.MouseButtonEventArgs e)
        {
            Logger.LogDebug($"{nameof(SelIntAutoDimWallOverride)}.{nameof(EditOption)}");
            WaitingForRevit = true;
            m_Handler.request = SelIntAutoDimWallOverrideRequest.ShowEditDialog;
            m_ExEvent.Raise();
        }

        private void Cancel_Click(object sender, RoutedEventArgs e)
        {
            Logger.LogDebug($"{nameof(SelIntAutoDimWallOverride)}.{nameof(Cancel_Click)}");
            Close();
        }
        
        /// <summary>
        /// Each read builds a new RelayCommand. Its can-execute check is always true.
        /// </summary>
        public System.Windows.Input.ICommand OkCommand
        {
            get
            {
                return new RelayCommand(OkCommand_Execute, OkCommand_CanExecute);
            }
        }

        private bool OkCommand_CanExecute(object obj)
        {
            return true;
        }

        private void OkCommand_Execute(object obj)
        {
            Logger.LogDebug($"{nameof(SelIntAutoDimWallOverride)}.{nameof(OkCommand_Execute)}");
            EditOption(null, null);
        }

        public System.Windows.Input.ICommand CancelCommand
        {
            get
            {
                return new RelayCommand(CancelCommand_Execute, CancelCommand_CanExecute);
            }
        }

        private bool CancelCommand_CanExecute(object obj)
        {
            return true;
        }

        private void CancelCommand_Execute(object obj)
        {
            Logger.LogDebug($"{nameof(SelIntAutoDimWallOverride)}.{nameof(CancelCommand_Execute)}");
            Close();
        }

        public System.Windows.Input.ICommand DeleteCommand
        {
            get
            {
                return new RelayCommand(DeleteCommand_Execute, DeleteCommand_CanExecute);
            }
        }

        /// <summary>
        /// Enabled as soon as any entry in SelOpt.Views has IsChecked equal to true; a false or
        /// null IsChecked does not count, and no selected option disables it.
        /// </summary>
        private bool DeleteCommand_CanExecute(object obj)
        {
            if (SelOpt == null) return false;
            foreach (var tmpViewModel in SelOpt.Views)
            {
                if (tmpViewModel.IsChecked == true) return true;
            }

            return false;
        }

        private void DeleteCommand_Execute(object obj)
        {
            Logger.LogDebug($"{nameof(SelIntAutoDimWallOverride)}.{nameof(DeleteCommand_Execute)}");
            // The count in the prompt comes from SelOpt.Elems, e.g. 2 walls give "(2) wall(s)".
            // Only a Yes answer marks the window busy and raises RemoveOpt.
            if (MessageBox.Show("Remove Wall Override from (" + SelOpt.Elems.Count + ") wall(s)?", "Remove Wall Override(s)?", MessageBoxButton.YesNo, MessageBoxImage.Warning) == MessageBoxResult.Yes)
            {
                WaitingForRevit = true;
                m_Handler.request = SelIntAutoDimWallOverrideRequest.RemoveOpt;
                m_ExEvent.Raise();
            }
        }
    }
}
