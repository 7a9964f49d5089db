/*
 * Reads a multifamily dispatch note, turns it into the job-level and per-unit view models that
 * SolveHandler takes, runs the solve, and reports the result by email and through the dispatch
 * folder. Execute drives the whole path: it loads the dto, refreshes the shared metric-unit flag
 * from the assembly template, builds the models, starts the handler and waits up to three hours
 * for the progress view model to signal that it is done. The mail helpers share one sender built
 * from app settings, and ExistingFiles trims the attachment lists to files that are on disk. An
 * exception anywhere in Execute fails the job and sends a failure email, while errors inside the
 * metric check and the email sending are only logged.
 */
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;
using GarbeRen.Common;
using GarbeRen.DataIsolation.DAOs;
using GarbeRen.DataIsolation.DTOs;
using GarbeRen.Revit.Commands;

namespace GarbeRen.Revit;

/// <summary>
/// Runs a multifamily solve on the already open Revit document through <see cref="SolveHandler"/>.
/// </summary>
public class IdlingMultifamilySolveJobStrategy : IIdlingSolveJobStrategy
{
    private readonly UIApplication uiapp;
    private readonly Document doc;
    
    // Bounds the wait for the solve so a hang cannot block the job indefinitely.
    private static readonly TimeSpan CompletionTimeout = TimeSpan.FromHours(3);

    public IdlingMultifamilySolveJobStrategy(UIApplication uiapp, Document doc)
    {
        this.uiapp = uiapp;
        this.doc = doc;
    }

    /// <summary>
    /// Sets the process-wide MultifamilySolveSettings flag from the template file. When the path is
    /// empty or the file is missing, the flag keeps whatever value it already had. A failing check
    /// is logged rather than aborting the job.
    /// </summary>
    private void UpdateMetricUnitSetting(string assemblyTemplatePath, UIApplication app)
    {
        Logger.LogDebug($"{nameof(IdlingMultifamilySolveJobStrategy)}.{nameof(UpdateMetricUnitSetting)}");

        if (string.IsNullOrEmpty(assemblyTemplatePath) || !System.IO.File.Exists(assemblyTemplatePath))
            return;
        try
        {
            MultifamilySolveSettings.Instance.IsMetricUnitForMultifamilySolve = MultifamilyCommandHelpers.BuildCheckIsMetricDelegate(app).Invoke(assemblyTemplatePath);
        }
        catch (Exception ex)
        {
            Logger.LogWarning(ex);
        }
    }

    /// <summary>
    /// Copies the job-level fields one to one, though some names differ: NotifyEmailAddress feeds
    /// EmailRecipient, ExportXray feeds IsConnect, and ExecuteRoutines feeds IsSolveRoutines.
    /// </summary>
    private GarbeRen.Common.ViewModels.GeneralTabViewModel BuildGeneralInfo(DispatchNoteDto dto)
    {
        Logger.LogDebug($"{nameof(IdlingMultifamilySolveJobStrategy)}.{nameof(BuildGeneralInfo)}");

        var gr = new GarbeRen.Common.ViewModels.GeneralTabViewModel();
        gr.AssemblyTemplate = dto.AssemblyTemplate;
        gr.IsAutoAssemble = dto.IsAutoAssemble;
        gr.JobLocation = dto.JobLocation;
        gr.JobName = dto.JobName;
        gr.OutputLocation = dto.OutputLocation;
        gr.OutputName = dto.OutputName;
        gr.IsOutPutLocationCustom = dto.IsOutPutLocationCustom;
        gr.IsOutPutNameCustom = dto.IsOutPutNameCustom;
        gr.ClientName = dto.ClientName;
        gr.ProjectAddress = dto.ProjectAddress;
        gr.Subdivision = dto.Subdivision;
        gr.LotNumber = dto.LotNumber;
        gr.IsDWF = dto.IsDWF;
        gr.IsDWFx = dto.IsDWFx;
        gr.IsPDF = dto.IsPDF;
        gr.EmailRecipient = dto.NotifyEmailAddress;
        gr.IsSolveOnLspRemote = dto.IsSolveOnLspRemote;
        gr.IsJobPriorityHigh = dto.IsJobPriorityHigh;
        gr.IsFBX = dto.ExportFBX;
        gr.IsIFC = dto.ExportIFC;
        gr.IsConnect = dto.ExportXray;
        gr.IsSolveRoutines = dto.ExecuteRoutines;
        return gr;
    }

