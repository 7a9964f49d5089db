/*
 * Modeless WPF window that shows the linked-file options of the current Revit selection and passes
 * each user action to Revit through an ExternalEvent. Every action does three things in order: it
 * stores a request code on the shared handler, sets WaitingForRevit, and raises the event. The
 * handler then runs later inside Revit's API context and reads which request to serve. While
 * WaitingForRevit is true the window refuses to close, and on close it disposes the event and
 * drops its references. The creator must attach m_Handler and m_ExEvent and fill Opts before the
 * window loads, because loading selects Opts[0].
 */
using Autodesk.Revit.DB;
using Autodesk.Revit.UI.Events;
using GarbeRen.Revit.Helpers;
using GarbeRen.Revit.Models;
using System;
using System.Linq;
using System.Windows;
using System.Windows.Input;
using System.Collections.ObjectModel;
using Autodesk.Revit.UI;

namespace GarbeRen.Revit.Views
{
    /// <summary>
    /// Interaction logic for SelLinkedFileOpt.xaml
    /// </summary>
    public partial class SelLinkedFileOpt : Window
    {
        /// <summary>
        /// Shared with the external event: its request field tells the handler which action to
        /// perform when Revit runs the event. The creator must assign it before any request is
        /// raised.
        /// </summary>
        public SelLinkedFileOptHandler m_Handler;
        /// <summary>
        /// Queues the handler to run in Revit's API context. The creator assigns it, and
        /// Window_Closed disposes and clears it.
        /// </summary>
        public ExternalEvent m_ExEvent;
        public Autodesk.Revit.DB.View ActiveView;

        /// <summary>
        /// Set to true just before each request is raised. Nothing in this class sets it back to
        /// false, so closing stays blocked until another party clears it.
        /// </summary>
        public static readonly DependencyProperty WaitingForRevitProperty =
                    DependencyProperty.Register("WaitingForRevit",
                    typeof(bool), typeof(SelLinkedFileOpt));
        public bool WaitingForRevit
        {
            get => (bool)GetValue(WaitingForRevitProperty);
            set => SetValue(WaitingForRevitProperty, value);
        }

        public static readonly DependencyProperty SelElemCountProperty =
                    DependencyProperty.Register("SelElemCount",
                    typeof(int), typeof(SelLinkedFileOpt));
        public int SelElemCount
        {
            get => (int)GetValue(SelElemCountProperty);
            set => SetValue(SelElemCountProperty, value);
        }

        public static readonly DependencyProperty OptsProperty =
                    DependencyProperty.Register("Opts",
                    typeof(ObservableCollection<LinkedFileOpt>), typeof(SelLinkedFileOpt));
        public ObservableCollection<LinkedFileOpt> Opts
        {
            get => (ObservableCollection<LinkedFileOpt>)GetValue(OptsProperty);
            set => SetValue(OptsProperty, value);
        }

        /// <summary>
        /// The change callback makes every new selection raise a SelChanged request, including the
        /// first one set on load.
        /// </summary>
        public static readonly DependencyProperty SelOptProperty =
                    DependencyProperty.Register("SelOpt",
                    typeof(LinkedFileOpt), typeof(SelLinkedFileOpt),
                    new FrameworkPropertyMetadata(OnSelOptChanged));
        public LinkedFileOpt SelOpt
        {
            get => (LinkedFileOpt)GetValue(SelOptProperty);
            set => SetValue(SelOptProperty, value);
        }

        /// <summary>
        /// WPF calls this only when the value actually differs, so picking the same option again
        /// sends nothing. The request code is stored before Raise so that the handler sees the new
        /// code when it runs.
        /// </summary>
        private static void OnSelOptChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            SelLinkedFileOpt selLinkOpt = (SelLinkedFileOpt)d;
            selLinkOpt.WaitingForRevit = true;
            selLinkOpt.m_Handler.request = SelLinkedFileOptRequest.SelChanged;
            selLinkOpt.m_ExEvent.Raise();
        }

        public static readonly DependencyProperty SelLinkPathProperty =
                    DependencyProperty.Register("SelLinkPath",
                    typeof(string), typeof(SelLinkedFileOpt));
        public string SelLinkPath
        {
            get => (string)GetValue(SelLinkPathProperty);
            set => SetValue(SelLinkPathProperty, value);
        }

        public static readonly DependencyProperty RevitLinksProperty =
                    DependencyProperty.Register("RevitLinks",
                    typeof(ObservableCollection<RevitLinkModel>), typeof(SelLinkedFileOpt));
        public ObservableCollection<RevitLinkModel> RevitLinks
        {
            get => (ObservableCollection<RevitLinkModel>)GetValue(RevitLinksProperty);
            set => SetValue(RevitLinksProperty, value);
        }

