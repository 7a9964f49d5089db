/*
 * Modeless WPF window for picking among the object options of the current Revit selection. It
 * forwards selection changes, edits and removals to Revit through an ExternalEvent. Each action
 * writes a request code to the shared handler, marks WaitingForRevit, then raises the event, so
 * the work runs later in Revit's API context. Closing is refused while a request is pending, and
 * once closed the window disposes its event and clears its references. Opts, m_Handler and
 * m_ExEvent must be supplied before the window loads, since loading selects Opts[0] and so raises
 * the first request.
 */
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
    /// Interaction logic for SelObjectOpt.xaml
    /// </summary>
    public partial class SelObjectOpt : Window
    {
        /// <summary>
        /// Read by the external event when Revit runs it: the request field set here decides the
        /// action. It is assigned by the creator, not by this class.
        /// </summary>
        public SelObjectOptHandler m_Handler;
        /// <summary>
        /// Raising it queues the handler for Revit's API context. It is disposed and set to null in
        /// Window_Closed.
        /// </summary>
        public ExternalEvent m_ExEvent;

        public Autodesk.Revit.DB.View ActiveView;

        #region Properties
        
        /// <summary>
        /// Blocks closing from the moment a request is raised. No code in this class resets it to
        /// false.
        /// </summary>
        public static readonly DependencyProperty WaitingForRevitProperty =
                    DependencyProperty.Register("WaitingForRevit",
                    typeof(bool), typeof(SelObjectOpt));
        public bool WaitingForRevit
        {
            get => (bool)GetValue(WaitingForRevitProperty);
            set => SetValue(WaitingForRevitProperty, value);
        }

        public static readonly DependencyProperty SelElemCountProperty =
                    DependencyProperty.Register("SelEntCount",
                    typeof(int), typeof(SelObjectOpt));
        public int SelElemCount
        {
            get => (int)GetValue(SelElemCountProperty);
            set => SetValue(SelElemCountProperty, value);
        }

        public static readonly DependencyProperty OptsProperty =
                    DependencyProperty.Register("Opts",
                    typeof(ObservableCollection<ObjectOpt>), typeof(SelObjectOpt));
        public ObservableCollection<ObjectOpt> Opts
        {
            get => (ObservableCollection<ObjectOpt>)GetValue(OptsProperty);
            set => SetValue(OptsProperty, value);
        }

        /// <summary>
        /// The registered change callback turns each new selection into a SelChanged request.
        /// </summary>
        public static readonly DependencyProperty SelOptProperty =
                    DependencyProperty.Register("SelOpt",
                    typeof(ObjectOpt), typeof(SelObjectOpt),
                    new FrameworkPropertyMetadata(OnSelOptChanged));
        public ObjectOpt SelOpt
        {
            get => (ObjectOpt)GetValue(SelOptProperty);
            set => SetValue(SelOptProperty, value);
        }
        #endregion

        #region Events
        /// <summary>
        /// WPF invokes this only for a real change of value. The request is written before Raise so
        /// the handler reads the current code.
        /// </summary>
        private static void OnSelOptChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            SelObjectOpt selObjOpt = (SelObjectOpt)d;
            selObjOpt.WaitingForRevit = true;
            selObjOpt.m_Handler.request = SelObjectOptRequest.SelChanged;
            selObjOpt.m_ExEvent.Raise();
        }

        private void Window_Loaded(object sender, RoutedEventArgs e)
        {
            // This throws if Opts is empty. Because SelOpt starts as null, the assignment counts
            // as a change and sends an initial SelChanged request.
            SelOpt = Opts[0];
        }

        private void Window_Closing(object sender, System.ComponentModel.CancelEventArgs e)
        {
            // Every close path (Cancel_Click, CancelCommand, the title bar) is checked here, so
            // the window stays open until the pending request is finished.
            if (WaitingForRevit)
                e.Cancel = true; // cancel closing event if waiting for revit
        }

        private void Window_Closed(object sender, EventArgs e)
        {
            //nullify
            this.DataContext = null;
            // Only reachable after WaitingForRevit is false, since earlier close attempts are
            // cancelled.
            m_ExEvent.Dispose();
            m_ExEvent = null;
            m_Handler = null;
            ExtApp.thisApp.SelTransformOpt = null;
        }

        /// <summary>
        /// The sender and event arguments are unused; OkCommand passes nulls.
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
            this.Close(); // exit modeless
        }
        #endregion

        #region Button Handlers

        /// <summary>
        /// NOTE: The approach for cancel and done button on this is different as all data updates should have already been performed as things change
        /// with this modeless form
        /// </summary>

        public ICommand OkCommand
        {
            // A fresh RelayCommand is built on each get. OK just sends the edit request, as the
            // modeless form has already applied its changes.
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
            Logger.LogDebug($"{nameof(SelObjectOpt)}.{nameof(OkCommand_Execute)}");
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
            Logger.LogDebug($"{nameof(SelObjectOpt)}.{nameof(CancelCommand_Execute)}");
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
        /// Unlike the condition-based windows, this uses SelOpt.Rule directly. A null SelOpt gives
        /// a null Rule, and so does false, as does an empty Rule. Any non-empty Rule gives true.
        /// </summary>
        private bool DeleteCommand_CanExecute(object obj)
        {
            // only exists on persisted options
            if (string.IsNullOrEmpty(SelOpt?.Rule))
                return false;

            return true;
        }

        private void DeleteCommand_Execute(object obj)
        {
            Logger.LogDebug($"{nameof(SelObjectOpt)}.{nameof(DeleteCommand_Execute)}");
            // The prompt shows how many elements SelOpt.Elems holds. The remove request is raised
            // only on Yes.
            if (MessageBox.Show($"Remove Object Option from ({SelOpt.Elems.Count}) object(s)?",
                "Remove Objecct Option(s)?",
                MessageBoxButton.YesNo, MessageBoxImage.Warning) == MessageBoxResult.Yes)
            {
                WaitingForRevit = true;
                m_Handler.request = SelObjectOptRequest.RemoveOpt;
                m_ExEvent.Raise();
            }
        }
        #endregion

        public SelObjectOpt(Autodesk.Revit.DB.View v)
        {
            // The XAML is built before the fields are set. Binding to this instance lets the XAML
            // see the dependency properties. Opts begins empty and must be filled by the creator.
            InitializeComponent();
            ActiveView = v;

            Opts = new ObservableCollection<ObjectOpt>();

            DataContext = this;
        }
    }
}