    /// <summary>
    /// Produces one UnitTabViewModel per dto unit, in dto order. The loop does not null-check
    /// MultifamilyUnits; Execute rejects a null or empty list before calling this.
    /// </summary>
    private List<GarbeRen.Common.ViewModels.UnitTabViewModel> BuildUnits(DispatchNoteDto dto)
    {
        Logger.LogDebug($"{nameof(IdlingMultifamilySolveJobStrategy)}.{nameof(BuildUnits)}");

        var units = new List<GarbeRen.Common.ViewModels.UnitTabViewModel>();
        foreach (var u in dto.MultifamilyUnits)
        {
            var unit = new GarbeRen.Common.ViewModels.UnitTabViewModel(u.UnitNumber);
            unit.UnitTitle = u.UnitTitle;
            unit.SourceFile = u.SourceFile;
            unit.ProjectFile = u.ProjectFile;
            unit.IsMirrorProject = u.IsMirrorProject;
            unit.IsUsePreviouslySolvedProject = u.IsUsePreviouslySolvedProject;
            unit.IsSolveRoutines = u.IsSolveRoutines;
            unit.IsFBX = u.ExportFBX;
            unit.IsIFC = u.ExportIFC;
            unit.IsConnect = u.ExportXray;
            unit.IsDWF = u.IsDWF;
            unit.IsDWFx = u.IsDWFx;
            unit.IsPDF = u.IsPDF;
            unit.IsUploadToCloud = u.IsUploadToCloud;
            unit.JobLocation = u.JobLocation;
            unit.JobName = u.JobName;
            unit.OutputLocation = u.OutputLocation;
            unit.OutputName = u.OutputName;
            unit.IsOutPutLocationCustom = u.IsOutPutLocationCustom;
            unit.IsOutPutNameCustom = u.IsOutPutNameCustom;
            unit.IsUseGeneralSettingsForPublishSection = u.IsUseGeneralSettingsForPublishSection;
            unit.IsUseGeneralSettingsForJobSection = u.IsUseGeneralSettingsForJobSection;
            unit.ClientName = u.ClientName;
            unit.ProjectAddress = u.ProjectAddress;
            unit.Subdivision = u.Subdivision;
            unit.LotNumber = u.LotNumber;
            unit.FrontBackUnitOffset = u.FrontBackUnitOffset;
            unit.VerticalUnitOffset = u.VerticalUnitOffset;
            unit.SelOptsControl = BuildSelOptsControl(u);
            units.Add(unit);
        }
        return units;
    }

    /// <summary>
    /// Builds an ucSelectOptions carrying the unit's selected options and option groups.
    /// </summary>
    private GarbeRen.Common.Views.ucSelectOptions BuildSelOptsControl(MultifamilyUnitDto u)
    {
        Logger.LogDebug($"{nameof(IdlingMultifamilySolveJobStrategy)}.{nameof(BuildSelOptsControl)}");

        var selOptsControl = new GarbeRen.Common.Views.ucSelectOptions();
        selOptsControl.OptGroups = new System.Collections.ObjectModel.ObservableCollection<GarbeRen.Common.Models.OptGroup>();
        selOptsControl.OptPackageGroups = new System.Collections.ObjectModel.ObservableCollection<GarbeRen.Common.Models.OptPackageGroup>();
        if (u.SelectedOptSels != null)
        {
            foreach (var sel in u.SelectedOptSels)
            {
                if (string.IsNullOrEmpty(sel.Code))
                    continue;
                // Each selected option becomes its own group with an empty code and single
                // selection, holding just that option, already selected and enabled. Options with
                // an empty code are skipped.
                var optGroup = new GarbeRen.Common.Models.OptGroup(false);
                optGroup.Code = "";
                optGroup.MultiSel = false;
                var optSel = new GarbeRen.Common.Models.OptSel(sel.Code, sel.Name, false);
                optSel.IsSelected = true;
                optSel.IsEnabled = true;
                optGroup.OptSels.Add(optSel);
                selOptsControl.OptGroups.Add(optGroup);
            }
        }
        if (u.SelectedOptGroups != null)
        {
            foreach (var groupCode in u.SelectedOptGroups)
            {
                if (string.IsNullOrEmpty(groupCode))
                    continue;
                var optGroup = new GarbeRen.Common.Models.OptGroup(false);
                optGroup.Code = "";
                optGroup.MultiSel = false;
                // A selected group code is turned into an option whose code and name are both that
                // group code, so it lands in OptGroups next to the plain options. OptPackageGroups
                // is left empty.
                var optSel = new GarbeRen.Common.Models.OptSel(groupCode, groupCode, false);
                optSel.IsSelected = true;
                optSel.IsEnabled = true;
                optGroup.OptSels.Add(optSel);
                selOptsControl.OptGroups.Add(optGroup);
            }
        }
        return selOptsControl;
    }

