/*
 * Modal dialog that lists every category of a Revit document, sorted by name, for the user to pick
 * from, then reports OK or Cancel through DialogResult. The constructor builds the Categories
 * collection the XAML binds to. The caller reads the models back after ShowDialog returns.
 */
using System.Collections.ObjectModel;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;

namespace GarbeRen.Revit.Views
{
    /// <summary>
    /// Interaction logic for SelectCategories.xaml
    /// </summary>
    public partial class SelectCategories : Window
    {
        public static readonly DependencyProperty CategoriesProperty =
        DependencyProperty.Register("Categories", typeof(ObservableCollection<Models.CategoryModel>), typeof(SelectCategories));
        public ObservableCollection<Models.CategoryModel> Categories
        {
            get { return (ObservableCollection<Models.CategoryModel>)GetValue(CategoriesProperty); }
            set { SetValue(CategoriesProperty, value); }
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
        /// DialogResult can only be set when the window was opened with ShowDialog; otherwise WPF
        /// throws InvalidOperationException.
        /// </summary>
        private void OkCommand_Execute(object obj)
        {
            Logger.LogDebug($"{nameof(SelectCategories)}.{nameof(OkCommand_Execute)}");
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
            Logger.LogDebug($"{nameof(SelectCategories)}.{nameof(CancelCommand_Execute)}");
            DialogResult = false;
            Close();
        }
        public SelectCategories(Autodesk.Revit.DB.Document doc)
        {
            InitializeComponent();
            Categories = new ObservableCollection<Models.CategoryModel>();
            // The settings' category collection is not generic, so it is cast element by element
            // to Category before ordering by Name; each model is built with true as its second
            // argument.
            foreach (Autodesk.Revit.DB.Category tmpCat in doc.Settings.Categories.Cast<object>().Select(tmpCat => (Autodesk.Revit.DB.Category)tmpCat).OrderBy(tmpCat => tmpCat.Name))
                Categories.Add(new Models.CategoryModel(tmpCat, true));

            DataContext = this;
        }
    }
}