        private void Window_Loaded(object sender, RoutedEventArgs e)
        {
            // Opts must hold at least one item, or the index throws. SelOpt starts as null, so
            // this assignment fires OnSelOptChanged and sends the first SelChanged request.
            SelOpt = Opts[0];
        }

        private void Window_Closing(object sender, System.ComponentModel.CancelEventArgs e)
        {
            // The Cancel button, CancelCommand and the title-bar close all pass through here, so
            // none of them can close the window while a request is pending.
            if (WaitingForRevit)
                e.Cancel = true; // cancel closing event if waiting for revit
        }

        private void Window_Closed(object sender, EventArgs e)
        {
            //nullify
            this.DataContext = null;
            // Reached only once WaitingForRevit is false, because Window_Closing refuses any
            // earlier close.
            m_ExEvent.Dispose();
            m_ExEvent = null;
            m_Handler = null;
            ExtApp.thisApp.SelLinkedFileOpt = null;
        }

        /// <summary>
        /// Both arguments are ignored, which lets OkCommand call it with nulls.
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
            this.Close(); // exit modeless
        }

        /// <summary>
        /// NOTE: The approach for cancel and done button on this is different as all data updates should have already been performed as things change
        /// with this modeless form
        /// </summary>

        public ICommand OkCommand
        {
            // Each get builds a new RelayCommand. OK sends the same edit request as the mouse
            // handler, because the modeless form keeps its data current as things change.
            get
            {
                return new RelayCommand(new Action<object>(OkCommand_Execute), new Predicate<object>(OkCommand_CanExecute));
            }
        }

        private bool OkCommand_CanExecute(object obj)
        {
            return true;
        }

        private void OkCommand_Execute(object obj)
        {
            Logger.LogDebug($"{nameof(SelLinkedFileOpt)}.{nameof(OkCommand_Execute)}");
            EditOption(null, null);
        }

        public ICommand CancelCommand
        {
            get
            {
                return new RelayCommand(new Action<object>(CancelCommand_Execute), new Predicate<object>(CancelCommand_CanExecute));
            }
        }

        private bool CancelCommand_CanExecute(object obj)
        {
            return true;
        }

        private void CancelCommand_Execute(object obj)
        {
            Logger.LogDebug($"{nameof(SelLinkedFileOpt)}.{nameof(CancelCommand_Execute)}");
            this.Close(); // exit modeless
        }

        public ICommand DeleteCommand
        {
            get
            {
                return new RelayCommand(new Action<object>(DeleteCommand_Execute), new Predicate<object>(DeleteCommand_CanExecute));
            }
        }

        /// <summary>
        /// Worked cases: if Conditions holds one item whose Rule is empty, the result is false. An
        /// empty Conditions list gives true. A null SelOpt makes the lifted comparison false, so
        /// that also gives true.
        /// </summary>
        private bool DeleteCommand_CanExecute(object obj)
        {
            // only exists on persisted options
            if (SelOpt?.Conditions.Count > 0 && string.IsNullOrEmpty(SelOpt.Conditions[0].Rule))
                return false;

            return true;
        }

        private void DeleteCommand_Execute(object obj)
        {
            Logger.LogDebug($"{nameof(SelLinkedFileOpt)}.{nameof(DeleteCommand_Execute)}");
            // The prompt shows SelOpt.Elems.Count. Only a Yes answer sets WaitingForRevit and
            // raises RemoveOpt; No leaves all state unchanged.
            if (MessageBox.Show($"Remove Transform Option from ({SelOpt.Elems.Count}) object(s)?",
                "Remove Transform Option(s)?",
                MessageBoxButton.YesNo, MessageBoxImage.Warning) == MessageBoxResult.Yes)
            {
                WaitingForRevit = true;
                m_Handler.request = SelLinkedFileOptRequest.RemoveOpt;
                m_ExEvent.Raise();
            }
        }

        public SelLinkedFileOpt(Autodesk.Revit.DB.View _view)
        {
            // InitializeComponent runs first so the XAML elements exist, and DataContext = this
            // lets the bindings reach these dependency properties. Opts starts empty and the
            // handler and event are unset, so the creator fills them before showing the window.
            InitializeComponent();
            ActiveView = _view;
            Opts = new ObservableCollection<LinkedFileOpt>();

            DataContext = this;
        }
    }
}
