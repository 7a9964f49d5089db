using System;
using System.Collections.Generic;
using System.Linq;
using Autodesk.Revit.DB;
using GarbeRen.Common.Models;
using GarbeRen.DataIsolation.DTOs;
using GarbeRen.DataIsolation.Interfaces;
using GarbeRen.Revit.Models;
using Newtonsoft.Json;
using GeneralTabViewModel = GarbeRen.Common.ViewModels.GeneralTabViewModel;
using UnitTabViewModel = GarbeRen.Common.ViewModels.UnitTabViewModel;

namespace GarbeRen.Revit;

/// <summary>
/// Multi-family (townhome strip) helpers: the solve data kept in the strip drawing, built from the
/// dialog's tabs and compared with them on an edit, and the width of a solved unit.
/// </summary>
public static class MultiFamilyTools
{
    /// <summary>Name of the annotation family whose instances mark a unit's exterior corners.</summary>
    private const string MarkerFamilyName = "MultiFam(GarbeRen)";

    /// <summary>
    /// The solve data stored (as JSON) on the strip drawing's Project Information, or null when the
    /// drawing holds none.
    /// </summary>
    public static MultiFamilySolveData GetMultiFamilySolveData(Document doc)
    {
        Logger.LogDebug($"{nameof(MultiFamilyTools)}.{nameof(GetMultiFamilySolveData)}");

        if (doc?.ProjectInformation is null) return null;
        IEntityDao entity = ElementDaoFactory.Create(doc.ProjectInformation).GetEntity(SchemaProvider.MultiFamilySolveDataSchema());
        if (!entity.IsValid()) return null;
        string json = entity.Get<string>("Value");
        return string.IsNullOrEmpty(json) ? null : JsonConvert.DeserializeObject<MultiFamilySolveData>(json);
    }

    /// <summary>
    /// True when the drawing holds solve data with at least one unit, the drawings Edit Multifamily
    /// can open.
    /// </summary>
    public static bool HasMultiFamilySolveData(Document doc)
    {
        var data = GetMultiFamilySolveData(doc);
        return data?.Units != null && data.Units.Count > 0;
    }

    /// <summary>
    /// Replaces the stored solve data, in a transaction of its own.
    /// </summary>
    public static void SaveMultiFamilySolveData(Document doc, MultiFamilySolveData data)
    {
        Logger.LogDebug($"{nameof(MultiFamilyTools)}.{nameof(SaveMultiFamilySolveData)}");

        SchemaDto schema = SchemaProvider.MultiFamilySolveDataSchema();
        using (var transaction = new Transaction(doc, "Save Multi-Family Solve Data"))
        {
            transaction.Start();
            IElementDao dao = ElementDaoFactory.Create(doc.ProjectInformation);
            if (dao.GetEntity(schema).IsValid()) dao.DeleteEntity(schema);
            IEntityDao entity = EntityDao.EntityDaoFactory.CreateFromSchema(schema);
            entity.Set<string>("Value", JsonConvert.SerializeObject(data));
            dao.SetEntity(entity);
            transaction.Commit();
        }
    }

    /// <summary>
    /// The solve data for the dialog's general tab and unit tabs; solvedUnitPaths gives each unit's
    /// solved model, in the order of the units.
    /// </summary>
    public static MultiFamilySolveData CreateSolveDataFromViewModels(GeneralTabViewModel general, List<UnitTabViewModel> units, List<string> solvedUnitPaths)
    {
        Logger.LogDebug($"{nameof(MultiFamilyTools)}.{nameof(CreateSolveDataFromViewModels)}");

        var data = new MultiFamilySolveData
        {
            AssemblyTemplate = general.AssemblyTemplate ?? "",
            IsAutoAssemble = general.IsAutoAssemble,
            GeneralJobLocation = general.JobLocation ?? "",
            GeneralJobName = general.JobName ?? "",
            GeneralOutputLocation = general.OutputLocation ?? "",
            GeneralOutputName = general.OutputName ?? "",
            GeneralIsOutPutLocationCustom = general.IsOutPutLocationCustom,
            GeneralIsOutPutNameCustom = general.IsOutPutNameCustom,
            GeneralEmailRecipient = general.EmailRecipient ?? "",
            GeneralIsDWF = general.IsDWF,
            GeneralIsDWFx = general.IsDWFx,
            GeneralIsPDF = general.IsPDF,
            GeneralIsSolveOnLspRemote = general.IsSolveOnLspRemote,
            GeneralIsJobPriorityHigh = general.IsJobPriorityHigh,
            GeneralClientName = general.ClientName ?? "",
            GeneralProjectAddress = general.ProjectAddress ?? "",
            GeneralSubdivision = general.Subdivision ?? "",
            GeneralLotNumber = general.LotNumber ?? "",
            GeneralIsFBX = general.IsFBX,
            GeneralIsIFC = general.IsIFC,
            GeneralIsConnect = general.IsConnect,
            GeneralIsMirrorProject = general.IsMirrorProject,
            GeneralIsSolveRoutines = general.IsSolveRoutines,
            GeneralIsUploadToCloud = general.IsUploadToCloud,
            SolveDate = DateTime.Now
        };

        for (int i = 0; i < units.Count; i++)
        {
            var unitData = ToUnitData(units[i]);
            unitData.SolvedUnitPath = solvedUnitPaths != null && i < solvedUnitPaths.Count ? solvedUnitPaths[i] ?? "" : "";
            data.Units.Add(unitData);
        }
        return data;
    }

