/*
 * Runs a multifamily dispatch job while Revit is idle. It reads the dispatch note, rebuilds the
 * general and per-unit view models that SolveHandler expects, and issues a SolveMultiFamily
 * request. It then awaits either the progress view model's WakeUpRequested event or a three-hour
 * timeout. On success it emails a completion notice listing the output files that exist on disk
 * and marks the job complete. Any failure marks the job failed with the exception message and
 * emails that message. The mail helpers read sender, server, port, password and SSL settings from
 * app settings, and the two notice senders log their own exceptions rather than letting them reach
 * the job outcome.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Text;
using System.Threading.Tasks;
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;
using GarbeRen.Revit.Commands;
using GarbeRen.Revit.ViewModels;
using Microsoft.VisualBasic.CompilerServices;
using GarbeRen.Common;
using GarbeRen.Common.Models;
using GarbeRen.Common.ViewModels;
using GarbeRen.Common.Views;
using GarbeRen.DataIsolation.DAOs;
using GarbeRen.DataIsolation.DTOs;
using GarbeRen.Logging;
using GarbeRen.Revit.Helpers;

namespace GarbeRen.Revit
{
    /// <summary>
    /// Solves multifamily dispatch jobs during idle time by driving SolveHandler directly.
    /// </summary>
    public class IdlingMultifamilySolveJobStrategy : IIdlingSolveJobStrategy
    {
        private readonly UIApplication uiapp;
        private readonly Document doc;
        /// <summary>
        /// Upper bound on the wait for the solve. Going past it throws a TimeoutException, which
        /// the catch in Execute turns into a failed job.
        /// </summary>
        private static readonly TimeSpan CompletionTimeout = TimeSpan.FromHours(3.0);

        public IdlingMultifamilySolveJobStrategy(UIApplication uiapp, Document doc)
        {
            this.uiapp = uiapp;
            this.doc = doc;
        }

        /// <summary>
        /// Every exception thrown while reading the note, solving, emailing or completing lands in
        /// the single catch. That catch fails the job, sends the failure email and does not
        /// rethrow, so the returned task normally completes without a fault.
        /// </summary>
        public async Task Execute(UIApplication app, DispatchNote dn, DirectoryInfo diDispatch)
        {
            Logger.LogDebug(string.Format("{0}.{1}", nameof(IdlingMultifamilySolveJobStrategy), nameof(Execute)), null);

            {
                try
                {
                    DispatchNoteDao dao = DispatchNoteDaoFactory.Create(dn.DispatchNoteFile.FullName, null);
                    DispatchNoteDto dto = dao.GetDispatchNote(true);

                    // A null note, a null unit list or an empty unit list is reported as an
                    // exception, so it becomes a failed job carrying this message rather than a
                    // solve over zero units.
                    if (dto is null || dto.MultifamilyUnits is null || dto.MultifamilyUnits.Count == 0)
                        throw new InvalidOperationException("Multifamily dispatch note has no units to solve.");

                    // Update metric-mode setting based on the assembly template
                    UpdateMetricUnitSetting(dto.AssemblyTemplate, app);

                    // Build BaseViewModels from the DTO
                    GeneralTabViewModel gvm = BuildGeneralInfo(dto);
                    // The list keeps the note's unit order, and its count sizes the progress view
                    // model below.
                    System.Collections.Generic.List<UnitTabViewModel> unitTabs = BuildUnits(dto);

                    // Drive SolveHandler directly
                    SolveHandler Handler = new SolveHandler();
                    SolveMultiFamilyProgressViewModel progress = new SolveMultiFamilyProgressViewModel(unitTabs.Count);
                    try
                    {
                        Handler.Units = unitTabs;
                        Handler.GeneralInfo = gvm;
                        Handler.SolveMultiFamilyProgress = progress;
                        Handler.request = SolveRequest.SolveMultiFamily;

                        // The completion source bridges the handler's event-driven progress to an
                        // awaitable task. TrySetResult makes any second WakeUpRequested harmless,
                        // because a completed source ignores further results.
                        TaskCompletionSource<bool> completionSignal = new TaskCompletionSource<bool>();
                        // The subscription is made before Handler.Execute, so a wake-up raised
                        // during or right after Execute is not missed.
                        progress.WakeUpRequested += (sender, e) => completionSignal.TrySetResult(true);

                        Handler.Execute(app);

                        // WhenAny finishes with whichever task ends first. A reference check
                        // against the signal task tells completion apart from the delay expiring.
                        Task completed = await Task.WhenAny(completionSignal.Task, Task.Delay(CompletionTimeout));
                        if (!ReferenceEquals(completed, completionSignal.Task))
                            throw new TimeoutException(string.Format("Multifamily solve for job '{0}' did not complete within {1} hours.", dn.JobId, CompletionTimeout.TotalHours));
                    }
                    finally
                    {
                        // m_ExEvent is disposed whether the solve completed, timed out or threw.
                        progress.m_ExEvent.Dispose();
                    }

                    // The output lists are read from the handler only after the wait, once the
                    // solve has signalled completion.
                    SendCompletionEmail(dn, dto, Handler.AssembledOutputFiles, Handler.AssembledConnectOutputFiles);
                    // The job is marked complete after the completion email is attempted. A mail
                    // failure is logged inside SendCompletionEmail and does not block completion.
                    DispatchTools.CompleteJob(dn, diDispatch);
                }
                catch (Exception ex)
                {
                    Exception ex2 = ex;
                    // The exception message is what the dispatch record stores as the failure
                    // reason.
                    DispatchTools.FailJob(dn, diDispatch, ex2.Message);
                    SendFailureEmail(dn, ex2);
                    ProjectData.ClearProjectError();
                }
            }
        }

        /// <summary>
        /// Sets the process-wide MultifamilySolveSettings.Instance metric flag from the assembly
        /// template. An empty path or a missing file returns early and leaves the current flag as
        /// it is. If the check throws, the exception is logged and the flag is also left unchanged.
        /// </summary>
        private void UpdateMetricUnitSetting(string assemblyTemplatePath, UIApplication app)
        {
            Logger.LogDebug(string.Format("{0}.{1}", nameof(IdlingMultifamilySolveJobStrategy), nameof(UpdateMetricUnitSetting)), null);
            if (string.IsNullOrEmpty(assemblyTemplatePath) || !File.Exists(assemblyTemplatePath))
                return;

            try
            {
                // BuildCheckIsMetricDelegate returns a function of the template path, and its
                // result becomes the flag.
                MultifamilySolveSettings.Instance.IsMetricUnitForMultifamilySolve = GarbeRen.Revit.Commands.MultifamilyCommandHelpers.BuildCheckIsMetricDelegate(app).Invoke(assemblyTemplatePath);
            }
            catch (Exception ex)
            {
                Logger.LogWarning(ex);
                ProjectData.ClearProjectError();
            }
        }

        /// <summary>
        /// Copies general settings from the DTO field by field. Several names differ between the
        /// two sides: NotifyEmailAddress becomes EmailRecipient, ExportFBX becomes IsFBX, ExportIFC
        /// becomes IsIFC, ExportXray becomes IsConnect and ExecuteRoutines becomes IsSolveRoutines.
        /// </summary>
        private GeneralTabViewModel BuildGeneralInfo(DispatchNoteDto dto)
        {
            Logger.LogDebug(string.Format("{0}.{1}", nameof(IdlingMultifamilySolveJobStrategy), nameof(BuildGeneralInfo)), null);
            GeneralTabViewModel gvm = new GeneralTabViewModel();

            gvm.AssemblyTemplate = dto.AssemblyTemplate;
            gvm.IsAutoAssemble = dto.IsAutoAssemble;
            gvm.JobLocation = dto.JobLocation;
            gvm.JobName = dto.JobName;
            gvm.OutputLocation = dto.OutputLocation;
            gvm.OutputName = dto.OutputName;
            gvm.IsOutPutLocationCustom = dto.IsOutPutLocationCustom;
            gvm.IsOutPutNameCustom = dto.IsOutPutNameCustom;
            gvm.ClientName = dto.ClientName;
            gvm.ProjectAddress = dto.ProjectAddress;
            gvm.Subdivision = dto.Subdivision;
            gvm.LotNumber = dto.LotNumber;
            gvm.IsDWF = dto.IsDWF;
            gvm.IsDWFx = dto.IsDWFx;
            gvm.IsPDF = dto.IsPDF;
            gvm.EmailRecipient = dto.NotifyEmailAddress;
            gvm.IsSolveOnLspRemote = dto.IsSolveOnLspRemote;
            gvm.IsJobPriorityHigh = dto.IsJobPriorityHigh;
            gvm.IsFBX = dto.ExportFBX;
            gvm.IsIFC = dto.ExportIFC;
            gvm.IsConnect = dto.ExportXray;
            gvm.IsSolveRoutines = dto.ExecuteRoutines;

            return gvm;
        }

        /// <summary>
        /// Creates one UnitTabViewModel for each MultifamilyUnitDto, in list order, keyed by its
        /// unit number. The same renamings apply as in BuildGeneralInfo, for example ExportXray
        /// becomes IsConnect.
        /// </summary>
        private List<UnitTabViewModel> BuildUnits(DispatchNoteDto dto)
        {
            Logger.LogDebug(string.Format("{0}.{1}", nameof(IdlingMultifamilySolveJobStrategy), nameof(BuildUnits)), null);
            List<UnitTabViewModel> units = new List<UnitTabViewModel>();

            foreach (GarbeRen.DataIsolation.DTOs.MultifamilyUnitDto u in dto.MultifamilyUnits)
            {
                UnitTabViewModel uvm = new UnitTabViewModel(u.UnitNumber);
                uvm.UnitTitle = u.UnitTitle;
                uvm.SourceFile = u.SourceFile;
                uvm.ProjectFile = u.ProjectFile;
                uvm.IsMirrorProject = u.IsMirrorProject;
                uvm.IsUsePreviouslySolvedProject = u.IsUsePreviouslySolvedProject;
                uvm.IsSolveRoutines = u.IsSolveRoutines;
                uvm.IsFBX = u.ExportFBX;
                uvm.IsIFC = u.ExportIFC;
                uvm.IsConnect = u.ExportXray;
                uvm.IsDWF = u.IsDWF;
                uvm.IsDWFx = u.IsDWFx;
                uvm.IsPDF = u.IsPDF;
                uvm.IsUploadToCloud = u.IsUploadToCloud;
                uvm.JobLocation = u.JobLocation;
                uvm.JobName = u.JobName;
                uvm.OutputLocation = u.OutputLocation;
                uvm.OutputName = u.OutputName;
                uvm.IsOutPutLocationCustom = u.IsOutPutLocationCustom;
                uvm.IsOutPutNameCustom = u.IsOutPutNameCustom;
                uvm.IsUseGeneralSettingsForPublishSection = u.IsUseGeneralSettingsForPublishSection;
                uvm.IsUseGeneralSettingsForJobSection = u.IsUseGeneralSettingsForJobSection;
                uvm.ClientName = u.ClientName;
                uvm.ProjectAddress = u.ProjectAddress;
                uvm.Subdivision = u.Subdivision;
                uvm.LotNumber = u.LotNumber;
                uvm.FrontBackUnitOffset = u.FrontBackUnitOffset;
                uvm.VerticalUnitOffset = u.VerticalUnitOffset;
                // Each unit gets its own option control built from that unit's selections.
                uvm.SelOptsControl = BuildSelOptsControl(u);

                units.Add(uvm);
            }

            return units;
        }

        /// <summary>
        /// Rebuilds the option selections as an option control. Each non-empty selected option
        /// code, and then each non-empty selected group name, becomes its own single-select
        /// OptGroup holding one selected, enabled OptSel. For example, two codes and one group name
        /// yield three OptGroups. OptPackageGroups is created but stays empty, and null DTO lists
        /// simply add nothing.
        /// </summary>
        private ucSelectOptions BuildSelOptsControl(MultifamilyUnitDto u)
        {
            Logger.LogDebug(string.Format("{0}.{1}", nameof(IdlingMultifamilySolveJobStrategy), nameof(BuildSelOptsControl)), null);
            ucSelectOptions ctrl = new ucSelectOptions();
            ctrl.OptGroups = new System.Collections.ObjectModel.ObservableCollection<OptGroup>();
            ctrl.OptPackageGroups = new System.Collections.ObjectModel.ObservableCollection<OptPackageGroup>();

            // Carry forward each selected option as its own group
            if (u.SelectedOptSels is not null)
            {
                foreach (GarbeRen.DataIsolation.DTOs.MultifamilyOptSelDto sel in u.SelectedOptSels)
                {
                    // Entries without a code are skipped, while an empty Name is still accepted.
                    if (string.IsNullOrEmpty(sel.Code))
                        continue;

                    OptGroup og = new OptGroup(false);
                    og.Code = "";
                    og.MultiSel = false;
                    OptSel os = new OptSel(sel.Code, sel.Name, false);
                    os.IsSelected = true;
                    os.IsEnabled = true;
                    og.OptSels.Add(os);
                    ctrl.OptGroups.Add(og);
                }
            }

            // SelectedOptGroups is a list of names; carry forward as named groups
            if (u.SelectedOptGroups is not null)
            {
                foreach (string groupName in u.SelectedOptGroups)
                {
                    if (string.IsNullOrEmpty(groupName))
                        continue;

                    OptGroup og = new OptGroup(false);
                    og.Code = "";
                    og.MultiSel = false;
                    // A group name serves as both the code and the display name of its OptSel.
                    OptSel os = new OptSel(groupName, groupName, false);
                    os.IsSelected = true;
                    os.IsEnabled = true;
                    og.OptSels.Add(os);
                    ctrl.OptGroups.Add(og);
                }
            }

            return ctrl;
        }

        // mail

        private void SendCompletionEmail(DispatchNote dn, DispatchNoteDto dto, System.Collections.Generic.List<string> assembledOutputFiles, System.Collections.Generic.List<string> assembledConnectOutputFiles)
        {
            // Builds an HTML body with the job title, an optional job-folder link and the list of
            // existing output files. The same files go out as attachments.
            Logger.LogDebug(string.Format("{0}.{1}", nameof(IdlingMultifamilySolveJobStrategy), nameof(SendCompletionEmail)), null);
            try
            {
                StringBuilder mailBody = new StringBuilder();
                mailBody.AppendLine("<b>" + dn.JobType.ToString() + " Job Complete: </b>" + dto.JobName + "<br /><br />");

                if (!string.IsNullOrEmpty(dto.JobLocation))
                {
                    // With JobLocation "C:\Jobs" and JobName "Lot 12", the folder is "C:\Jobs\Lot
                    // 12". Its href becomes "C:\Jobs\Lot%2012", while the link text keeps the
                    // space.
                    string jobFolder = Path.Combine(dto.JobLocation, dto.JobName);
                    mailBody.AppendLine("<b>Job Folder: </b><br /><a href=" + jobFolder.Replace(" ", "%20") + ">" + jobFolder + "</a><br /><br />");
                }

                System.Collections.Generic.List<string> allOutputFiles = new System.Collections.Generic.List<string>();
                // Each list is filtered in a separate call, so duplicates are removed only within
                // a list. A path present in both lists is listed and attached twice.
                allOutputFiles.AddRange(ExistingFiles(assembledOutputFiles));
                allOutputFiles.AddRange(ExistingFiles(assembledConnectOutputFiles));

                // When no output files exist, the section is left out entirely.
                AppendOutputFilesSection(mailBody, allOutputFiles);

                SendJobEmail(dto, dn.JobType.ToString() + " Complete: " + dto.JobName, mailBody.ToString(), allOutputFiles);
            }
            catch (Exception ex)
            {
                Logger.LogWarning(ex);
                ProjectData.ClearProjectError();
            }
        }

        /// <summary>
        /// Appends one link per file, encoding only spaces in the href. It writes nothing for an
        /// empty list.
        /// </summary>
        private void AppendOutputFilesSection(StringBuilder mailBody, System.Collections.Generic.List<string> outputFiles)
        {
            Logger.LogDebug(string.Format("{0}.{1}", nameof(IdlingMultifamilySolveJobStrategy), nameof(AppendOutputFilesSection)), null);
            if (outputFiles.Count == 0)
                return;

            mailBody.AppendLine("<b>Output Files:</b><br />");
            foreach (string attachment in outputFiles)
            {
                mailBody.AppendLine("<a href=" + attachment.Replace(" ", "%20") + ">" + attachment + "</a><br />");
            }
            mailBody.AppendLine("<br />");
        }

        /// <summary>
        /// Returns a new list of the paths that exist on disk, in input order. A null input yields
        /// an empty list. Empty entries, case-insensitive repeats and missing files are dropped,
        /// and so are paths whose existence check throws, after that exception is logged. For
        /// example, ["a.pdf", "A.PDF", ""] with a.pdf present gives ["a.pdf"].
        /// </summary>
        private System.Collections.Generic.List<string> ExistingFiles(System.Collections.Generic.List<string> outputFiles)
        {
            Logger.LogDebug(string.Format("{0}.{1}", nameof(IdlingMultifamilySolveJobStrategy), nameof(ExistingFiles)), null);
            System.Collections.Generic.List<string> existing = new System.Collections.Generic.List<string>();
            System.Collections.Generic.HashSet<string> seen = new System.Collections.Generic.HashSet<string>(StringComparer.OrdinalIgnoreCase);

            if (outputFiles is null)
                return existing;

            foreach (string filePath in outputFiles)
            {
                if (string.IsNullOrEmpty(filePath))
                    continue;

                // Dedup by path
                if (!seen.Add(filePath))
                    continue;

                try
                {
                    if (!File.Exists(filePath))
                        continue;
                }
                catch (Exception ex)
                {
                    Logger.LogWarning(ex);
                    ProjectData.ClearProjectError();
                    continue;
                }

                existing.Add(filePath);
            }

            return existing;
        }

        /// <summary>
        /// Uses the DispatchNote rather than the DTO for the job name and recipient, because a
        /// failure can occur before the DTO was read or when it is null. No attachments are sent.
        /// </summary>
        private void SendFailureEmail(DispatchNote dn, Exception ex)
        {
            Logger.LogDebug(string.Format("{0}.{1}", nameof(IdlingMultifamilySolveJobStrategy), nameof(SendFailureEmail)), null);
            try
            {
                StringBuilder mailBody = new StringBuilder();
                mailBody.AppendLine("<b>" + dn.JobType.ToString() + " Job Failed: </b>" + dn.JobName + "<br /><br />");
                mailBody.AppendLine("<b>Error: </b>" + ex.Message + "<br /><br />");

                Tools.SendMail(SettingTools.GetAppSetting("EmailAddress"), dn.NotifyEmailAddress,
                    dn.JobType.ToString() + " Failed: " + dn.JobName, mailBody.ToString(), null,
                    SettingTools.GetAppSetting("EmailServerName"), SettingTools.GetAppSetting("EmailPort"),
                    SettingTools.GetAppSetting("EmailPassword"), GetUseSSL());
            }
            catch (Exception ex2)
            {
                Logger.LogWarning(ex2);
                ProjectData.ClearProjectError();
            }
        }

        /// <summary>
        /// Sends mail to the DTO's NotifyEmailAddress with no exception handling of its own. Its
        /// caller's catch handles any failure.
        /// </summary>
        private void SendJobEmail(DispatchNoteDto dto, string subject, string body, System.Collections.Generic.List<string> attachments = null)
        {
            Logger.LogDebug(string.Format("{0}.{1}", nameof(IdlingMultifamilySolveJobStrategy), nameof(SendJobEmail)), null);
            Tools.SendMail(SettingTools.GetAppSetting("EmailAddress"), dto.NotifyEmailAddress,
                subject, body, attachments,
                SettingTools.GetAppSetting("EmailServerName"), SettingTools.GetAppSetting("EmailPort"),
                SettingTools.GetAppSetting("EmailPassword"), GetUseSSL());
        }

        /// <summary>
        /// Reads EmailUseSSL and defaults to false. A missing or empty setting gives false. Text
        /// that Conversions.ToBoolean accepts, such as "True", is converted. Text it rejects
        /// throws, is logged and leaves the result false.
        /// </summary>
        private bool GetUseSSL()
        {
            Logger.LogDebug(string.Format("{0}.{1}", nameof(IdlingMultifamilySolveJobStrategy), nameof(GetUseSSL)), null);
            bool useSSL = false;
            try
            {
                string sslSetting = SettingTools.GetAppSetting("EmailUseSSL");
                if (!string.IsNullOrEmpty(sslSetting))
                    useSSL = Conversions.ToBoolean(sslSetting);
            }
            catch (Exception ex)
            {
                Logger.LogWarning(ex);
                ProjectData.ClearProjectError();
            }

            return useSSL;
        }
    }
}
