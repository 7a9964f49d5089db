/*
 * Modal dialog that shows a list of strings and returns OK or Cancel through DialogResult. SelText
 * carries the chosen string, and nothing in this code-behind assigns it.
 */
using System.Windows;
using System.Windows.Input;
using System.Collections.Generic;
using System.Collections.ObjectModel;

namespace GarbeRen.Revit.Views
{
    public partial class SelectTextFromList : Window
    {
        public static readonly DependencyProperty TextsProperty =
        DependencyProperty.Register("Texts", typeof(ObservableCollection<string>), typeof(SelectTextFromList));
        public ObservableCollection<string> Texts
        {
            get { return (ObservableCollection<string>)GetValue(TextsProperty); }
            set { SetValue(TextsProperty, value); }
        }

        /// <summary>
        /// Has no default value, so it stays null until a value is assigned to it.
        /// </summary>
        public static readonly DependencyProperty SelTextProperty =
        DependencyProperty.Register("SelText", typeof(string), typeof(SelectTextFromList));
        public string SelText
        {
            get { return (string)GetValue(SelTextProperty); }
            set { SetValue(SelTextProperty, value); }
        }

        public ICommand OkCommand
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

        /// <summary>
        /// Sets DialogResult to true, which requires the window to have been shown with ShowDialog.
        /// </summary>
        private void OkCommand_Execute(object obj)
        {
            Logger.LogDebug($"{nameof(SelectTextFromList)}.{nameof(OkCommand_Execute)}");
            DialogResult = true;
            Close();
        }

        public ICommand CancelCommand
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
            Logger.LogDebug($"{nameof(SelectTextFromList)}.{nameof(CancelCommand_Execute)}");
            DialogResult = false;
            Close();
        }

        /// <summary>
        /// The constructor copies the caller's list into a new ObservableCollection, so later
        /// changes to the list are not shown; a null list throws ArgumentNullException.
        /// </summary>
        public SelectTextFromList(List<string> _texts)
        {
            InitializeComponent();
            
            Texts = new ObservableCollection<string>(_texts);

            DataContext = this;
        }
    }
}
