using GarbeRen.Revit.ViewModels;
using GarbeRen.Revit.Views;

namespace GarbeRen.Revit.AutoDesk_Platform_Services;

public partial class OAuthHandler
{
    /// <summary>
    /// Opens the embedded sign-in browser at the sign-in page once its WebView2 is ready. The view
    /// model keeps the code when the page reaches APSCallback and shows the success page; the user
    /// then closes the window.
    /// </summary>
    static partial void GetCodeFromBrowser(string authorizeUrl, ref string code)
    {
        var browserWindow = new EmbeddedAPSAuthenticationBrowser(AuthorizationSuccessPage.SuccessPage());
        var viewModel = (EmbeddedAPSAuthenticationBrowserViewModel)browserWindow.DataContext;
        viewModel.TargetURL = authorizeUrl;

        browserWindow.Browser.CoreWebView2InitializationCompleted += (sender, e) =>
        {
            if (e.IsSuccess)
                browserWindow.Browser.CoreWebView2.Navigate(authorizeUrl);
        };

        browserWindow.ShowDialog();
        code = viewModel.Code;
    }
}
