/*
 * Backs a WPF window that holds a list of TextOpt entries and hands every user action to Revit
 * through one external event instead of touching the model itself. Selecting, editing or removing
 * an option sets WaitingForRevit, stores a request kind on the shared handler and raises the
 * event. m_Handler and m_ExEvent must be assigned before the window loads, because loading selects
 * the first option and so sends the first request.
 */
using System;
using System.Collections.ObjectModel;
using System.ComponentModel;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using System.Windows.Interop;
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;
using GarbeRen.Common.Views;
using GarbeRen.Revit.Helpers;
using GarbeRen.Revit.Models;

namespace GarbeRen.Revit.Views
{
    public partial class SelTextOpt
    {
        /// <summary>
        /// Shared with the external event; each action writes its request kind here before raising.
        /// </summary>
        public SelTextOptHandler m_Handler;
        public ExternalEvent m_ExEvent;
        public View ActiveView;

        public static readonly DependencyProperty WaitingForRevitProperty =
            DependencyProperty.Register(nameof(WaitingForRevit), typeof(bool), typeof(SelTextOpt));

        public static readonly DependencyProperty SelElemCountProperty =
            DependencyProperty.Register(nameof(SelElemCount), typeof(int), typeof(SelTextOpt));

        public static readonly DependencyProperty OptsProperty =
            DependencyProperty.Register(nameof(Opts), typeof(ObservableCollection<TextOpt>), typeof(SelTextOpt));

        public static readonly DependencyProperty SelOptProperty =
            DependencyProperty.Register(nameof(SelOpt), typeof(TextOpt), typeof(SelTextOpt),
                new FrameworkPropertyMetadata(OnSelOptChanged));

        public bool WaitingForRevit
        {
            get => (bool)GetValue(WaitingForRevitProperty);
            set => SetValue(WaitingForRevitProperty, value);
        }

        public int SelElemCount
        {
            get => (int)GetValue(SelElemCountProperty);
            set => SetValue(SelElemCountProperty, value);
        }

        public ObservableCollection<TextOpt> Opts
        {
            get => (ObservableCollection<TextOpt>)GetValue(OptsProperty);
            set => SetValue(OptsProperty, value);
        }

        public TextOpt SelOpt
        {
            get => (TextOpt)GetValue(SelOptProperty);
            set => SetValue(SelOptProperty, value);
        }

        /// <summary>
        /// WPF runs this only when SelOpt gets a value that differs from the old one, so picking
        /// the same option again sends nothing. Raise takes no argument, which is why the request
        /// kind goes onto the handler first.
        /// </summary>
        private static void OnSelOptChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            var view = (SelTextOpt)d;
            view.WaitingForRevit = true;
            view.m_Handler.request = SelTextOptRequest.SelChanged;
            view.m_ExEvent.Raise();
        }

        private void Window_Loaded(object sender, RoutedEventArgs e)
        {
            // Opts must hold at least one entry by now or the indexer throws; the assignment
            // passes through OnSelOptChanged and sends the first SelChanged request.
            SelOpt = Opts[0];
        }

        private void Window_Closing(object sender, CancelEventArgs e)
        {
            if (WaitingForRevit) e.Cancel = true;
        }

        private void Window_Closed(object sender, EventArgs e)
        {
            // The external event is disposed before its reference is dropped, and the app-level
            // reference to this window is cleared last.
            DataContext = null;
            m_ExEvent.Dispose();
            m_ExEvent = null;
            m_Handler = null;
            ExtApp.thisApp.SelTextOpt = null;
        }

        private void EditOption(object sender, MouseButtonEventArgs e)
        {
            Logger.LogDebug($"{nameof(SelTextOpt)}.{nameof(EditOption)}");

            WaitingForRevit = true;
            m_Handler.request = SelTextOptRequest.ShowEditDialog;
            m_ExEvent.Raise();
        }

        private void Cancel_Click(object sender, RoutedEventArgs e)
        {
            Logger.LogDebug($"{nameof(SelTextOpt)}.{nameof(Cancel_Click)}");
            Close();
        }

        /// <summary>
        /// Each read of a command property builds a new RelayCommand; OK does the same as editing
        /// the option.
        /// </summary>
        public ICommand OkCommand => new RelayCommand(OkCommand_Execute, OkCommand_CanExecute);
        private bool OkCommand_CanExecute(object obj) => true;
        private void OkCommand_Execute(object obj)
        {
            Logger.LogDebug($"{nameof(SelTextOpt)}.{nameof(OkCommand_Execute)}");
            EditOption(null, null);
        }

        public ICommand CancelCommand => new RelayCommand(CancelCommand_Execute, CancelCommand_CanExecute);
        private bool CancelCommand_CanExecute(object obj) => true;
        private void CancelCommand_Execute(object obj)
        {
            Logger.LogDebug($"{nameof(SelTextOpt)}.{nameof(CancelCommand_Execute)}");
            Close();
        }

        public ICommand DeleteCommand => new RelayCommand(DeleteCommand_Execute, DeleteCommand_CanExecute);
        private bool DeleteCommand_CanExecute(object obj)
        {
            // Delete is disabled only when the first condition of the selected option has a null
            // or empty Rule. With SelOpt null the count is null, null > 0 is false, so the command
            // stays enabled, as it does for an option with no conditions.
            if (SelOpt?.Conditions.Count > 0 && string.IsNullOrEmpty(SelOpt.Conditions[0].Rule))
                return false;
            return true;
        }

        private void DeleteCommand_Execute(object obj)
        {
            Logger.LogDebug($"{nameof(SelTextOpt)}.{nameof(DeleteCommand_Execute)}");

            // Only a Yes answer marks the window as waiting and raises RemoveOpt; No leaves
            // everything as it was.
            if (MessageBox.Show($"Remove Text Option from ({SelOpt.Elems.Count}) object(s)?",
                    "Remove Text Option(s)?", MessageBoxButton.YesNo, MessageBoxImage.Question) == MessageBoxResult.Yes)
            {
                WaitingForRevit = true;
                m_Handler.request = SelTextOptRequest.RemoveOpt;
                m_ExEvent.Raise();
            }
        }

        public SelTextOpt(View _view)
        {
            InitializeComponent();
            ActiveView = _view;

            // Opts starts empty and DataContext is the window itself, so the XAML binds to these
            // properties.
            Opts = new ObservableCollection<TextOpt>();
            DataContext = this;
        }
    }
}