    /// <summary>
    /// Builds an HTML body and mails it to the dto's notify address. The job folder link appears
    /// only when JobLocation is set. Spaces become %20 because the href value is written without
    /// quotes, and a space would end it.
    /// </summary>
    private void SendCompletionEmail(GarbeRen.Common.Models.DispatchNote dn, DispatchNoteDto dto, List<string> assembledOutputFiles, List<string> assembledConnectOutputFiles)
    {
        Logger.LogDebug($"{nameof(IdlingMultifamilySolveJobStrategy)}.{nameof(SendCompletionEmail)}");

        try
        {
            var mailBody = new System.Text.StringBuilder();
            mailBody.AppendLine($"<b>{dn.JobType} Job Complete: </b>{dto.JobName}<br /><br />");
            if (!string.IsNullOrEmpty(dto.JobLocation))
            {
                var jobPath = System.IO.Path.Combine(dto.JobLocation, dto.JobName);
                mailBody.AppendLine($"<b>Job Folder: </b><br /><a href={jobPath.Replace(" ", "%20")}>{jobPath}</a><br /><br />");
            }
            // Duplicates are removed within each list only. A path that appears in both the
            // assembled and Connect lists is listed and attached twice.
            var outputFiles = new List<string>();
            outputFiles.AddRange(ExistingFiles(assembledOutputFiles));
            outputFiles.AddRange(ExistingFiles(assembledConnectOutputFiles));
            AppendOutputFilesSection(mailBody, outputFiles);
            // Mail errors are caught and logged, so Execute still goes on to complete the job.
            SendJobEmail(dto, $"{dn.JobType} Complete: {dto.JobName}", mailBody.ToString(), outputFiles);
        }
        catch (Exception ex)
        {
            Logger.LogWarning(ex);
        }
    }

    private void AppendOutputFilesSection(System.Text.StringBuilder mailBody, List<string> outputFiles)
    {
        Logger.LogDebug($"{nameof(IdlingMultifamilySolveJobStrategy)}.{nameof(AppendOutputFilesSection)}");

        // With no existing files, the body gets no output section at all.
        if (outputFiles.Count == 0)
            return;
        mailBody.AppendLine("<b>Output Files:</b><br />");
        foreach (var f in outputFiles)
            mailBody.AppendLine($"<a href={f.Replace(" ", "%20")}>{f}</a><br />");
        mailBody.AppendLine("<br />");
    }

    /// <summary>
    /// Returns an empty list for null input. It keeps the first-seen order and skips empty paths,
    /// repeats compared case-insensitively ("C:\A.pdf" and "c:\a.pdf" count once), and files that
    /// are missing or whose existence check throws.
    /// </summary>
    private List<string> ExistingFiles(List<string> outputFiles)
    {
        Logger.LogDebug($"{nameof(IdlingMultifamilySolveJobStrategy)}.{nameof(ExistingFiles)}");

        var existing = new List<string>();
        if (outputFiles == null)
            return existing;
        var seen = new HashSet<string>(StringComparer.OrdinalIgnoreCase);
        foreach (var filePath in outputFiles)
        {
            if (string.IsNullOrEmpty(filePath))
                continue;
            if (!seen.Add(filePath))
            {
                // Path already listed; emit only once.
                continue;
            }
            try
            {
                if (!System.IO.File.Exists(filePath))
                {
                    continue;
                }
            }
            catch (Exception ex)
            {
                Logger.LogWarning(ex);
                continue;
            }
            existing.Add(filePath);
        }
        return existing;
    }

    /// <summary>
    /// Takes its job name and recipient from the DispatchNote rather than the dto, since the dto
    /// may never have loaded. Only the exception message goes into the body.
    /// </summary>
    private void SendFailureEmail(GarbeRen.Common.Models.DispatchNote dn, Exception ex)
    {
        Logger.LogDebug($"{nameof(IdlingMultifamilySolveJobStrategy)}.{nameof(SendFailureEmail)}");

        try
        {
            var mailBody = new System.Text.StringBuilder();
            mailBody.AppendLine($"<b>{dn.JobType} Job Failed: </b>{dn.JobName}<br /><br />");
            mailBody.AppendLine($"<b>Error: </b>{ex.Message}<br /><br />");
            Common.Tools.SendMail(SettingTools.GetAppSetting("EmailAddress"), dn.NotifyEmailAddress, $"{dn.JobType} Failed: {dn.JobName}", mailBody.ToString(), null, SettingTools.GetAppSetting("EmailServerName"), SettingTools.GetAppSetting("EmailPort"), SettingTools.GetAppSetting("EmailPassword"), GetUseSSL());
        }
        catch (Exception emailEx)
        {
            Logger.LogWarning(emailEx);
        }
    }

