/*
 * Backs a WPF window that lists text options in Opts for a selection in a Revit view and forwards
 * user actions to Revit through an ExternalEvent. Each action that needs the Revit API (a new
 * selected option, editing, removing) stores a SelTextOptRequest value in m_Handler.request, sets
 * WaitingForRevit and then raises m_ExEvent, so the handler does the work later in Revit's own
 * context. While WaitingForRevit is true the window refuses to close. The caller must fill Opts
 * and assign m_Handler and m_ExEvent before the window loads, because loading selects the first
 * option and that selection already raises the event.
 */
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;
using GarbeRen.Revit.Helpers;
using GarbeRen.Revit.Models;
using System;
using System.Collections.ObjectModel;
using System.ComponentModel;
using System.Reflection;
using System.Windows;
using System.Windows.Input;

namespace GarbeRen.Revit.Views
{
    /// <summary>
    /// Interaction logic for SelTextOpt.xaml
    /// </summary>
    public partial class SelTextOpt : Window
    {
        /// <summary>
        /// Holds the pending request; each action assigns request just before Raise, so the value
        /// stored last is the one present when the event runs.
        /// </summary>
        public SelTextOptHandler m_Handler;
        public ExternalEvent m_ExEvent;
        public View ActiveView;

        /// <summary>
        /// Set true whenever a request is raised; Window_Closing reads it to block closing for as
        /// long as it stays true.
        /// </summary>
        public bool WaitingForRevit
        {
            get { return (bool)GetValue(WaitingForRevitProperty); }
            set { SetValue(WaitingForRevitProperty, value); }
        }

        public static readonly DependencyProperty WaitingForRevitProperty =
            DependencyProperty.Register("WaitingForRevit", typeof(bool), typeof(SelTextOpt));

        public int SelElemCount
        {
            get { return (int)GetValue(SelElemCountProperty); }
            set { SetValue(SelElemCountProperty, value); }
        }

        public static readonly DependencyProperty SelElemCountProperty =
            DependencyProperty.Register("SelElemCount", typeof(int), typeof(SelTextOpt));

        public ObservableCollection<TextOpt> Opts
        {
            get { return (ObservableCollection<TextOpt>)GetValue(OptsProperty); }
            set { SetValue(OptsProperty, value); }
        }

        public static readonly DependencyProperty OptsProperty =
            DependencyProperty.Register("Opts", typeof(ObservableCollection<TextOpt>), typeof(SelTextOpt));

        public TextOpt SelOpt
        {
            get { return (TextOpt)GetValue(SelOptProperty); }
            set { SetValue(SelOptProperty, value); }
        }

        public static readonly DependencyProperty SelOptProperty =
            DependencyProperty.Register("SelOpt", typeof(TextOpt), typeof(SelTextOpt),
            new FrameworkPropertyMetadata(new PropertyChangedCallback(OnSelOptChanged)));

        /// <summary>
        /// Fires only when SelOpt takes a value different from the old one, so picking the same
        /// option again sends nothing; a new choice reaches Revit as SelChanged.
        /// </summary>
        private static void OnSelOptChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            var Control = d as SelTextOpt;
            if (Control == null) return;
            Control.WaitingForRevit = true;
            Control.m_Handler.request = SelTextOptRequest.SelChanged;
            Control.m_ExEvent.Raise();
        }

        private void Window_Loaded(object sender, RoutedEventArgs e)
        {
            // Moving SelOpt from null to the first option triggers OnSelOptChanged, so the first
            // request is raised on load; an empty Opts makes this index throw.
            SelOpt = Opts[0];
        }

        private void Window_Closing(object sender, CancelEventArgs e)
        {
            // Cancelling the close keeps the window, m_Handler and m_ExEvent alive while a raised
            // request is still pending.
            if (WaitingForRevit) e.Cancel = true;
        }

        private void Window_Closed(object sender, EventArgs e)
        {
            // Runs only after a close has gone through: the event is disposed and the app-level
            // reference cleared so ExtApp.thisApp no longer reaches the closed window.
            DataContext = null;
            m_ExEvent.Dispose();
            m_ExEvent = null;
            m_Handler = null;
            ExtApp.thisApp.SelTextOpt = null;
        }
            
        private void EditOption(object sender, MouseButtonEventArgs e)
        {
            Logger.LogDebug(String.Format("{0}.{1}", this.GetType().Name, MethodBase.GetCurrentMethod().Name));
            WaitingForRevit = true;
            m_Handler.request = SelTextOptRequest.ShowEditDialog;
            m_ExEvent.Raise();
        }

        private void Cancel_Click(object sender, RoutedEventArgs e)
        {
            Logger.LogDebug(String.Format("{0}.{1}", this.GetType().Name, MethodBase.GetCurrentMethod().Name));
            // Close passes through Window_Closing, so this has no effect while WaitingForRevit is
            // true.
            this.Close();
        }
        
        public ICommand OkCommand => new RelayCommand(OkCommand_Execute, OkCommand_CanExecute);
        
        private bool OkCommand_CanExecute(object obj)
        {
            return true;
        }

        private void OkCommand_Execute(object obj)
        {
            Logger.LogDebug(String.Format("{0}.{1}", this.GetType().Name, MethodBase.GetCurrentMethod().Name));
            // EditOption ignores its sender and event arguments, so null is passed for both.
            EditOption(null, null);
        }

        public ICommand CancelCommand => new RelayCommand(CancelCommand_Execute, CancelCommand_CanExecute);

        private bool CancelCommand_CanExecute(object obj)
        {
            return true;
        }

        private void CancelCommand_Execute(object obj)
        {
            Logger.LogDebug(String.Format("{0}.{1}", this.GetType().Name, MethodBase.GetCurrentMethod().Name));
            this.Close();
        }

        public ICommand DeleteCommand => new RelayCommand(DeleteCommand_Execute, DeleteCommand_CanExecute);

        private bool DeleteCommand_CanExecute(object obj)
        {
            // Delete is disabled only when the selected option has conditions and the first one's
            // Rule is null or empty; with SelOpt null or no conditions it stays enabled. Example:
            // Conditions holding one condition with Rule "" gives false, an empty Conditions gives
            // true.
            if (SelOpt?.Conditions.Count > 0 && String.IsNullOrEmpty(SelOpt.Conditions[0].Rule)) return false;
            return true;
        }

        private void DeleteCommand_Execute(object obj)
        {
            Logger.LogDebug(String.Format("{0}.{1}", this.GetType().Name, MethodBase.GetCurrentMethod().Name));
            // Nothing is sent to Revit unless the user answers Yes; the prompt shows how many
            // elements the option covers.
            if (MessageBox.Show("Remove Text Option from (" + SelOpt.Elems.Count.ToString() + ") object(s)?", "Remove Text Option(s)?", MessageBoxButton.YesNo, MessageBoxImage.Question) == MessageBoxResult.Yes)
            {
                WaitingForRevit = true;
                m_Handler.request = SelTextOptRequest.RemoveOpt;
                m_ExEvent.Raise();
            }
        }

        /// <summary>
        /// Opts starts empty and DataContext is the window itself, so XAML bindings read these
        /// dependency properties directly.
        /// </summary>
        public SelTextOpt(View _view)
        {
            InitializeComponent();
            ActiveView = _view;
            Opts = new ObservableCollection<TextOpt>();
            DataContext = this;
        }
    }
}
