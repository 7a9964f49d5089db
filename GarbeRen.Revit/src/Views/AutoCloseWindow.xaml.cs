using Autodesk.Revit.DB;
using System.Windows;

using GarbeRen.Common.Views;
using System.Threading;
using System.Threading.Tasks;

namespace GarbeRen.Revit.Views
{
    /// <summary>
    /// Interaction logic for AutoCloseWindow.xaml
    /// </summary>
    public partial class AutoCloseWindow : Window
    {

        public AutoCloseWindow()
        {
            InitializeComponent();

        }

        /// <summary>
        /// The three-second pause is awaited inside Loaded, so the window renders. The window then closes as if
        /// OK were pressed, so ShowDialog returns true either way.
        /// </summary>
        private async void Window_Loaded(object sender, RoutedEventArgs e)
        {
            await Task.Delay(3000);
            if (!IsVisible) return;
            // Null arguments are fine because the handler never reads them.
            Button_Click(null,null);
        }


        private void Button_Click(object sender, RoutedEventArgs e)
        {
            Logger.LogDebug($"{this.GetType().Name}.{System.Reflection.MethodBase.GetCurrentMethod().Name}");
            DialogResult = true;
            Close();
        }

    }


}
