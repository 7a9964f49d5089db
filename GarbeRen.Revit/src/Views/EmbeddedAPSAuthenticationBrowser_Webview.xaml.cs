/*
 * Hosts a WebView2 browser for an APS sign-in, with a view model built from the expected success
 * response string as its data context. The constructor starts WebView2 creation asynchronously,
 * using a user-data folder under the temp path. Once initialization succeeds, each change of
 * document title runs the view model's GetCodeFromTitleCommand with the window as the parameter.
 * Back and Forward navigate only after initialization has succeeded and when there is history in
 * that direction.
 */
using Microsoft.Web.WebView2.Wpf;
using System.IO;
using System.ComponentModel;
using System.Windows;
using System.Windows.Controls;
using GarbeRen.Revit.ViewModels;

namespace GarbeRen.Revit.Views
{
    public partial class EmbeddedAPSAuthenticationBrowser : Window


    {
       

        private bool _webViewInitialized;
        public EmbeddedAPSAuthenticationBrowser(string responseStringForSuccessfulAuth)
        {
            _webViewInitialized = false;
            this.InitializeComponent();
            var vm = new EmbeddedAPSAuthenticationBrowserViewModel(responseStringForSuccessfulAuth);
            this.DataContext = vm;
            

            // The handler is attached before initialization starts, so a completion that arrives
            // quickly is not missed.
            Browser.CoreWebView2InitializationCompleted += Browser_CoreWebView2InitializationCompleted;
            

            // Every instance of this window uses the same folder, for example %TEMP%\GarbeRen for
            // Revit\WebView2, so browser data is shared between them.
            string userDataFolder = Path.Combine(Path.GetTempPath(), "GarbeRen for Revit", "WebView2");
            InitializeWebView(userDataFolder);
        }

        /// <summary>
        /// The constructor cannot await this method, so success or failure is reported only through
        /// CoreWebView2InitializationCompleted.
        /// </summary>
        private async void InitializeWebView(string userDataFolder)
        {
            var webView2Environment = await Microsoft.Web.WebView2.Core.CoreWebView2Environment.CreateAsync(null, userDataFolder);
            var t3 = Browser.EnsureCoreWebView2Async(webView2Environment);
        }

        private void Window_Closing(object sender, CancelEventArgs e)
        {
            // Every way of closing, the title bar included, sets DialogResult to true.
            this.DialogResult = true;

        }

        private void Browser_CoreWebView2InitializationCompleted(object sender, Microsoft.Web.WebView2.Core.CoreWebView2InitializationCompletedEventArgs e)
        {
            // If initialization fails, no title handler is attached and _webViewInitialized stays
            // false, so Back and Forward do nothing.
            if (e.IsSuccess)
            {
               
                Browser.CoreWebView2.DocumentTitleChanged += Browser_DocumentTitleChanged;
                _webViewInitialized = true;
            }
        }

        private void Browser_DocumentTitleChanged(object sender, object e)
        {
            Logger.LogDebug($"{nameof(EmbeddedAPSAuthenticationBrowser)}.{nameof(Browser_DocumentTitleChanged)}");

            //for WebView2 library, this will contain the response from the redirect url
            if (DataContext is EmbeddedAPSAuthenticationBrowserViewModel)
                ((EmbeddedAPSAuthenticationBrowserViewModel)DataContext).GetCodeFromTitleCommand.Execute(this);

            
        }

        private void Back_Click(object sender, RoutedEventArgs e)
        {
            if (_webViewInitialized && Browser.CanGoBack)
                Browser.GoBack();
        }
        private void Forward_Click(object sender, RoutedEventArgs e)
        {
            if (_webViewInitialized && Browser.CanGoForward)
                Browser.GoForward();
        }
    }
}
