/*
 * Drives an embedded WebView2 sign-in window and extracts the OAuth authorization code from the
 * redirect address. The window passes itself as the command parameter. On each run the view model
 * reads the browser's current address. Once that address points at the callback, it replaces the
 * page with ResponseString and stores the code query value in Code, where bindings can read it.
 */
#region namespace

using System;
using System.Windows;
using System.Windows.Input;
using GarbeRen.Revit.AutoDesk_Platform_Services;
using GarbeRen.Revit.Helpers;
using GarbeRen.Revit.Views;
#endregion

namespace GarbeRen.Revit.ViewModels
{
    public class EmbeddedAPSAuthenticationBrowserViewModel : DependencyObject
    {
        #region Members
        
        // Target URL
        public static readonly DependencyProperty TargetURLProperty =
            DependencyProperty.Register("TargetURL", typeof(string), typeof(EmbeddedAPSAuthenticationBrowserViewModel));
        public string TargetURL {
            get { return (string)this.GetValue(TargetURLProperty); }
            set { this.SetValue(TargetURLProperty, value); }
        }

        // Temporary code
        public static readonly DependencyProperty CodeProperty =
            DependencyProperty.Register("Code", typeof(string), typeof(EmbeddedAPSAuthenticationBrowserViewModel));
        public string Code {
            get { return (string)this.GetValue(CodeProperty); }
            set { this.SetValue(CodeProperty, value); }
        }

        // Response String
        public static readonly DependencyProperty ResponseStringProperty =
            DependencyProperty.Register("ResponseString", typeof(string), typeof(EmbeddedAPSAuthenticationBrowserViewModel));
        public string ResponseString
        {
            get { return (string)this.GetValue(ResponseStringProperty); }
            set { this.SetValue(ResponseStringProperty, value); }
        }
        #endregion

        #region Commands
        
        // Get Code from Title Command
        public ICommand GetCodeFromTitleCommand
        {
            get
            {
                return new RelayCommand(GetCodeFromTitleCommand_Execute, GetCodeFromTitleCommand_CanExecute);
            }
        }
        
        private bool GetCodeFromTitleCommand_CanExecute(object obj)
        {
            return true;
        }

        private void GetCodeFromTitleCommand_Execute(object obj)
        {
            Logger.LogDebug(string.Format("{0}.{1}", nameof(EmbeddedAPSAuthenticationBrowserViewModel), nameof(GetCodeFromTitleCommand_Execute)));

            //Access the action Window embedded WebView
            EmbeddedAPSAuthenticationBrowser window = obj as EmbeddedAPSAuthenticationBrowser;
            Microsoft.Web.WebView2.Wpf.WebView2 browser = window.Browser;
            //Get URL of current WebView
            string currentSource = string.Empty;
            if (browser.CoreWebView2 != null)
                currentSource = browser.CoreWebView2.Source;

            //Listen for the URL to contain code
            if (currentSource.Contains(OAuthHandler.APSCallback.Replace("http://", "")))
            {
                try
                {
                    //Update the WebView to the call back
                    browser.CoreWebView2.NavigateToString(ResponseString);

                    //Extract the code from the URL
                    string valString = currentSource;
                    if (!valString.StartsWith("http://") && !valString.StartsWith("https://"))
                        valString = "http://" + valString;
                    Uri myUri = new Uri(valString);
                    var queryDictionary = System.Web.HttpUtility.ParseQueryString(myUri.Query);
                    Code = queryDictionary["code"];
                }
                catch (Exception ex)
                {
                    // A failure while navigating or parsing is only logged, and Code keeps its
                    // previous value.
                    Logger.LogWarning(ex);
                }
            }
        }
        #endregion

        #region Constructors
        /// <summary>
        /// The given string is the markup the browser shows once the callback address is reached.
        /// </summary>
        public EmbeddedAPSAuthenticationBrowserViewModel(string responseStringForSuccessfulAuth)
        {
            ResponseString = responseStringForSuccessfulAuth;
        }
        #endregion
    }
}
