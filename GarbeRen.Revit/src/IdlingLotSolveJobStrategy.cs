/*
 * Runs a lot solve for a dispatched job, reports the result by email, then records the job's final
 * state in the dispatch folder. SolveLot supplies the list of output files. On success, a
 * completion email links the job's SOLVED subfolder and each output, and CompleteJob runs whether
 * or not that email was sent. Any exception from the solve or from CompleteJob fails the job with
 * the exception's message and sends a failure email instead.
 */
using System;
using GarbeRen.Revit.Models;
using Microsoft.VisualBasic.CompilerServices;

namespace GarbeRen.Revit
{
    public class IdlingLotSolveJobStrategy : IIdlingSolveJobStrategy
    {
        public IdlingLotSolveJobStrategy() : base()
        {
        }

        public async System.Threading.Tasks.Task Execute(Autodesk.Revit.UI.UIApplication app, GarbeRen.Common.Models.DispatchNote dn, System.IO.DirectoryInfo diDispatch)
        {
            Logger.LogDebug(string.Format("{0}.{1}", "IdlingLotSolveJobStrategy", "Execute"), null);
            try
            {
                var outputFileFullNames = new System.Collections.Generic.List<string>();
                // SolveLot is given the empty list, and its returned list replaces it, so the list
                // used below is the one the solve returns.
                outputFileFullNames = await SolveTools.SolveLot(app, dn, true, null, outputFileFullNames);
                try
                {
                    var body = new System.Text.StringBuilder();
                    body.AppendLine("<b>" + dn.JobType.ToString() + " Job Complete: </b>" + dn.JobName + "<br /><br />");
                    // The folder link points at the SOLVED subfolder of the job directory, with
                    // spaces in the href encoded as %20.
                    body.AppendLine("<b>Job Folder: </b><br /><a href=" + (dn.JobDirectory.FullName + @"\SOLVED").Replace(" ", "%20") + ">" + dn.JobDirectory.FullName + @"\SOLVED</a><br /><br />");
                    // The output section is left out when the solve produced no files.
                    if (outputFileFullNames.Count > 0)
                    {
                        body.AppendLine("<b>Output Files:</b><br />");
                        foreach (var f in outputFileFullNames)
                            body.AppendLine("<a href=" + f.Replace(" ", "%20") + ">" + f + "</a><br />");
                    }

                    bool EmailUseSSL = false;
                    try
                    {
                        string t = SettingTools.GetAppSetting("EmailUseSSL");
                        if (!string.IsNullOrEmpty(t))
                            EmailUseSSL = Conversions.ToBoolean(t);
                    }
                    catch (Exception ex)
                    {
                        Logger.LogWarning(ex);
                    }

                    // The output list is passed to SendMail here, whereas the failure email passes
                    // null in that position. The sender and password are unprotected from
                    // settings.
                    GarbeRen.Common.Tools.SendMail(GarbeRen.Common.Tools.Security.Unprotect(SettingTools.GetAppSetting("EmailAddress")), dn.NotifyEmailAddress, dn.JobType.ToString() + " Complete: " + dn.JobName, body.ToString(), outputFileFullNames, SettingTools.GetAppSetting("EmailServerName"), SettingTools.GetAppSetting("EmailPort"), GarbeRen.Common.Tools.Security.Unprotect(SettingTools.GetAppSetting("EmailPassword")), EmailUseSSL);
                }
                catch (Exception ex)
                {
                    // A mail failure is only logged, so CompleteJob still runs afterwards.
                    Logger.LogWarning(ex);
                }

                GarbeRen.Common.DispatchTools.CompleteJob(dn, diDispatch);
            }
            catch (Exception ex)
            {
                string errMsg = ex.Message;
                // FailJob runs before the failure email is built, so the job is marked failed even
                // if sending throws. That send is not wrapped in a try, so its exception ends
                // Execute as a faulted task.
                GarbeRen.Common.DispatchTools.FailJob(dn, diDispatch, errMsg);
                var body = new System.Text.StringBuilder();
                body.AppendLine("<b>" + dn.JobType.ToString() + " Job Failed: </b>" + dn.JobName + "<br /><br />");
                body.AppendLine("<b>Job Folder: </b><br /><a href=" + (dn.JobDirectory.FullName + @"\SOLVED").Replace(" ", "%20") + ">" + dn.JobDirectory.FullName + @"\SOLVED</a><br /><br />");
                bool EmailUseSSL = false;
                try
                {
                    string t = SettingTools.GetAppSetting("EmailUseSSL");
                    if (!string.IsNullOrEmpty(t))
                        EmailUseSSL = Conversions.ToBoolean(t);
                }
                catch (Exception ex2)
                {
                    Logger.LogWarning(ex2);
                }

                GarbeRen.Common.Tools.SendMail(GarbeRen.Common.Tools.Security.Unprotect(SettingTools.GetAppSetting("EmailAddress")), dn.NotifyEmailAddress, dn.JobType.ToString() + " Failed: " + dn.JobName, body.ToString(), null, SettingTools.GetAppSetting("EmailServerName"), SettingTools.GetAppSetting("EmailPort"), GarbeRen.Common.Tools.Security.Unprotect(SettingTools.GetAppSetting("EmailPassword")), EmailUseSSL);
            }
        }
    }
}
