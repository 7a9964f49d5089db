/*
 * Settings for one unit of a multifamily job. It holds the unit's source and project files, mirror
 * and reuse flags, export and publish switches, job and output naming, address details, and the
 * option groups, package groups and selections chosen for it. Many fields repeat those of
 * DispatchNoteDto. The two IsUseGeneralSettings flags are stored here, but nothing in this class
 * applies them.
 */
using GarbeRen.DataIsolation.Models;
using System.Collections.Generic;

namespace GarbeRen.DataIsolation.DTOs;

public class MultifamilyUnitDto
{
    public int UnitNumber { get; set; }
    public string UnitTitle { get; set; }
    public string SourceFile { get; set; }
    public string ProjectFile { get; set; }
    public bool IsMirrorProject { get; set; }
    public bool IsUsePreviouslySolvedProject { get; set; }
    public bool IsSolveRoutines { get; set; }
    public bool ExportFBX { get; set; }
    public bool ExportIFC { get; set; }
    public bool ExportXray { get; set; }
    public bool IsDWF { get; set; }
    public bool IsDWFx { get; set; }
    public bool IsPDF { get; set; }
    public bool IsUploadToCloud { get; set; }
    public string JobLocation { get; set; }
    public string JobName { get; set; }
    public string OutputLocation { get; set; }
    public string OutputName { get; set; }
    public bool IsOutPutLocationCustom { get; set; }
    public bool IsOutPutNameCustom { get; set; }
    public bool IsUseGeneralSettingsForPublishSection { get; set; }
    public bool IsUseGeneralSettingsForJobSection { get; set; }
    public string ClientName { get; set; }
    public string ProjectAddress { get; set; }
    public string Subdivision { get; set; }
    public string LotNumber { get; set; }
    /// <summary>
    /// All three selection lists start empty and are never null unless replaced.
    /// </summary>
    public List<string> SelectedOptGroups { get; set; } = [];
    public List<string> SelectedOptPackageGroups { get; set; } = [];
    public List<MultifamilyOptSelDto> SelectedOptSels { get; set; } = [];
    /// <summary>
    /// Offsets are kept as text, not numbers; any parsing is left to the caller.
    /// </summary>
    public string FrontBackUnitOffset { get; set; }
    public string VerticalUnitOffset { get; set; }
}
