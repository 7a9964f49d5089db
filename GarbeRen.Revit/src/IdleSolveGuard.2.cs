/*
 * Provides the checks an idle-time job run makes, each logging a debug line and returning true
 * when the run should not go on. Most only test a value, but three also act: IsNoDocumentPath
 * stops the server panel's server whenever it returns true; IsAuthorizationBlocked may refresh the
 * token, email an alert and put the job on hold; and IsDispatchJobFailed performs the dispatch
 * itself. IsAuthorizationBlocked reads dn.CloudModel, so a caller must rule out a null note, as
 * IsNoDispatchNote does, before calling it.
 */
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;
using GarbeRen.Common;
using GarbeRen.Common.Models;
using Microsoft.VisualBasic.CompilerServices;
using System;
using System.IO;
using System.Text;

namespace GarbeRen.Revit;

public class IdleSolveGuard
{
    /// <summary>
    /// Determines whether no active document is present and auto-start of remote operations is enabled.
    /// </summary>
    public static bool IsNoActiveDocumentAndAutoStartRemote(UIApplication app)
    {
        Logger.LogDebug(((nameof(IdleSolveGuard)) + ".") + (nameof(IsNoActiveDocumentAndAutoStartRemote)));

        // CompareString with textCompare false is an ordinal, case-sensitive match that treats
        // null as an empty string, so only the exact setting "True" passes, and "true" or a
        // missing setting gives false.
        return ((app.ActiveUIDocument is null)) && ((Operators.CompareString(SettingTools.GetAppSetting("AutoStartRemote"), "True", false) == 0));
    }

    /// <summary>
    /// Determines whether no active document is present or its document path is empty.
    /// </summary>
    public static bool IsNoDocumentPath(UIApplication app)
    {
        Logger.LogDebug(((nameof(IdleSolveGuard)) + ".") + (nameof(IsNoDocumentPath)));

        // The null test short-circuits before Document is read, and a document that has never been
        // saved has an empty PathName, so it also counts as having no path.
        if (app.ActiveUIDocument is null || string.IsNullOrEmpty(app.ActiveUIDocument.Document.PathName))
        {
            // Every true result also stops the server, so calling this as a plain query has
            // consequences.
            ExtApp.thisApp.ServerPanel.StopServer();

            return true;
        }
        else
        {
            return false;
        }
    }

    /// <summary>
    /// Determines whether no server instance is currently running.
    /// </summary>
    public static bool IsNoServer()
    {
        Logger.LogDebug(((nameof(IdleSolveGuard)) + ".") + (nameof(IsNoServer)));

        return ExtApp.thisApp.Server is null;
    }

    /// <summary>
    /// Determines whether the dispatch directory is missing or does not exist.
    /// </summary>
    public static bool IsInvalidDispatchDirectory(DirectoryInfo diDispatch)
    {
        Logger.LogDebug(((nameof(IdleSolveGuard)) + ".") + (nameof(IsInvalidDispatchDirectory)));

        return diDispatch is null || !diDispatch.Exists;
    }

    /// <summary>
    /// Determines whether no dispatch note has been provided.
    /// </summary>
    public static bool IsNoDispatchNote(DispatchNote dn)
    {
        Logger.LogDebug(((nameof(IdleSolveGuard)) + ".") + (nameof(IsNoDispatchNote)));

        return dn is null;
    }

    /// <summary>
    /// Determines whether the job requires cloud authorization and the token could not be activated.
    /// </summary>
    public static bool IsAuthorizationBlocked(DispatchNote dn, DirectoryInfo diDispatch)
    {
        Logger.LogDebug(((nameof(IdleSolveGuard)) + ".") + (nameof(IsAuthorizationBlocked)));

        // The && short-circuits, so the token check, and any alert or hold, happens only for
        // cloud-model jobs.
        return (IsAuthorizationRequired(dn)) && CheckTokenAndSendAlert(dn, diDispatch);
    }

    /// <summary>
    /// Determines whether dispatching the job from the session folder failed.
    /// </summary>
    public static bool IsDispatchJobFailed(DispatchNote dn, DirectoryInfo diSession)
    {
        Logger.LogDebug(((nameof(IdleSolveGuard)) + ".") + (nameof(IsDispatchJobFailed)));

        // Calling this check performs the dispatch, so each call runs DispatchJob again.
        return !DispatchTools.DispatchJob(dn, diSession);
    }

