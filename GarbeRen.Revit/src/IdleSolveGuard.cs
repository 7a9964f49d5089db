/*
 * Provides boolean checks that each return true when a dispatched solve should not go ahead, and
 * logs every call at debug level. The checks cover: no active document while remote auto-start is
 * on; a missing or unsaved document; no server; a missing or absent dispatch folder; no dispatch
 * note; a cloud model whose token cannot be made active; and a failed dispatch. Several checks act
 * as well as test. The document check stops the server panel's server, the authorization check
 * emails an alert and puts the job on hold, and the dispatch check performs the dispatch itself.
 */
using System;
using Autodesk.Revit.UI;
using Microsoft.VisualBasic.CompilerServices;

namespace GarbeRen.Revit
{
    public class IdleSolveGuard
    {
        public static bool IsNoActiveDocumentAndAutoStartRemote(Autodesk.Revit.UI.UIApplication app)
        {
            Logger.LogDebug(string.Format("{0}.{1}", "IdleSolveGuard", "IsNoActiveDocumentAndAutoStartRemote"), null);
            // The comparison is binary and case-sensitive, so only the exact setting text "True"
            // counts; "true" or a missing setting does not.
            return app.ActiveUIDocument is null && Operators.CompareString(SettingTools.GetAppSetting("AutoStartRemote"), "True", false) == 0;
        }

        public static bool IsNoDocumentPath(Autodesk.Revit.UI.UIApplication app)
        {
            Logger.LogDebug(string.Format("{0}.{1}", "IdleSolveGuard", "IsNoDocumentPath"), null);
            // An open document with an empty PathName has never been saved, so it is treated the
            // same as no document.
            if (app.ActiveUIDocument is null || string.IsNullOrEmpty(app.ActiveUIDocument.Document.PathName))
            {
                // Stopping the server is a side effect of this check, so calling it does more than
                // report when the document is absent.
                ExtApp.thisApp.ServerPanel.StopServer();
                return true;
            }
            else
            {
                return false;
            }
        }

        public static bool IsNoServer()
        {
            Logger.LogDebug(string.Format("{0}.{1}", "IdleSolveGuard", "IsNoServer"), null);
            return ExtApp.thisApp.Server is null;
        }

        public static bool IsInvalidDispatchDirectory(System.IO.DirectoryInfo diDispatch)
        {
            Logger.LogDebug(string.Format("{0}.{1}", "IdleSolveGuard", "IsInvalidDispatchDirectory"), null);
            // A DirectoryInfo for a path that does not exist is still non-null, so both null and
            // Exists are tested.
            return diDispatch is null || !diDispatch.Exists;
        }

        public static bool IsNoDispatchNote(GarbeRen.Common.Models.DispatchNote dn)
        {
            Logger.LogDebug(string.Format("{0}.{1}", "IdleSolveGuard", "IsNoDispatchNote"), null);
            return dn is null;
        }

        public static bool IsAuthorizationBlocked(GarbeRen.Common.Models.DispatchNote dn, System.IO.DirectoryInfo diDispatch)
        {
            Logger.LogDebug(string.Format("{0}.{1}", "IdleSolveGuard", "IsAuthorizationBlocked"), null);
            // The && short-circuits, so the token check, the alert and the hold happen only for
            // jobs that need authorization. dn must be non-null, since IsAuthorizationRequired
            // reads dn.CloudModel, so IsNoDispatchNote has to run first.
            return IsAuthorizationRequired(dn) && CheckTokenAndSendAlert(dn, diDispatch);
        }

        public static bool IsDispatchJobFailed(GarbeRen.Common.Models.DispatchNote dn, System.IO.DirectoryInfo diSession)
        {
            Logger.LogDebug(string.Format("{0}.{1}", "IdleSolveGuard", "IsDispatchJobFailed"), null);
            // Calling this performs the dispatch. The result is inverted so that true means the
            // dispatch failed, which matches the other guards.
            return !GarbeRen.Common.DispatchTools.DispatchJob(dn, diSession);
        }

        private static bool IsAuthorizationRequired(GarbeRen.Common.Models.DispatchNote dn)
        {
            Logger.LogDebug(string.Format("{0}.{1}", "IdleSolveGuard", "IsAuthorizationRequired"), null);
            // Only cloud models need authorization; any other dispatch note passes without a token
            // check.
            if (dn.CloudModel) return true;
            return false;
        }

