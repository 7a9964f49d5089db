/*
 * Code-behind for a window bound to a ManuallyUploadCloudModelViewModel: the constructor sets it
 * as the binding source, selection changes run its reload command, and closing the window clears
 * the binding source.
 */
using System.Windows;
using System.Windows.Controls;

namespace GarbeRen.Revit.Views
{
    /// <summary>
    /// Interaction logic for ManuallyUploadCloudModel.xaml
    /// </summary>
    public partial class ManuallyUploadCloudModel
    {
        private void ReloadOptSets(
            object sender,
            SelectionChangedEventArgs e
        )
        {
            Logger.LogDebug($"{nameof(ManuallyUploadCloudModel)}.{nameof(ReloadOptSets)}");
            // The type check skips the command when DataContext is null, as after Window_Closed,
            // or holds another type.
            if (DataContext is ViewModels.ManuallyUploadCloudModelViewModel viewModel)
            {
                viewModel.ReloadOptSetsCommand.Execute(null);
            }
        }

        public ManuallyUploadCloudModel(ViewModels.ManuallyUploadCloudModelViewModel viewModel)
        {
            InitializeComponent();
            DataContext = viewModel;  
        }

        private void Window_Closed(
            object sender,
            System.EventArgs e
        )
        {
            // Detaches the window's bindings from the view model once the window is closed.
            DataContext = null;
        }
    }
}