    private static bool IsAuthorizationRequired(DispatchNote dn)
    {
        Logger.LogDebug(((nameof(IdleSolveGuard)) + ".") + (nameof(IsAuthorizationRequired)));

        if (dn.CloudModel)
            return true;

        return false;
    }

    private static bool CheckTokenAndSendAlert(DispatchNote dn, DirectoryInfo diDispatch)
    {
        Logger.LogDebug(((nameof(IdleSolveGuard)) + ".") + (nameof(CheckTokenAndSendAlert)));

        // One refresh is tried when the token is inactive, and the state is read again instead of
        // relying on the refresh call.
        if (!APSTools._tokenHandler.IsTokenActive())
            APSTools._tokenHandler.RefreshToken();

        if (!APSTools._tokenHandler.IsTokenActive())
        {
            // Reaching this branch means blocked: the alert goes out before the job is put on hold
            // in the dispatch directory.
            SendAlertEmail(dn);
            DispatchTools.OnHoldJob(dn, diDispatch);
        }
        else
        {
            return false;
        }

        return true;
    }

    /// <summary>
    /// With dn null, the mail carries only the generic message and goes to the administrator
    /// setting alone.
    /// </summary>
    private static void SendAlertEmail(DispatchNote dn = null)
    {
        Logger.LogDebug(((nameof(IdleSolveGuard)) + ".") + (nameof(SendAlertEmail)));

        // The outer catch logs any failure, SendMail included, as a warning, so a failed alert
        // never stops the job from being put on hold.
        try
        {
            var body = new StringBuilder();
            string toAddress = "";
            string subjectLine = "";
            bool useSSL = false;

            try
            {
                // A value Conversions.ToBoolean cannot convert throws, is logged, and leaves
                // useSSL false, and an empty or missing setting also means false.
                string useSSLString = SettingTools.GetAppSetting("EmailUseSSL");
                if (!string.IsNullOrEmpty(useSSLString))
                    useSSL = Conversions.ToBoolean(useSSLString);
            }
            catch (Exception ex)
            {
                Logger.LogWarning(ex);
            }

            subjectLine = "Urgent: GarbeRen Requires Autodesk Docs Authorization";

            body.AppendLine("<b>GarbeRen requires authorization in Autodesk Docs for continued functionality.</b><br /><br />");
            body.AppendLine("<b>Please log in to GarbeRen and navigate to the \"Settings\" menu > \"Autodesk Docs\" tab to complete the authorization process.</b><br /><br />");

            if (dn is not null)
            {
                body.AppendLine($"<b>{dn.JobType.ToString()} Job On Hold: </b>{dn.JobName}<br /><br />");

                string jobFolder = "";

                // Lot-solve and doc-review jobs report the folder of their GarbeRen file; other
                // jobs report their job directory, or an empty string if they have none.
                if (dn.JobType == JobType.Lot || dn.JobType == JobType.PublishAcad)
                    jobFolder = dn.GarbeRenFile.Directory.FullName;
                else if (dn.JobDirectory is not null)
                    jobFolder = dn.JobDirectory.FullName;

                // Spaces become %20 only in the href, while the link text keeps the raw path, and
                // an empty jobFolder yields an empty link.
                body.AppendLine($"<b>Job Folder: </b><br /><a href={jobFolder.Replace(" ", "%20")}>{jobFolder}</a><br /><br />");
            }

            string serverAdminEmail = SettingTools.GetAppSetting("ServerAdministratorEmail");

            // Recipients are joined as a comma list: notify address A and admin B give "A,B"; with
            // no note or no notify address only B remains, since null plus a string is that
            // string.
            toAddress = dn?.NotifyEmailAddress;

            if (!string.IsNullOrEmpty(toAddress))
                toAddress += ",";
            toAddress += serverAdminEmail;

            Tools.SendMail(SettingTools.GetAppSetting("EmailAddress"),
                           toAddress,
                           subjectLine,
                           body.ToString(),
                           null,
                           SettingTools.GetAppSetting("EmailServerName"),
                           SettingTools.GetAppSetting("EmailPort"),
                           SettingTools.GetAppSetting("EmailPassword"),
                           useSSL);
        }
        catch (Exception ex)
        {
            Logger.LogWarning(ex);
        }
    }
}
