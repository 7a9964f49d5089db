/*
 * Shows, as a dialog, the Pipeline options that could not be imported, split into two lists:
 * options whose description fails the Option Name rules and options whose name fails the Option
 * Code rules. The constructor starts both lists empty and sets a fixed explanation for each, so
 * the caller fills InvalidNames and InvalidCodes before showing the window. OK and Cancel both
 * close it, and the caller learns which button was pressed only from the DialogResult returned by
 * ShowDialog.
 */
using System.Collections.ObjectModel;
using System.Reflection;
using System.Windows;

using System.Windows.Input;

using GarbeRen.Revit.Helpers;
using GarbeRen.Revit.Models;

namespace GarbeRen.Revit.Views {
    /// <summary>
    /// Interaction logic for PipelineOptionDisplayInvalid.xaml
    /// </summary>
    public partial class PipelineOptionDisplayInvalid : Window
    {
        /// <summary>
        /// Starts as an empty string, and nothing in this class sets it to anything else.
        /// </summary>
        public string ErrorMessage
        {
            get { return (string)GetValue(ErrorMessageProperty); }
            set { SetValue(ErrorMessageProperty, value); }
        }
        public static readonly DependencyProperty ErrorMessageProperty =
            DependencyProperty.Register("ErrorMessage", typeof(string), typeof(PipelineOptionDisplayInvalid));

        /// <summary>
        /// Fixed text from the constructor, shown with the InvalidCodes list.
        /// </summary>
        public string InvalidCodeMessage
        {
            get { return (string)GetValue(InvalidCodeMessageProperty); }
            set { SetValue(InvalidCodeMessageProperty, value); }
        }
        public static readonly DependencyProperty InvalidCodeMessageProperty =
            DependencyProperty.Register("InvalidCodeMessage", typeof(string), typeof(PipelineOptionDisplayInvalid));

        /// <summary>
        /// Fixed text from the constructor, shown with the InvalidNames list.
        /// </summary>
        public string InvalidNameMessage
        {
            get { return (string)GetValue(InvalidNameMessageProperty); }
            set { SetValue(InvalidNameMessageProperty, value); }
        }
        public static readonly DependencyProperty InvalidNameMessageProperty =
            DependencyProperty.Register("InvalidNameMessage", typeof(string), typeof(PipelineOptionDisplayInvalid));

        /// <summary>
        /// Holds options whose Pipeline description has a character not allowed in a GarbeRen
        /// Option Name. InvalidCodes holds those whose Pipeline Name fails the Option Code rules,
        /// matching the two messages set in the constructor.
        /// </summary>
        public ObservableCollection<PipelineOptionModel> InvalidNames
        {
            get { return (ObservableCollection<PipelineOptionModel>)GetValue(InvalidNamesProperty); }
            set { SetValue(InvalidNamesProperty, value); }
        }
        public static readonly DependencyProperty InvalidNamesProperty =
            DependencyProperty.Register("InvalidNames", typeof(ObservableCollection<PipelineOptionModel>), typeof(PipelineOptionDisplayInvalid));

        public ObservableCollection<PipelineOptionModel> InvalidCodes
        {
            get { return (ObservableCollection<PipelineOptionModel>)GetValue(InvalidCodesProperty); }
            set { SetValue(InvalidCodesProperty, value); }
        }
        public static readonly DependencyProperty InvalidCodesProperty =
            DependencyProperty.Register("InvalidCodes", typeof(ObservableCollection<PipelineOptionModel>), typeof(PipelineOptionDisplayInvalid));

        /// <summary>
        /// A new RelayCommand on each read; its CanExecute returns true, so the OK action is never
        /// disabled.
        /// </summary>
        public ICommand OkCommand
        {
            get { return new RelayCommand(OkCommand_Execute, OkCommand_CanExecute); }
        }
        private bool OkCommand_CanExecute(object obj)
        {
            return true;
        }
        private void OkCommand_Execute(object obj)
        {
            Logger.LogDebug($"{GetType().Name}.{MethodBase.GetCurrentMethod().Name}");
            // ShowDialog returns true to the caller; WPF throws if DialogResult is set on a window
            // that was not opened with ShowDialog.
            DialogResult = true;
            Close();
        }

        public ICommand CancelCommand
        {
            // Like OkCommand, this command is never disabled.
            get { return new RelayCommand(CancelCommand_Execute, CancelCommand_CanExecute); }
        }
        private bool CancelCommand_CanExecute(object obj)
        {
            return true;
        }
        private void CancelCommand_Execute(object obj)
        {
            Logger.LogDebug($"{GetType().Name}.{MethodBase.GetCurrentMethod().Name}");
            // ShowDialog returns false, so the caller can tell Cancel apart from OK.
            DialogResult = false;
            Close();
        }

        public PipelineOptionDisplayInvalid()
        {
            InitializeComponent();

            // Both lists are created empty here so the bindings have a collection before the
            // caller adds the rejected options.
            InvalidNames = new ObservableCollection<PipelineOptionModel>();
            InvalidCodes = new ObservableCollection<PipelineOptionModel>();
            ErrorMessage = "";
            InvalidNameMessage = "The following options were unable to be imported due to a character in the Pipeline option description that is not support by the GarbeRen Option Name.";
            InvalidCodeMessage = "The following options were unable to be imported due to a character in the Pipeline option Name that is not support by the GarbeRen Option Code.";
            DataContext = this;
        }
    }
}