    /// <summary>
    /// One entry per current unit, in the units' order. A unit is matched to the stored unit at the
    /// same position; one with no stored counterpart (or no stored data at all) is re-solved. A
    /// changed placement only moves the unit; any other change re-solves it.
    /// </summary>
    public static List<UnitChangeInfo> DetectChanges(MultiFamilySolveData original, List<UnitTabViewModel> units, GeneralTabViewModel general)
    {
        Logger.LogDebug($"{nameof(MultiFamilyTools)}.{nameof(DetectChanges)}");

        var current = CreateSolveDataFromViewModels(general, units, null);
        var changes = new List<UnitChangeInfo>();
        for (int i = 0; i < current.Units.Count; i++)
        {
            var change = new UnitChangeInfo { UnitIndex = i };
            var now = current.Units[i];
            var before = original?.Units != null && i < original.Units.Count ? original.Units[i] : null;
            if (before == null)
            {
                change.NeedsResolve = true;
                change.NeedsRepositioning = true;
                changes.Add(change);
                continue;
            }

            change.ProjectFileChanged = !Same(now.ProjectFile, before.ProjectFile) || !Same(now.SourceFile, before.SourceFile) || !Same(now.UnitTitle, before.UnitTitle);
            change.OffsetChanged = !Same(now.VerticalUnitOffset, before.VerticalUnitOffset) || !Same(now.FrontBackUnitOffset, before.FrontBackUnitOffset);
            change.OptionSelectionsChanged = !SameSet(now.SelectedOptionCodes, before.SelectedOptionCodes) || !SameSet(now.SelectedPackageCodes, before.SelectedPackageCodes);
            change.MirrorProjectChanged = now.IsMirrorProject != before.IsMirrorProject;
            change.UsePreviouslySolvedProjectChanged = now.IsUsePreviouslySolvedProject != before.IsUsePreviouslySolvedProject;
            change.PublishSettingsChanged = PublishSettings(now, current) != PublishSettings(before, original) || now.IsSolveRoutines != before.IsSolveRoutines;
            change.JobDetailsChanged = JobDetails(now, current) != JobDetails(before, original);

            change.NeedsResolve = change.ProjectFileChanged || change.OptionSelectionsChanged || change.MirrorProjectChanged
                || change.UsePreviouslySolvedProjectChanged || change.PublishSettingsChanged || change.JobDetailsChanged;
            change.NeedsRepositioning = change.NeedsResolve || change.OffsetChanged;
            changes.Add(change);
        }
        return changes;
    }

    /// <summary>
    /// The unit's left and right extents along X, from the MultiFam(GarbeRen) marker instances
    /// placed at its exterior corners. A model without markers keeps both at 0.
    /// </summary>
    public static void FindWidth(Document doc, MultiFamilyUnit unit)
    {
        Logger.LogDebug($"{nameof(MultiFamilyTools)}.{nameof(FindWidth)}");

        var xs = new FilteredElementCollector(doc).OfClass(typeof(FamilyInstance)).Cast<FamilyInstance>()
            .Where(fi => fi.Symbol?.FamilyName == MarkerFamilyName && fi.Location is LocationPoint)
            .Select(fi => ((LocationPoint)fi.Location).Point.X)
            .ToList();
        if (xs.Count == 0)
        {
            Logger.LogWarning($"{nameof(MultiFamilyTools)}.{nameof(FindWidth)}: no '{MarkerFamilyName}' markers in '{doc.Title}'; the unit has no width.");
            return;
        }
        unit.FarthestLeft = xs.Min();
        unit.FarthestRight = xs.Max();
    }

