/*
 * Drives a WPF window over a list of TransformOpt entries, where each user action becomes a
 * request sent to Revit through one external event rather than a direct model change. Changing the
 * selected option, editing it or removing it sets WaitingForRevit, writes a request kind to the
 * shared handler and raises the event. The handler and event must be assigned before the window
 * loads, since loading selects the first option and triggers a request.
 */
using System;
using System.Collections.ObjectModel;
using System.ComponentModel;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;
using GarbeRen.Common.Views;
using GarbeRen.Revit.Helpers;
using GarbeRen.Revit.Models;

namespace GarbeRen.Revit.Views
{
    public partial class SelTransformOpt
    {
        /// <summary>
        /// Holds the request kind for the next raise; every action sets it just before calling
        /// Raise.
        /// </summary>
        public SelTransOptHandler m_Handler;
        public ExternalEvent m_ExEvent;
        public View ActiveView;

        /// <summary>
        /// Turned on before each raise; while it stays true Window_Closing refuses to close the
        /// window.
        /// </summary>
        public static readonly DependencyProperty WaitingForRevitProperty =
            DependencyProperty.Register(nameof(WaitingForRevit), typeof(bool), typeof(SelTransformOpt));

        public static readonly DependencyProperty SelElemCountProperty =
            DependencyProperty.Register(nameof(SelElemCount), typeof(int), typeof(SelTransformOpt));

        public static readonly DependencyProperty OptsProperty =
            DependencyProperty.Register(nameof(Opts), typeof(ObservableCollection<TransformOpt>),
                typeof(SelTransformOpt));

        public static readonly DependencyProperty SelOptProperty =
            DependencyProperty.Register(nameof(SelOpt), typeof(TransformOpt), typeof(SelTransformOpt),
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

        public ObservableCollection<TransformOpt> Opts
        {
            get => (ObservableCollection<TransformOpt>)GetValue(OptsProperty);
            set => SetValue(OptsProperty, value);
        }

        public TransformOpt SelOpt
        {
            get => (TransformOpt)GetValue(SelOptProperty);
            set => SetValue(SelOptProperty, value);
        }

        /// <summary>
        /// Called by WPF only when SelOpt changes to a different value, so reselecting the current
        /// option raises nothing. Raise carries no argument, so the handler's request field carries
        /// the SelChanged kind.
        /// </summary>
        private static void OnSelOptChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            Logger.LogDebug($"{nameof(SelTransformOpt)}.{nameof(OnSelOptChanged)}");

            var view = (SelTransformOpt)d;
            view.WaitingForRevit = true;
            view.m_Handler.request = SelTransOptRequest.SelChanged;
            view.m_ExEvent.Raise();
        }

        private void Window_Loaded(object sender, RoutedEventArgs e)
        {
            // Needs Opts to hold at least one entry or the indexer throws; setting SelOpt here
            // goes through OnSelOptChanged and sends the first request.
            SelOpt = Opts[0];
        }

        private void Window_Closing(object sender, CancelEventArgs e)
        {
            // Closing is refused for as long as a raised request is still marked pending.
            if (WaitingForRevit) e.Cancel = true;
        }

        private void Window_Closed(object sender, EventArgs e)
        {
            DataContext = null;
            // Disposes the external event before dropping the references, then clears the
            // app-level reference to this window.
            m_ExEvent.Dispose();
            m_ExEvent = null;
            m_Handler = null;
            ExtApp.thisApp.SelTransformOpt = null;
        }

        private void EditOption(object sender, MouseButtonEventArgs e)
        {
            Logger.LogDebug($"{nameof(SelTransformOpt)}.{nameof(EditOption)}");

            // Takes a mouse-event signature but ignores both arguments, which lets OkCommand call
            // it with nulls.
            WaitingForRevit = true;
            m_Handler.request = SelTransOptRequest.ShowEditDialog;
            m_ExEvent.Raise();
        }

        private void Cancel_Click(object sender, RoutedEventArgs e)
        {
            Logger.LogDebug($"{nameof(SelTransformOpt)}.{nameof(Cancel_Click)}");
            Close();
        }

        /// <summary>
        /// Each read of a command property creates a new RelayCommand; OK behaves exactly like
        /// editing the option.
        /// </summary>
        public ICommand OkCommand => new RelayCommand(OkCommand_Execute, OkCommand_CanExecute);
        private bool OkCommand_CanExecute(object obj) => true;
        private void OkCommand_Execute(object obj)
        {
            Logger.LogDebug($"{nameof(SelTransformOpt)}.{nameof(OkCommand_Execute)}");
            EditOption(null, null);
        }

        public ICommand CancelCommand => new RelayCommand(CancelCommand_Execute, CancelCommand_CanExecute);
        private bool CancelCommand_CanExecute(object obj) => true;
        private void CancelCommand_Execute(object obj)
        {
            Logger.LogDebug($"{nameof(SelTransformOpt)}.{nameof(CancelCommand_Execute)}");
            Close();
        }

        public ICommand DeleteCommand => new RelayCommand(DeleteCommand_Execute, DeleteCommand_CanExecute);
        private bool DeleteCommand_CanExecute(object obj)
        {
            // Disabled only when the selected option has conditions and the first one's Rule is
            // null or empty. A null SelOpt yields a null count, null > 0 is false, so delete stays
            // enabled.
            if (SelOpt?.Conditions.Count > 0 && string.IsNullOrEmpty(SelOpt.Conditions[0].Rule))
                return false;
            return true;
        }

        private void DeleteCommand_Execute(object obj)
        {
            Logger.LogDebug($"{nameof(SelTransformOpt)}.{nameof(DeleteCommand_Execute)}");

            // The prompt shows SelOpt.Elems.Count; only Yes raises RemoveOpt, No changes nothing.
            if (MessageBox.Show($"Remove Transform Option from ({SelOpt.Elems.Count}) object(s)?",
                    "Remove Transform Option(s)?", MessageBoxButton.YesNo, MessageBoxImage.Question) == MessageBoxResult.Yes)
            {
                WaitingForRevit = true;
                m_Handler.request = SelTransOptRequest.RemoveOpt;
                m_ExEvent.Raise();
            }
        }

        public SelTransformOpt(View _view)
        {
            InitializeComponent();
            ActiveView = _view;

            // Opts begins empty and the window is its own DataContext, so XAML binds straight to
            // these properties.
            Opts = new ObservableCollection<TransformOpt>();
            DataContext = this;
        }
    }
}
