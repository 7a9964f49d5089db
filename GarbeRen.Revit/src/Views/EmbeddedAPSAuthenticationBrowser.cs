/*
 * A sign-in window that hosts a WebView2 browser and hands each page title to a view model built
 * from the expected success response. The browser environment uses a user data folder under the
 * temp path. Once the core reports successful initialization, every title change runs
 * GetCodeFromTitleCommand with this window as its parameter. Back and Forward work only after that
 * initialization.
 */
using GarbeRen.Revit.ViewModels;
using Microsoft.VisualBasic.CompilerServices;
using System.ComponentModel;
using System.IO;
using System.Runtime.CompilerServices;
using System.Windows;
using System.Windows.Controls;

namespace GarbeRen.Revit.Views;

public partial class EmbeddedAPSAuthenticationBrowser : Window
{
    public EmbeddedAPSAuthenticationBrowser(string responseStringForSuccessfulAuth)
    {
        // Stays false until the completed event reports success.
        _webViewInitialized = false;
        InitializeComponent();
        EmbeddedAPSAuthenticationBrowserViewModel viewModel = new(responseStringForSuccessfulAuth);
        DataContext = viewModel;

        Browser.CoreWebView2InitializationCompleted += Browser_CoreWebView2InitializationCompleted;

        string userDataFolder = Path.Combine(
            Path.GetTempPath(), 
            "GarbeRen for Revit", 
            "WebView2"
            );
        // The environment is created asynchronously without blocking the constructor. The later
        // EnsureCoreWebView2Async call is not awaited, so its outcome arrives through the
        // completed event.
        InitializeWebView(userDataFolder);
    }

    private async void InitializeWebView(string userDataFolder)
    {
        // A null browser folder makes WebView2 use the installed runtime, and user data such as
        // cookies persists in the given folder between runs.
        var webView2EnvironmentResult = await Microsoft.Web.WebView2.Core.CoreWebView2Environment.CreateAsync(null, userDataFolder);
        // The task is discarded, so success or failure is seen only in
        // Browser_CoreWebView2InitializationCompleted.
        _ = Browser.EnsureCoreWebView2Async(webView2EnvironmentResult);
    }

    private void Window_Closing(object sender, CancelEventArgs e)
    {
        // Set on every close, so closing by the title bar also ends ShowDialog with true.
        DialogResult = true;
    }

    private bool _webViewInitialized = false;
    private void Browser_CoreWebView2InitializationCompleted(object sender, Microsoft.Web.WebView2.Core.CoreWebView2InitializationCompletedEventArgs e)
    {
        // On failure no title handler is attached and the flag stays false, so the navigation
        // buttons do nothing.
        if (e.IsSuccess)
        {
            Browser.CoreWebView2.DocumentTitleChanged += Browser_DocumentTitleChanged;
            _webViewInitialized = true;
        }
    }

    private void Browser_DocumentTitleChanged(object sender, object e)
    {
        Logger.LogDebug($"{nameof(EmbeddedAPSAuthenticationBrowser)}.{nameof(Browser_DocumentTitleChanged)}", null);
        // Logic to check title and act accordingly
        if (DataContext is EmbeddedAPSAuthenticationBrowserViewModel)
        {
            ((EmbeddedAPSAuthenticationBrowserViewModel)DataContext).GetCodeFromTitleCommand.Execute(this);
        }
    }

    private void Back_Click(object sender, RoutedEventArgs e)
    {
        // CanGoBack is checked as well, so a press with no history does nothing.
        if(_webViewInitialized && Browser.CanGoBack)
        {
            Browser.GoBack();
        }
    }

    private void Forward_Click(object sender, RoutedEventArgs e)
    {
        if (_webViewInitialized && Browser.CanGoForward)
        {
            Browser.GoForward();
        }
    }
}
