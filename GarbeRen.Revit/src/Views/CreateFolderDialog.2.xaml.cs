/*
 * Code-behind for a WPF window whose button sets DialogResult to true, which closes a window shown
 * with ShowDialog and makes that call return true.
 */
using System.Windows;

namespace GarbeRen.Revit.Views
{
    public partial class CreateFolderDialog : Window
    {
        public CreateFolderDialog() => InitializeComponent();

        private void CreateFolderButton_Click(object sender, RoutedEventArgs e)
        {
            Logger.LogDebug($"{nameof(CreateFolderDialog)}.{nameof(CreateFolderButton_Click)}");
            DialogResult = true;
        }
    }
}
