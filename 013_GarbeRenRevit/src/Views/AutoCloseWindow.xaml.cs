using Autodesk.Revit.DB;
using System.Windows;

using GarbeRen.Common.Views;
using System.Threading;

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
        /// The three-second pause runs on the UI thread inside Loaded. The window then closes as if
        /// OK were pressed, so ShowDialog returns true either way.
        /// </summary>
        private void Window_Loaded(object sender, RoutedEventArgs e)
        {
            Thread.Sleep(3000);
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
