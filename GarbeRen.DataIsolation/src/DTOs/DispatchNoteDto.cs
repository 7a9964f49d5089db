/*
 * Mutable record of one dispatched job. It holds the job's identity and type, the files and
 * folders it uses, which exports and steps to run, output naming, client and lot details, and the
 * failures and solve items gathered for it. It holds data only: nothing here reads or writes the
 * listed files, and the FileInfo and DirectoryInfo members are path handles that may point at
 * files not yet created. Some members cover the same theme, such as IsPDF and ExportPDF or
 * JobPriority and IsJobPriorityHigh, but nothing here keeps them in step.
 */
using GarbeRen.DataIsolation.Models;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.IO;

namespace GarbeRen.DataIsolation.DTOs;

public class DispatchNoteDto
{
    public string JobId { get; set; }

    public string JobName { get; set; }
    public string JobNumber { get; set; }

    public Enums.JobType JobType { get; set; }
    public Enums.JobPriority JobPriority { get; set; }
    public Enums.JobSource Source { get; set; }

    public bool IsRevitJob { get; set; }
    public FileInfo DispatchNoteFile { get; set; }
    public DirectoryInfo JobDirectory { get; set; }
    public FileInfo JobFile { get; set; }
    public FileInfo JobOptionsFile { get; set; }
    public FileInfo JobDetailsFile { get; set; }

    public bool ExportFBX { get; set; }
    public bool ExportIFC { get; set; }
    public bool ExportXray { get; set; }
    public bool CloudModel { get; set; }
    public bool MirrorPlan { get; set; }
    public bool CollectDetails { get; set; }
    public string NotifyEmailAddress { get; set; }
    public string PullLocation { get; set; }
    public int NumFailed { get; set; }

    public string CreatedBy { get; set; }
    public string DateCreated { get; set; }
    public FileInfo GarbeRenFile { get; set; }

    /// <summary>
    /// Both observable collections start empty, so code can bind or add to them at once. The three
    /// lists below have no initializer and stay null until assigned.
    /// </summary>
    public ObservableCollection<FailureMessageDto> FailureMessages { get; set; } = [];
    public ObservableCollection<SolveItemDto> SolveItems { get; set; } = [];
    public bool ExecuteRoutines { get; set; }
    public bool ExportPDF { get; set; }
    public List<RevitProjectFileDto> ProjectFiles { get; set; }
    public List<ExportViewDto> ExportViews { get; set; }
    public List<MultifamilyUnitDto> MultifamilyUnits { get; set; }
    public string AssemblyTemplate { get; set; }
    public bool IsAutoAssemble { get; set; }
    public string JobLocation { get; set; }
    public string OutputLocation { get; set; }
    public string OutputName { get; set; }
    public bool IsOutPutLocationCustom { get; set; }
    public bool IsOutPutNameCustom { get; set; }
    public string ClientName { get; set; }
    public string ProjectAddress { get; set; }
    public string Subdivision { get; set; }
    public string LotNumber { get; set; }
    public bool IsDWF { get; set; }
    public bool IsDWFx { get; set; }
    public bool IsPDF { get; set; }
    public bool IsSolveOnLspRemote { get; set; }
    public bool IsJobPriorityHigh { get; set; }
}
