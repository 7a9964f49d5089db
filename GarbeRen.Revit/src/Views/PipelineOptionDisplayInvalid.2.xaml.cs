/*
 * A modal dialog that lists pipeline options that could not be imported, in two lists:
 * InvalidNames for options whose description holds a character the option name does not support,
 * and InvalidCodes for options whose pipeline name holds a character the option code does not
 * support. The caller fills the lists and ErrorMessage, then shows the window. OK closes it with
 * DialogResult true and Cancel with false, so the caller reads the user's choice from ShowDialog.
 * Every value is a dependency property, and the XAML reaches them through the DataContext, which
 * the constructor sets to the window itself.
 */
using Microsoft.VisualBasic.CompilerServices;
using GarbeRen.Revit.Helpers;
using GarbeRen.Revit.Models;
using System.Collections.ObjectModel;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;

namespace GarbeRen.Revit.Views
{
    [DesignerGenerated()]
    public partial class PipelineOptionDisplayInvalid : Window
    {
        public static readonly DependencyProperty ErrorMessageProperty = DependencyProperty.Register("ErrorMessage", typeof(string), typeof(PipelineOptionDisplayInvalid));
        public string ErrorMessage
        {
            get
            {
                // Stored values are read back through Conversions.ToString rather than a direct
                // cast.
                return Conversions.ToString(GetValue(ErrorMessageProperty));
            }

            set
            {
                SetValue(ErrorMessageProperty, value);
            }
        }

        public static readonly DependencyProperty InvalidCodeMessageProperty = DependencyProperty.Register("InvalidCodeMessage", typeof(string), typeof(PipelineOptionDisplayInvalid));
        public string InvalidCodeMessage
        {
            get
            {
                return Conversions.ToString(GetValue(InvalidCodeMessageProperty));
            }

            set
            {
                SetValue(InvalidCodeMessageProperty, value);
            }
        }

        public static readonly DependencyProperty InvalidNameMessageProperty = DependencyProperty.Register("InvalidNameMessage", typeof(string), typeof(PipelineOptionDisplayInvalid));
        public string InvalidNameMessage
        {
            get
            {
                return Conversions.ToString(GetValue(InvalidNameMessageProperty));
            }

            set
            {
                SetValue(InvalidNameMessageProperty, value);
            }
        }


        public static readonly DependencyProperty InvalidNamesProperty = DependencyProperty.Register("InvalidNames", typeof(ObservableCollection<PipelineOptionModel>), typeof(PipelineOptionDisplayInvalid));
        public ObservableCollection<PipelineOptionModel> InvalidNames
        {
            get
            {
                return (ObservableCollection<PipelineOptionModel>)GetValue(InvalidNamesProperty);
            }

            set
            {
                SetValue(InvalidNamesProperty, value);
            }
        }

        public static readonly DependencyProperty InvalidCodesProperty = DependencyProperty.Register("InvalidCodes", typeof(ObservableCollection<PipelineOptionModel>), typeof(PipelineOptionDisplayInvalid));
        public ObservableCollection<PipelineOptionModel> InvalidCodes
        {
            get
            {
                return (ObservableCollection<PipelineOptionModel>)GetValue(InvalidCodesProperty);
            }

            set
            {
                SetValue(InvalidCodesProperty, value);
            }
        }

        public System.Windows.Input.ICommand OkCommand
        {
            get
            {
                // A new command is built on each read; CanExecute always returns true, so the OK
                // button is never disabled.
                return new RelayCommand(OkCommand_Execute, OkCommand_CanExecute);
            }
        }

        private bool OkCommand_CanExecute(object obj)
        {
            return true;
        }

        private void OkCommand_Execute(object obj)
        {
            Logger.LogDebug("PipelineOptionDisplayInvalid.OkCommand_Execute");

            // Setting DialogResult works only when the window was opened with ShowDialog; WPF
            // throws InvalidOperationException otherwise.
            DialogResult = true;
            Close();
        }


        public System.Windows.Input.ICommand CancelCommand
        {
            get
            {
                return new RelayCommand(CancelCommand_Execute, CancelCommand_CanExecute);
            }
        }

        /// <summary>
        /// Always true, so Cancel is available in every state.
        /// </summary>
        private bool CancelCommand_CanExecute(object obj)
        {
            return true;
        }

        private void CancelCommand_Execute(object obj)
        {
            Logger.LogDebug("PipelineOptionDisplayInvalid.CancelCommand_Execute");

            // False tells the ShowDialog caller that the user declined to continue.
            DialogResult = false;
            Close();
        }

        public PipelineOptionDisplayInvalid()
        {
            InitializeComponent();

            // Both lists start empty, so nothing is shown until the caller adds or assigns
            // options.
            InvalidNames = new ObservableCollection<PipelineOptionModel>();

            InvalidCodes = new ObservableCollection<PipelineOptionModel>();

            // An empty default keeps the message area blank when the caller sets no error text.
            ErrorMessage = "";

            // Fixed explanations for each list; the caller can overwrite them through the setters
            // after construction.
            InvalidNameMessage = "The following options were unable to be imported due to a character in the Pipeline option description that is not support by the GarbeRen Option Name.";
            InvalidCodeMessage = "The following options were unable to be imported due to a character in the Pipeline option Name that is not support by the GarbeRen Option Code.";
            // Binding to the window itself lets the XAML reach these properties and the OK and
            // Cancel commands directly.
            DataContext = this;
        }
    }
}
