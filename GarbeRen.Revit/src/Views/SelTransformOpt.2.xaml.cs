/*
 * Backs a WPF window that lists transform options in Opts for a selection in a Revit view and
 * passes user actions to Revit through an ExternalEvent. Selecting another option, editing and
 * removing each write a SelTransOptRequest value into m_Handler.request, set WaitingForRevit and
 * raise m_ExEvent, so the Revit-side work happens later in Revit's own context. Closing is refused
 * while WaitingForRevit is true, and a completed close disposes the event and clears the app-level
 * reference. Opts must hold at least one option, and m_Handler and m_ExEvent must be assigned,
 * before the window loads, because loading selects the first option and that already raises the
 * event.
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
using System.Windows.Media;

namespace GarbeRen.Revit.Views
{
    /// <summary>
    /// Interaction logic for SelTransformOpt.xaml
    /// </summary>
    public partial class SelTransformOpt : Window
    {
        /// <summary>
        /// Carries the pending request; every action writes request before calling Raise, so the
        /// latest action is the one stored when the event runs.
        /// </summary>
        public SelTransOptHandler m_Handler;
        public ExternalEvent m_ExEvent;
        public View ActiveView;

        /// <summary>
        /// Turned on with every raised request; Window_Closing cancels any close while it stays
        /// true.
        /// </summary>
        public bool WaitingForRevit
        {
            get { return (bool)GetValue(WaitingForRevitProperty); }
            set { SetValue(WaitingForRevitProperty, value); }
        }

        public static readonly DependencyProperty WaitingForRevitProperty =
            DependencyProperty.Register("WaitingForRevit", typeof(bool), typeof(SelTransformOpt));

        public int SelElemCount
        {
            get { return (int)GetValue(SelElemCountProperty); }
            set { SetValue(SelElemCountProperty, value); }
        }

        public static readonly DependencyProperty SelElemCountProperty =
            DependencyProperty.Register("SelElemCount", typeof(int), typeof(SelTransformOpt));

        public ObservableCollection<TransformOpt> Opts
        {
            get { return (ObservableCollection<TransformOpt>)GetValue(OptsProperty); }
            set { SetValue(OptsProperty, value); }
        }

        public static readonly DependencyProperty OptsProperty =
            DependencyProperty.Register("Opts", typeof(ObservableCollection<TransformOpt>), typeof(SelTransformOpt));

        public TransformOpt SelOpt
        {
            get { return (TransformOpt)GetValue(SelOptProperty); }
            set { SetValue(SelOptProperty, value); }
        }

        public static readonly DependencyProperty SelOptProperty =
            DependencyProperty.Register("SelOpt", typeof(TransformOpt), typeof(SelTransformOpt),
            new FrameworkPropertyMetadata(new PropertyChangedCallback(OnSelOptChanged)));

        /// <summary>
        /// The callback is static, so the log line names the class and method as fixed strings; it
        /// runs only when SelOpt changes to a different object, and then sends SelChanged to Revit.
        /// </summary>
        private static void OnSelOptChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            Logger.LogDebug(String.Format("{0}.{1}", "SelTransformOpt", "OnSelOptChanged"));
            var Control = d as SelTransformOpt;
            if (Control == null) return;
            Control.WaitingForRevit = true;
            Control.m_Handler.request = SelTransOptRequest.SelChanged;
            Control.m_ExEvent.Raise();
        }

        /// <summary>
        /// Assigning the first option moves SelOpt off null, which fires OnSelOptChanged and raises
        /// the first request; an empty Opts makes this index throw.
        /// </summary>
        private void Window_Loaded(object sender, RoutedEventArgs e)
        {
            SelOpt = Opts[0];
        }

        private void Window_Closing(object sender, CancelEventArgs e)
        {
            // Keeping the window open keeps m_Handler and m_ExEvent alive while a raised request
            // is still pending.
            if (WaitingForRevit) e.Cancel = true;
        }

        private void Window_Closed(object sender, EventArgs e)
        {
            // Reached only after the close was not cancelled: the event is disposed and
            // ExtApp.thisApp.SelTransformOpt cleared so the app no longer reaches this window.
            DataContext = null;
            m_ExEvent.Dispose();
            m_ExEvent = null;
            m_Handler = null;
            ExtApp.thisApp.SelTransformOpt = null;
        }
            
        private void EditOption(object sender, MouseButtonEventArgs e)
        {
            Logger.LogDebug(String.Format("{0}.{1}", this.GetType().Name, MethodBase.GetCurrentMethod().Name));
            WaitingForRevit = true;
            m_Handler.request = SelTransOptRequest.ShowEditDialog;
            m_ExEvent.Raise();
        }

        private void Cancel_Click(object sender, RoutedEventArgs e)
        {
            Logger.LogDebug(String.Format("{0}.{1}", this.GetType().Name, MethodBase.GetCurrentMethod().Name));
            // Close goes through Window_Closing and therefore does nothing while WaitingForRevit
            // is true.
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
            // EditOption does not use its sender or event arguments, so both are passed as null.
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
            // Returns false only when SelOpt has at least one condition and the first condition's
            // Rule is null or empty; a null SelOpt or an empty Conditions leaves delete enabled.
            // Example: one condition with Rule "" disables it, Rule "x" enables it.
            if (SelOpt?.Conditions.Count > 0 && String.IsNullOrEmpty(SelOpt.Conditions[0].Rule)) return false;
            return true;
        }

        private void DeleteCommand_Execute(object obj)
        {
            Logger.LogDebug(String.Format("{0}.{1}", this.GetType().Name, MethodBase.GetCurrentMethod().Name));
            // Revit is only asked to remove the option after a Yes answer; the prompt states how
            // many elements the option is attached to.
            if (MessageBox.Show("Remove Transform Option from (" + SelOpt.Elems.Count.ToString() + ") object(s)?", "Remove Transform Option(s)?", MessageBoxButton.YesNo, MessageBoxImage.Question) == MessageBoxResult.Yes)
            {
                WaitingForRevit = true;
                m_Handler.request = SelTransOptRequest.RemoveOpt;
                m_ExEvent.Raise();
            }
        }

        /// <summary>
        /// Opts starts as an empty collection and the window is its own DataContext, so XAML binds
        /// straight to these dependency properties.
        /// </summary>
        public SelTransformOpt(View _view)
        {
            InitializeComponent();
            ActiveView = _view;
            Opts = new ObservableCollection<TransformOpt>();
            DataContext = this;
        }
    }
}
