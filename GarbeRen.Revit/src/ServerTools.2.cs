/*
 * Static helpers for the Revit add-in that pass idle events on to the application's idle-solve
 * routine and email the configured server administrator an HTML notice asking them to authorize
 * Autodesk Docs. Every email setting is read from app settings at call time, so changes apply on
 * the next send.
 */
using System.Security.Principal;
using System.IO;
using System.Text;
using System;
using GarbeRen.Logging;
using GarbeRen.Common;
using GarbeRen.DataIsolation;
using Directory = System.IO.Directory;
using Exception = System.Exception;
using File = System.IO.File;
using Parameter = Autodesk.Revit.DB.Parameter;
using Path = System.IO.Path;
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;


namespace GarbeRen.Revit
{
    [StandardModule()]
    public sealed class ServerTools
    {
        /// <summary>
        /// Ignores sender and args and delegates to ExtApp.thisApp, so thisApp must already be
        /// assigned before this handler is subscribed.
        /// </summary>
        public static void OnIdle(object sender, EventArgs e)
        {
            ExtApp.thisApp.ExecuteIdleSolve();
        }


        public static void SendEmail()
        {
            StringBuilder strBuilder = new StringBuilder();
            string toAddress = "";
            string emailSubject = "";
            bool useSSL = false;
            // A missing or empty EmailUseSSL leaves SSL off; otherwise Conversions.ToBoolean
            // parses it, so "True" or "1" enables SSL.
            string useSSLstring = SettingTools.GetAppSetting("EmailUseSSL");
            if (!string.IsNullOrEmpty(useSSLstring))
            {
                useSSL = Conversions.ToBoolean(useSSLstring);
            }
            emailSubject = "Urgent: GarbeRen Requires Autodesk Docs Authorization";
            strBuilder.AppendLine("<b>GarbeRen requires authorization in Autodesk Docs for continued functionality.</b><br /><br />");
            strBuilder.AppendLine("<b>Please log in to GarbeRen and navigate to the \"Settings\" menu > \"Autodesk Docs\" tab to complete the authorization process.</b><br /><br />");

            string serverAdminEmail = SettingTools.GetAppSetting("ServerAdministratorEmail");
            // toAddress is still empty here, so no comma is added and the only recipient is the
            // administrator setting.
            if (!string.IsNullOrEmpty(toAddress)) toAddress += ",";
            toAddress += serverAdminEmail;

            // The sender, server, port and password all come from app settings, and the port is
            // passed as the raw setting string.
            GarbeRen.Common.Tools.SendMail(
                SettingTools.GetAppSetting("EmailAddress"),
                toAddress,
                emailSubject,
                strBuilder.ToString(),
                null,
                SettingTools.GetAppSetting("EmailServerName"),
                SettingTools.GetAppSetting("EmailPort"),
                SettingTools.GetAppSetting("EmailPassword"),
                useSSL
            );
        }
    }
}