    private void SendJobEmail(DispatchNoteDto dto, string subject, string body, List<string>? attachments = null)
    {
        Logger.LogDebug($"{nameof(IdlingMultifamilySolveJobStrategy)}.{nameof(SendJobEmail)}");

        Common.Tools.SendMail(
            SettingTools.GetAppSetting("EmailAddress"),
            dto.NotifyEmailAddress,
            subject,
            body,
            attachments,
            SettingTools.GetAppSetting("EmailServerName"),
            SettingTools.GetAppSetting("EmailPort"),
            SettingTools.GetAppSetting("EmailPassword"),
            GetUseSSL());
    }

    /// <summary>
    /// A missing or empty EmailUseSSL setting gives false. Otherwise the VB conversion accepts
    /// "True"/"False" or a number, so "1" gives true. An unparseable value is logged and also gives
    /// false.
    /// </summary>
    private bool GetUseSSL()
    {
        Logger.LogDebug($"{nameof(IdlingMultifamilySolveJobStrategy)}.{nameof(GetUseSSL)}");

        bool useSsl = false;
        try
        {
            var emailUseSSLStr = SettingTools.GetAppSetting("EmailUseSSL");
            if (!string.IsNullOrEmpty(emailUseSSLStr))
                useSsl = Microsoft.VisualBasic.CompilerServices.Conversions.ToBoolean(emailUseSSLStr);
        }
        catch (Exception ex)
        {
            Logger.LogWarning(ex);
        }
        return useSsl;
    }

    public async Task Execute(UIApplication app, GarbeRen.Common.Models.DispatchNote dn, System.IO.DirectoryInfo diDispatch)
    {
        Logger.LogDebug($"{nameof(IdlingMultifamilySolveJobStrategy)}.{nameof(Execute)}");

        try
        {
            var dao = DispatchNoteDaoFactory.Create(dn.DispatchNoteFile.FullName);
            var dto = dao.GetDispatchNote(true);
            // A null dto or an empty unit list throws. The outer catch turns that into a failed
            // job.
            if (dto?.MultifamilyUnits == null || dto.MultifamilyUnits.Count == 0)
                throw new InvalidOperationException("Multifamily dispatch note has no units to solve.");

            // Runs before the models are built and the handler starts, so the solve sees the
            // updated unit flag.
            UpdateMetricUnitSetting(dto.AssemblyTemplate, app);

            var generalInfo = BuildGeneralInfo(dto);
            var unitInfos = BuildUnits(dto);

            var handler = new SolveHandler();
            var progress = new Revit.ViewModels.SolveMultiFamilyProgressViewModel(unitInfos.Count);

            try
            {
                handler.Units = unitInfos;
                handler.GeneralInfo = generalInfo;
                handler.SolveMultiFamilyProgress = progress;
                handler.request = SolveRequest.SolveMultiFamily;

                // The progress view model's WakeUpRequested event completes this source.
                // TrySetResult makes any wake-ups after the first harmless.
                var completion = new TaskCompletionSource<bool>();
                EventHandler wakeUp = (sender, e) => completion.TrySetResult(true);
                progress.WakeUpRequested += wakeUp;
                handler.Execute(app);
                // Whichever finishes first wins. If the delay wins, the TimeoutException goes to
                // the outer catch and the job is failed.
                var awaited = await Task.WhenAny(completion.Task, Task.Delay(CompletionTimeout));
                if (awaited != completion.Task)
                    throw new TimeoutException($"Multifamily solve for job '{dn.JobId}' did not complete within {CompletionTimeout.TotalHours} hours.");
            }
            finally
            {
                // Disposes the progress's external event on success, on timeout and on handler
                // errors alike.
                progress.m_ExEvent.Dispose();
            }

            // The completion email goes out before CompleteJob updates the dispatch folder.
            SendCompletionEmail(dn, dto, handler.AssembledOutputFiles, handler.AssembledConnectOutputFiles);
            DispatchTools.CompleteJob(dn, diDispatch);
        }
        catch (Exception ex)
        {
            // Records the failure on the job first, then mails the message. SendFailureEmail
            // swallows its own errors, so this catch cannot throw from mail.
            DispatchTools.FailJob(dn, diDispatch, ex.Message);
            SendFailureEmail(dn, ex);
        }
    }
}