    private static MultiFamilyUnitData ToUnitData(UnitTabViewModel vm)
    {
        var unitData = new MultiFamilyUnitData
        {
            UnitTitle = vm.UnitTitle ?? "",
            ProjectFile = vm.ProjectFile ?? "",
            SourceFile = vm.SourceFile ?? "",
            VerticalUnitOffset = vm.VerticalUnitOffset ?? "",
            FrontBackUnitOffset = vm.FrontBackUnitOffset ?? "",
            IsUsePreviouslySolvedProject = vm.IsUsePreviouslySolvedProject,
            IsMirrorProject = vm.IsMirrorProject,
            IsSolveRoutines = vm.IsSolveRoutines,
            IsUploadToCloud = vm.IsUploadToCloud,
            IsFBX = vm.IsFBX,
            IsIFC = vm.IsIFC,
            IsConnect = vm.IsConnect,
            IsUseGeneralSettingsForPublishSection = vm.IsUseGeneralSettingsForPublishSection,
            JobLocation = vm.JobLocation ?? "",
            JobName = vm.JobName ?? "",
            OutputLocation = vm.OutputLocation ?? "",
            OutputName = vm.OutputName ?? "",
            IsOutPutLocationCustom = vm.IsOutPutLocationCustom,
            IsOutPutNameCustom = vm.IsOutPutNameCustom,
            EmailRecipient = vm.EmailRecipient ?? "",
            IsDWF = vm.IsDWF,
            IsDWFx = vm.IsDWFx,
            IsPDF = vm.IsPDF,
            IsSolveOnLspRemote = vm.IsSolveOnLspRemote,
            IsJobPriorityHigh = vm.IsJobPriorityHigh,
            IsUseGeneralSettingsForJobSection = vm.IsUseGeneralSettingsForJobSection,
            ClientName = vm.ClientName ?? "",
            ProjectAddress = vm.ProjectAddress ?? "",
            Subdivision = vm.Subdivision ?? "",
            LotNumber = vm.LotNumber ?? ""
        };
        var optGroups = vm.SelOptsControl?.OptGroups;
        if (optGroups != null)
            unitData.SelectedOptionCodes = optGroups.SelectMany(g => g.OptSels).Where(os => os.IsSelected).Select(os => os.Code).ToList();
        var packageGroups = vm.SelOptsControl?.OptPackageGroups;
        if (packageGroups != null)
            unitData.SelectedPackageCodes = packageGroups.SelectMany(g => g.OptPackages).Where(p => p.IsChecked == true).Select(p => p.Name).ToList();
        return unitData;
    }

    /// <summary>The publish settings that apply to a unit: its own, or the general ones when it uses those.</summary>
    private static string PublishSettings(MultiFamilyUnitData u, MultiFamilySolveData d) =>
        u.IsUseGeneralSettingsForPublishSection
            ? string.Join("|", d.GeneralIsDWF, d.GeneralIsDWFx, d.GeneralIsPDF, d.GeneralIsFBX, d.GeneralIsIFC, d.GeneralIsConnect, d.GeneralIsUploadToCloud, d.GeneralOutputLocation, d.GeneralOutputName, d.GeneralIsOutPutLocationCustom, d.GeneralIsOutPutNameCustom)
            : string.Join("|", u.IsDWF, u.IsDWFx, u.IsPDF, u.IsFBX, u.IsIFC, u.IsConnect, u.IsUploadToCloud, u.OutputLocation, u.OutputName, u.IsOutPutLocationCustom, u.IsOutPutNameCustom);

    /// <summary>The job details that apply to a unit: its own, or the general ones when it uses those.</summary>
    private static string JobDetails(MultiFamilyUnitData u, MultiFamilySolveData d) =>
        u.IsUseGeneralSettingsForJobSection
            ? string.Join("|", d.GeneralJobLocation, d.GeneralJobName, d.GeneralClientName, d.GeneralProjectAddress, d.GeneralSubdivision, d.GeneralLotNumber)
            : string.Join("|", u.JobLocation, u.JobName, u.ClientName, u.ProjectAddress, u.Subdivision, u.LotNumber);

    private static bool Same(string a, string b) => string.Equals(a ?? "", b ?? "", StringComparison.Ordinal);

    private static bool SameSet(List<string> a, List<string> b) =>
        new HashSet<string>(a ?? new List<string>()).SetEquals(b ?? new List<string>());
}
