/*
 * Static helpers for the Revit add-in: an idle handler that hands each idle event to the running
 * application instance, and a mailer that tells the configured server administrators that Autodesk
 * Docs authorization is needed. All mail details (recipients, server, port, credentials, SSL) are
 * read from app settings on each send.
 */
using Microsoft.VisualBasic.CompilerServices;
using System;
using System.Text;

namespace GarbeRen.Revit
{
    [StandardModule]
    public sealed class ServerTools
    {
        /// <summary>
        /// Fits the EventHandler signature; sender and args are ignored.
        /// </summary>
        public static void OnIdle(object sender, EventArgs e)
        {
            ExtApp.thisApp.ExecuteIdleSolve();
        }

        #region Email Methods

        public static void SendEmail()
        {
            var Body = new StringBuilder();
            var sToAddress = "";
            var EmailSubject = "";
            var bUseSSL = false;

            var sEmailUseSSL = SettingTools.GetAppSetting("EmailUseSSL");

            // A missing or empty setting leaves SSL off; otherwise the text is converted, so
            // "True" turns it on.
            if (!string.IsNullOrEmpty(sEmailUseSSL))
                bUseSSL = Conversions.ToBoolean(sEmailUseSSL);

            //Send Mail
            EmailSubject = "Urgent: GarbeRen Requires Autodesk Docs Authorization";


            // The body carries its own br tags, so the text is formatted as HTML rather than by
            // the newlines AppendLine adds.
            Body.AppendLine("<b>GarbeRen requires authorization in Autodesk Docs for continued functionality.</b><br /><br />");

            Body.AppendLine("<b>Please log in to GarbeRen and navigate to the \"Settings\" menu > \"Autodesk Docs\" tab to complete the authorization process.</b><br /><br />");

            var mailList = SettingTools.GetAppSetting("ServerAdministratorEmail");
            if (sToAddress.Length > 0)
            {
                sToAddress += ",";
            }

            sToAddress += mailList;

            // The sender is the EmailAddress setting; the recipient string is passed on as read
            // from ServerAdministratorEmail.
            GarbeRen.Common.Tools.SendMail(SettingTools.GetAppSetting("EmailAddress"),
                    sToAddress,
                    EmailSubject,
                    Body.ToString(),
                    null,
                    SettingTools.GetAppSetting("EmailServerName"),
                    SettingTools.GetAppSetting("EmailPort"),
                    SettingTools.GetAppSetting("EmailPassword"),
                    bUseSSL);
        }

        #endregion
    }
}
