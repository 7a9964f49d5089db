/*
 * Modeless WPF window listing the property options of the current Revit selection. It hands every
 * change, edit or removal to Revit via an ExternalEvent. The pattern is always the same: store a
 * request code on the shared handler, set WaitingForRevit, raise the event, and let the handler
 * act later in Revit's API context. A pending request keeps the window from closing, and closing
 * disposes the event and releases the handler. The creator supplies the handler, the event and a
 * non-empty Opts before load, because Window_Loaded selects Opts[0].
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
    /// Interaction logic for SelPropertyOpt.xaml
    /// </summary>
    public partial class SelPropertyOpt : Window
    {
        /// <summary>
        /// The handler that the external event runs; its request field carries the action code set
        /// by this window. The creator assigns it.
        /// </summary>
        public SelPropertyOptHandler m_Handler;
        /// <summary>
        /// Raising it schedules the handler in Revit's API context. Window_Closed disposes it and
        /// clears the field.
        /// </summary>
        public ExternalEvent m_ExEvent;
        public Autodesk.Revit.DB.View ActiveView;

        /// <summary>
        /// Set before every raised request so closing is blocked. This class never sets it back to
        /// false.
        /// </summary>
        public static readonly DependencyProperty WaitingForRevitProperty =
                    DependencyProperty.Register("WaitingForRevit",
                    typeof(bool), typeof(SelPropertyOpt));
        public bool WaitingForRevit
        {
            get => (bool)GetValue(WaitingForRevitProperty);
            set => SetValue(WaitingForRevitProperty, value);
        }

        public static readonly DependencyProperty SelElemCountProperty =
                    DependencyProperty.Register("SelElemCount",
                    typeof(int), typeof(SelPropertyOpt));
        public int SelElemCount
        {
            get => (int)GetValue(SelElemCountProperty);
            set => SetValue(SelElemCountProperty, value);
        }

        public static readonly DependencyProperty OptsProperty =
                    DependencyProperty.Register("Opts",
                    typeof(ObservableCollection<PropertyOpt>), typeof(SelPropertyOpt));
        public ObservableCollection<PropertyOpt> Opts
        {
            get => (ObservableCollection<PropertyOpt>)GetValue(OptsProperty);
            set => SetValue(OptsProperty, value);
        }

        /// <summary>
        /// OnSelOptChanged is attached here, so each change of selected option reaches Revit as a
        /// SelChanged request.
        /// </summary>
        public static readonly DependencyProperty SelOptProperty =
                    DependencyProperty.Register("SelOpt",
                    typeof(PropertyOpt), typeof(SelPropertyOpt),
                    new FrameworkPropertyMetadata(OnSelOptChanged));
        public PropertyOpt SelOpt
        {
            get => (PropertyOpt)GetValue(SelOptProperty);
            set => SetValue(SelOptProperty, value);
        }

        /// <summary>
        /// Fires only when the new value differs from the old one. Writing the request before Raise
        /// ensures the handler acts on SelChanged.
        /// </summary>
        private static void OnSelOptChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            SelPropertyOpt selPropOpt = (SelPropertyOpt)d;
            selPropOpt.WaitingForRevit = true;
            selPropOpt.m_Handler.request = SelPropertyOptRequest.SelChanged;
            selPropOpt.m_ExEvent.Raise();
        }

        private void Window_Loaded(object sender, RoutedEventArgs e)
        {
            // An empty Opts makes this index throw. Going from null to the first option counts as
            // a change, so the first SelChanged request is sent here.
            SelOpt = Opts[0];
        }

        private void Window_Closing(object sender, System.ComponentModel.CancelEventArgs e)
        {
            // Catches the Cancel button, CancelCommand and the title-bar close alike, keeping the
            // window open while Revit has work queued.
            if (WaitingForRevit)
                e.Cancel = true; // cancel closing event if waiting for revit
        }

        private void Window_Closed(object sender, EventArgs e)
        {
            //nullify
            this.DataContext = null;
            // Execution reaches this point only after WaitingForRevit is false.
            m_ExEvent.Dispose();
            m_ExEvent = null;
            m_Handler = null;
            ExtApp.thisApp.SelPropertyOpt = null;
        }

        /// <summary>
        /// The parameters are not read, so OkCommand can pass nulls.
        /// </summary>
        private void EditOption(object sender, MouseButtonEventArgs e)
        {
            Logger.LogDebug($"{nameof(SelPropertyOpt)}.{nameof(EditOption)}");
            WaitingForRevit = true;
            m_Handler.request = SelPropertyOptRequest.ShowEditDialog;
            m_ExEvent.Raise();
        }

        private void Cancel_Click(object sender, RoutedEventArgs e)
        {
            Logger.LogDebug($"{nameof(SelPropertyOpt)}.{nameof(Cancel_Click)}");
            this.Close(); // exit modeless
        }

        /// <summary>
        /// NOTE: The approach for cancel and done button on this is different as all data updates should have already been performed as things change
        /// with this modeless form
        /// </summary>

        public ICommand OkCommand
        {
            // Each access returns a new RelayCommand. OK reuses the edit request, because the
            // modeless form updates data as it goes.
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
            Logger.LogDebug($"{nameof(SelPropertyOpt)}.{nameof(OkCommand_Execute)}");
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
            Logger.LogDebug($"{nameof(SelPropertyOpt)}.{nameof(CancelCommand_Execute)}");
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
        /// Traced cases: a first Condition with an empty Rule gives false, an empty Conditions list
        /// gives true, and a null SelOpt gives true because the lifted comparison is false.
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
            Logger.LogDebug($"{nameof(SelPropertyOpt)}.{nameof(DeleteCommand_Execute)}");
            // The prompt shows SelOpt.Elems.Count. WaitingForRevit and the RemoveOpt request are
            // set only when the user answers Yes.
            if (MessageBox.Show($"Remove Property Option from ({SelOpt.Elems.Count}) object(s)?",
                "Remove Property Option(s)?",
                MessageBoxButton.YesNo, MessageBoxImage.Warning) == MessageBoxResult.Yes)
            {
                WaitingForRevit = true;
                m_Handler.request = SelPropertyOptRequest.RemoveOpt;
                m_ExEvent.Raise();
            }
        }


        public SelPropertyOpt(Autodesk.Revit.DB.View _view)
        {
            // The XAML must be initialized before the fields are set. Self as DataContext exposes
            // the dependency properties to bindings, and the empty Opts must be filled by the
            // creator before load.
            InitializeComponent();
            ActiveView = _view;
            Opts = new ObservableCollection<PropertyOpt>();

            DataContext = this;
        }
    }
}
