/*
 * Backs an embedded WebView2 sign-in page by holding the target address, the captured
 * authorization code and the HTML to show after a successful sign-in. The view passes itself to
 * GetCodeFromTitleCommand. When the browser's current source contains the callback address, the
 * command replaces the page with ResponseString and reads the code query parameter from that
 * source into Code.
 */
using System;
using System.Linq;
using System.Windows;
using System.Windows.Input;
using GarbeRen.Revit.AutoDesk_Platform_Services;
using GarbeRen.Revit.AutoDesk_Platform_Services.Models;
using GarbeRen.Revit.Helpers;
using GarbeRen.Revit.Views;
using Microsoft.Web.WebView2.Core;

namespace GarbeRen.Revit.ViewModels
{
    public class EmbeddedAPSAuthenticationBrowserViewModel : DependencyObject
    {
        public static readonly DependencyProperty TargetURLProperty = DependencyProperty.Register("TargetURL", typeof(string), typeof(EmbeddedAPSAuthenticationBrowserViewModel));
        public static readonly DependencyProperty CodeProperty = DependencyProperty.Register("Code", typeof(string), typeof(EmbeddedAPSAuthenticationBrowserViewModel));
        public static readonly DependencyProperty ResponseStringProperty = DependencyProperty.Register("ResponseString", typeof(string), typeof(EmbeddedAPSAuthenticationBrowserViewModel));

        public string TargetURL { get => (string)GetValue(TargetURLProperty); set => SetValue(TargetURLProperty, value); }
        public string Code { get => (string)GetValue(CodeProperty); set => SetValue(CodeProperty, value); }
        public string ResponseString { get => (string)GetValue(ResponseStringProperty); set => SetValue(ResponseStringProperty, value); }

        #region COMMANDS ----------------------------------------------------------
        /// <summary>
        /// The getter builds a new RelayCommand on each access, and CanExecute always returns true.
        /// </summary>
        public ICommand GetCodeFromTitleCommand => new RelayCommand(GetCodeFromTitleCommand_Execute, GetCodeFromTitleCommand_CanExecute);
        private bool GetCodeFromTitleCommand_CanExecute(object obj) => true;
        private void GetCodeFromTitleCommand_Execute(object obj)
        {
            Logger.LogDebug($"{nameof(EmbeddedAPSAuthenticationBrowserViewModel)}.{nameof(GetCodeFromTitleCommand_Execute)}");

            // The command parameter is expected to be the EmbeddedAPSAuthenticationBrowser view,
            // whose WebView2 control is read here.
            var embeddedAPSAuthenticationBrowser = obj as EmbeddedAPSAuthenticationBrowser;
            var browser = embeddedAPSAuthenticationBrowser.Browser;
            var titleObjectInString = string.Empty;
            // CoreWebView2 is null until the control has been initialized; in that case the source
            // stays empty and nothing happens.
            if (browser.CoreWebView2 != null)
                titleObjectInString = browser.CoreWebView2.Source;

            // The scheme is stripped from the callback before matching, so the containment check
            // ignores how the callback's scheme is written.
            if (titleObjectInString.Contains(OAuthHandler.APSCallback.Replace("http://", "")))
            {
                try
                {
                    // Shows the success HTML in place of the callback page; the source was
                    // captured above, so the parsing below still sees the callback address.
                    browser.CoreWebView2.NavigateToString(ResponseString);
                    var myUri = titleObjectInString;
                    if (!myUri.StartsWith("http://") && !myUri.StartsWith("https://")) // URI validation
                        myUri = "http://" + myUri;
                    var url = new Uri(myUri);
                    // For a source ending in ?code=abc&state=1, ParseQueryString yields code=abc,
                    // so Code becomes abc; if there is no code parameter, Code is set to null.
                    var myQueryStringCollection = System.Web.HttpUtility.ParseQueryString(url.Query); // Receive query strings            
                    Code = myQueryStringCollection["code"]; // Receive authorization code
                }
                catch (Exception exc)
                {
                    // Any navigation or parsing failure is only logged, and Code keeps its earlier
                    // value.
                    Logger.LogWarning(exc);
                }
            }
        }
        #endregion ------------------------------------------------------------------

        public EmbeddedAPSAuthenticationBrowserViewModel(string responseStringForSuccessfulAuth)
        {
            ResponseString = responseStringForSuccessfulAuth;
        }
    }
}