        private static bool CheckTokenAndSendAlert(GarbeRen.Common.Models.DispatchNote dn, System.IO.DirectoryInfo diDispatch)
        {
            Logger.LogDebug(string.Format("{0}.{1}", "IdleSolveGuard", "CheckTokenAndSendAlert"), null);
            // One refresh is attempted when the token is inactive, and the state is then read
            // again rather than assuming the refresh worked.
            if (!APSTools._tokenHandler.IsTokenActive())
                APSTools._tokenHandler.RefreshToken();
            if (!APSTools._tokenHandler.IsTokenActive())
            {
                // If the token is still inactive, the alert goes out before the job is put on
                // hold, and true reports the block to IsAuthorizationBlocked.
                SendAlertEmail(dn);
                GarbeRen.Common.DispatchTools.OnHoldJob(dn, diDispatch);
            }
            else
            {
                return false;
            }

            return true;
        }

        private static void SendAlertEmail(GarbeRen.Common.Models.DispatchNote dn = null)
        {
            Logger.LogDebug(string.Format("{0}.{1}", "IdleSolveGuard", "SendAlertEmail"), null);
            // Any failure while building or sending the alert is logged as a warning and
            // swallowed, so a mail problem does not stop the caller from putting the job on hold.
            try
            {
                var body = new System.Text.StringBuilder();
                string notifyEmailAddress = "";
                string subject = "";
                bool EmailUseSSL = false;
                try
                {
                    // A setting that Conversions.ToBoolean cannot parse throws, is logged, and
                    // leaves SSL off.
                    string t = SettingTools.GetAppSetting("EmailUseSSL");
                    if (!string.IsNullOrEmpty(t))
                        EmailUseSSL = Conversions.ToBoolean(t);
                }
                catch (Exception ex)
                {
                    Logger.LogWarning(ex);
                }

                subject = "Urgent: GarbeRen Requires Autodesk Docs Authorization";
                body.AppendLine("<b>GarbeRen requires authorization in Autodesk Docs for continued functionality.</b><br /><br />");
                body.AppendLine("<b>Please log in to GarbeRen and navigate to the \"Settings\" menu > \"Autodesk Docs\" tab to complete the authorization process.</b><br /><br />");
                if (dn is object)
                {
                    body.AppendLine("<b>" + dn.JobType.ToString() + " Job On Hold: </b>" + dn.JobName + "<br /><br />");
                    string sPath = "";
                    // Compose-lot jobs link the folder of their GarbeRen file. Other jobs without a
                    // job directory get an empty link.
                    if (dn.JobType == GarbeRen.Common.JobType.ComposeLot || dn.JobType == GarbeRen.Common.JobType.ComposeLotPackage)
                        sPath = dn.GarbeRenFile.Directory.FullName;
                    else if (dn.JobDirectory is object)
                        sPath = dn.JobDirectory.FullName;
                    // Spaces in the href are encoded as %20 while the link text keeps the raw
                    // path; for example C:\Job A becomes C:\Job%20A in the href.
                    body.AppendLine("<b>Job Folder: </b><br /><a href=" + sPath.Replace(" ", "%20") + ">" + sPath + "</a><br /><br />");
                }

                string nDefaultNotifyEmailAddress = SettingTools.GetAppSetting("ServerAdministratorEmail");
                notifyEmailAddress = dn.NotifyEmailAddress;
                // Recipients are the job's own addresses, then a comma, then the administrator
                // address. With job address J and administrator A this gives "J,A", and with no
                // job address just "A" with no leading comma.
                if (!string.IsNullOrEmpty(notifyEmailAddress))
                    notifyEmailAddress += ",";
                notifyEmailAddress += "" + nDefaultNotifyEmailAddress;
                // The sender address and password are kept protected in settings and passed
                // through Security.Unprotect just before the send.
                GarbeRen.Common.Tools.SendMail(GarbeRen.Common.Tools.Security.Unprotect(SettingTools.GetAppSetting("EmailAddress")), notifyEmailAddress, subject, body.ToString(), null, SettingTools.GetAppSetting("EmailServerName"), SettingTools.GetAppSetting("EmailPort"), GarbeRen.Common.Tools.Security.Unprotect(SettingTools.GetAppSetting("EmailPassword")), EmailUseSSL);
            }
            catch (Exception ex)
            {
                Logger.LogWarning(ex);
            }
        }
    }
}
