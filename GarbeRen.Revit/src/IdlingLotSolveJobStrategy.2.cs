/*
 * Runs a lot solve for a dispatched job, then mails the notify address a report with links to the
 * SOLVED folder and to each output file, attaching those files, and marks the job complete in the
 * dispatch directory. A failure while solving or completing instead moves the job to failed with
 * the exception message and sends a failure mail.
 */
using Autodesk.Revit.UI;
using GarbeRen.Common;
using GarbeRen.Common.Models;
using Microsoft.VisualBasic.CompilerServices;
using System;
using System.Collections.Generic;
using System.IO;
using System.Text;
using System.Threading.Tasks;

namespace GarbeRen.Revit;

public class IdlingLotSolveJobStrategy : IIdlingSolveJobStrategy
{
    public async Task Execute(UIApplication app, DispatchNote dn, DirectoryInfo diDispatch)
    {
        Logger.LogDebug(((nameof(IdlingLotSolveJobStrategy)) + ".") + (nameof(Execute)));

        try
        {
            var outputList = new List<string>();

            // The returned list replaces outputList, and its entries become both the links below
            // and the mail attachments.
            outputList = await SolveTools.SolveLot(app, dn, true, null, outputList);

            // Errors while building or sending this mail, including a null JobDirectory, are only
            // logged, so CompleteJob still runs after a failed notification.
            try
            {
                var body = new StringBuilder();
                body.AppendLine($"<b>{dn.JobType.ToString()} Job Complete: </b>{dn.JobName}<br /><br />");
                // Example: JobDirectory "C:\Jobs\Lot 1" gives href C:\Jobs\Lot%201\SOLVED and link
                // text C:\Jobs\Lot 1\SOLVED.
                body.AppendLine($"<b>Job Folder: </b><br /><a href={$"{dn.JobDirectory.FullName}\\SOLVED".Replace(" ", "%20")}>{dn.JobDirectory.FullName}\\SOLVED</a><br /><br />");

                // The Output Files section is written only when the solve returned paths.
                if (outputList.Count > 0)
                {
                    body.AppendLine("<b>Output Files:</b><br />");
                    foreach (var output in outputList)
                        body.AppendLine($"<a href={output.Replace(" ", "%20")}>{output}</a><br />");
                }

                bool useSSL = false;

                try
                {
                    string useSSLString = SettingTools.GetAppSetting("EmailUseSSL");
                    if (!string.IsNullOrEmpty(useSSLString))
                        useSSL = Conversions.ToBoolean(useSSLString);
                }
                catch (Exception ex)
                {
                    Logger.LogWarning(ex);
                }

                Tools.SendMail(SettingTools.GetAppSetting("EmailAddress"),
                               dn.NotifyEmailAddress,
                               $"{dn.JobType.ToString()} Complete: {dn.JobName}",
                               body.ToString(),
                               outputList,
                               SettingTools.GetAppSetting("EmailServerName"),
                               SettingTools.GetAppSetting("EmailPort"),
                               SettingTools.GetAppSetting("EmailPassword"),
                               useSSL);
            }
            catch (Exception ex)
            {
                Logger.LogWarning(ex);
            }

            DispatchTools.CompleteJob(dn, diDispatch);
        }
        catch (Exception ex)
        {
            // The job is moved to failed before the mail is built, and this mail is not inside its
            // own try, so an exception from it leaves the task returned by Execute faulted.
            DispatchTools.FailJob(dn, diDispatch, ex.Message);

            var body = new StringBuilder();
            body.AppendLine($"<b>{dn.JobType.ToString()} Job Failed: </b>{dn.JobName}<br /><br />");
            // The failure mail links the same SOLVED folder as the success mail and sends no
            // attachments.
            body.AppendLine($"<b>Job Folder: </b><br /><a href={$"{dn.JobDirectory.FullName}\\SOLVED".Replace(" ", "%20")}>{dn.JobDirectory.FullName}\\SOLVED</a><br /><br />");

            bool useSSL = false;

            try
            {
                string useSSLString = SettingTools.GetAppSetting("EmailUseSSL");
                if (!string.IsNullOrEmpty(useSSLString))
                    useSSL = Conversions.ToBoolean(useSSLString);
            }
            catch (Exception innerEx)
            {
                Logger.LogWarning(innerEx);
            }

            Tools.SendMail(SettingTools.GetAppSetting("EmailAddress"),
                           dn.NotifyEmailAddress,
                           $"{dn.JobType.ToString()} Failed: {dn.JobName}",
                           body.ToString(),
                           null,
                           SettingTools.GetAppSetting("EmailServerName"),
                           SettingTools.GetAppSetting("EmailPort"),
                           SettingTools.GetAppSetting("EmailPassword"),
                           useSSL);
        }
    }
}
