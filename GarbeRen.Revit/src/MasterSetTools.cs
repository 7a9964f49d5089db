using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using Autodesk.Revit.DB;
using GarbeRen.Common.Models;
using GarbeRen.DataIsolation.DTOs;
using GarbeRen.DataIsolation.Interfaces;
using GarbeRen.Revit.Models;

namespace GarbeRen.Revit;

/// <summary>
/// Master-set helpers: the views and links made for solved option sets (tagged with the MasterSetData
/// option set code), the solved-sets folder beside the project, and keeping both in step when an
/// option set is renamed.
/// </summary>
public static class MasterSetTools
{
    /// <summary>
    /// True when the link type points at a cloud model rather than a file.
    /// </summary>
    public static bool PathTypeIsCloudLink(RevitLinkType rlt)
    {
        if (rlt == null || !rlt.IsExternalFileReference()) return false;
        return rlt.GetExternalFileReference().GetPath()?.CloudPath ?? false;
    }

    /// <summary>
    /// Links the checked (and enabled) solved models of each option set into the document, one
    /// instance per model, and tags link type and instance with the option set's code.
    /// </summary>
    public static void InsertSolvedRevitLinks(Document doc, List<SolvedOptionSet> solvedOptionSets)
    {
        Logger.LogDebug($"{nameof(MasterSetTools)}.{nameof(InsertSolvedRevitLinks)}");

        SchemaDto schema = SchemaProvider.MasterSetDataSchema();
        using (var transaction = new Transaction(doc, "Insert Solved Revit Links"))
        {
            transaction.Start();
            foreach (var sost in solvedOptionSets)
            {
                foreach (var srf in sost.SolvedRevitFiles.Where(f => f.IsChecked && f.IsEnabled))
                {
                    try
                    {
                        ModelPath path;
                        if (srf is SolvedRevitCloudFile cloudFile)
                            path = ModelPathUtils.ConvertCloudGUIDsToCloudPath(doc.GetCloudModelPath()?.Region ?? ModelPathUtils.CloudRegionUS, new Guid(cloudFile.ProjectGuid), new Guid(cloudFile.ModelGuid));
                        else if (srf is SolvedRevitLocalFile localFile)
                            path = ModelPathUtils.ConvertUserVisiblePathToModelPath(localFile.FileInfo.FullName);
                        else continue;

                        LinkLoadResult result = RevitLinkType.Create(doc, path, new RevitLinkOptions(false));
                        RevitLinkInstance instance = RevitLinkInstance.Create(doc, result.ElementId);
                        foreach (Element tagged in new Element[] { doc.GetElement(result.ElementId), instance })
                        {
                            IEntityDao entity = EntityDao.EntityDaoFactory.CreateFromSchema(schema);
                            entity.Set<string>("OptionSetCode", sost.OptionSet.Code);
                            entity.Set<string>("SourceViewName", "");
                            ElementDaoFactory.Create(tagged).SetEntity(entity);
                        }
                    }
                    catch (Exception ex)
                    {
                        // One model that cannot be linked does not stop the others.
                        Logger.LogWarning($"{nameof(MasterSetTools)}.{nameof(InsertSolvedRevitLinks)}: '{srf.Name}' could not be linked - {ex.Message}");
                    }
                }
            }
            transaction.Commit();
        }
    }

    /// <summary>
    /// Views that export for the renamed option set list its new code. Runs inside the caller's
    /// transaction.
    /// </summary>
    public static void UpdateExportViewOptionSetCodes(Document doc, OptSet oldOptionSet, OptSet newOptionSet)
    {
        Logger.LogDebug($"{nameof(MasterSetTools)}.{nameof(UpdateExportViewOptionSetCodes)}");

        if (string.Equals(oldOptionSet.Code, newOptionSet.Code, StringComparison.Ordinal)) return;
        SchemaDto schema = SchemaProvider.ExportViewOptionSetsSchema();
        foreach (View view in new FilteredElementCollector(doc).OfClass(typeof(View)))
        {
            IElementDao dao = ElementDaoFactory.Create(view);
            IEntityDao entity = dao.GetEntity(schema);
            if (!entity.IsValid()) continue;
            IList<string> codes = entity.Get<IList<string>>("OptionSets");
            if (codes == null || !codes.Any(c => string.Equals(c, oldOptionSet.Code, StringComparison.OrdinalIgnoreCase))) continue;
            entity.Set<IList<string>>("OptionSets", codes.Select(c => string.Equals(c, oldOptionSet.Code, StringComparison.OrdinalIgnoreCase) ? newOptionSet.Code : c).ToList());
            dao.SetEntity(entity);
        }
    }

    /// <summary>
    /// The master-set views of the renamed option set get its new code (MasterSetData), their names
    /// the new code in place of the old, and the option-set values the view mapping fills in anew.
    /// Runs inside the caller's transaction.
    /// </summary>
    public static void UpdateViewsForRenamedOptionSet(Document doc, OptSet oldOptionSet, OptSet newOptionSet, IEntityDao masterSetMappingEntity)
    {
        Logger.LogDebug($"{nameof(MasterSetTools)}.{nameof(UpdateViewsForRenamedOptionSet)}");

        if (string.Equals(oldOptionSet.Code, newOptionSet.Code, StringComparison.Ordinal)
            && string.Equals(oldOptionSet.Name, newOptionSet.Name, StringComparison.Ordinal)
            && string.Equals(oldOptionSet.Description, newOptionSet.Description, StringComparison.Ordinal)) return;

        SchemaDto schema = SchemaProvider.MasterSetDataSchema();
        foreach (View view in new FilteredElementCollector(doc).OfClass(typeof(View)).Cast<View>().ToList())
        {
            if (view.IsTemplate) continue;
            IElementDao dao = ElementDaoFactory.Create(view);
            IEntityDao entity = dao.GetEntity(schema);
            if (!entity.IsValid() || !string.Equals(entity.Get<string>("OptionSetCode"), oldOptionSet.Code, StringComparison.OrdinalIgnoreCase)) continue;

            entity.Set<string>("OptionSetCode", newOptionSet.Code);
            dao.SetEntity(entity);
            try
            {
                if (!string.IsNullOrEmpty(oldOptionSet.Code) && view.Name.Contains(oldOptionSet.Code))
                    view.Name = view.Name.Replace(oldOptionSet.Code, newOptionSet.Code);
            }
            catch (Exception ex)
            {
                // A name already taken keeps the view's old name.
                Logger.LogWarning($"{nameof(MasterSetTools)}.{nameof(UpdateViewsForRenamedOptionSet)}: '{view.Name}' not renamed - {ex.Message}");
            }
            ApplyOptionSetMappings(view, newOptionSet, masterSetMappingEntity);
        }
    }

    /// <summary>
    /// The master-set views grouped by option set code and view type. With unusedOnly, only views
    /// placed on no sheet are listed.
    /// </summary>
    public static List<SolvedOptionSet> GetSolvedSetViews(Document doc, bool unusedOnly)
    {
        Logger.LogDebug($"{nameof(MasterSetTools)}.{nameof(GetSolvedSetViews)}");

        var placed = new HashSet<ElementId>(new FilteredElementCollector(doc).OfClass(typeof(ViewSheet)).Cast<ViewSheet>().SelectMany(s => s.GetAllPlacedViews()));
        SchemaDto schema = SchemaProvider.MasterSetDataSchema();
        var tagged = new List<(string Code, View View)>();
        foreach (View view in new FilteredElementCollector(doc).OfClass(typeof(View)))
        {
            if (view.IsTemplate || (unusedOnly && placed.Contains(view.Id))) continue;
            IEntityDao entity = ElementDaoFactory.Create(view).GetEntity(schema);
            if (entity.IsValid()) tagged.Add((entity.Get<string>("OptionSetCode") ?? "", view));
        }

        var sets = new List<SolvedOptionSet>();
        foreach (var byCode in tagged.GroupBy(t => t.Code, StringComparer.OrdinalIgnoreCase).OrderBy(g => g.Key))
        {
            var sost = new SolvedOptionSet { OptionSet = new OptSet(byCode.Key, "") };
            foreach (var byType in byCode.GroupBy(t => t.View.ViewType).OrderBy(g => g.Key.ToString()))
            {
                var group = new ViewGroup(byType.Key.ToString()) { ViewType = byType.Key };
                foreach (var t in byType.OrderBy(t => t.View.Name)) group.Views.Add(new Models.ViewModel(t.View));
                sost.ViewGroups.Add(group);
            }
            sets.Add(sost);
        }
        return sets;
    }

    /// <summary>
    /// One folder per option-set folder under the solved-sets folder, with its DWG and/or RVT files
    /// (Revit backups left out). With unusedOnly, only files no CAD or Revit link of the document
    /// points at are listed, and folders left without files are not.
    /// </summary>
    public static List<FolderModel> GetSolvedSetFolders(Document doc, bool unusedOnly, bool includeDWG, bool includeRVT)
    {
        Logger.LogDebug($"{nameof(MasterSetTools)}.{nameof(GetSolvedSetFolders)}");

        var folders = new List<FolderModel>();
        var diSolvedSets = GetSolvedSetsDirectory(doc);
        if (!diSolvedSets.Exists) return folders;

        var linked = new HashSet<string>(StringComparer.OrdinalIgnoreCase);
        foreach (Element link in new FilteredElementCollector(doc).WherePasses(new LogicalOrFilter(new List<ElementFilter> { new ElementClassFilter(typeof(RevitLinkType)), new ElementClassFilter(typeof(CADLinkType)) })))
            if (link.IsExternalFileReference())
                linked.Add(ModelPathUtils.ConvertModelPathToUserVisiblePath(link.GetExternalFileReference().GetAbsolutePath()));

        foreach (var diSet in diSolvedSets.GetDirectories().OrderBy(d => d.Name))
        {
            var folder = new FolderModel(diSet.Name) { DirInfo = diSet };
            var files = diSet.GetFiles().Where(f =>
                (includeDWG && f.Extension.Equals(".dwg", StringComparison.OrdinalIgnoreCase)) ||
                (includeRVT && f.Extension.Equals(".rvt", StringComparison.OrdinalIgnoreCase) && !System.Text.RegularExpressions.Regex.IsMatch(f.Name, @"\.\d{4}\.rvt$", System.Text.RegularExpressions.RegexOptions.IgnoreCase)));
            foreach (var fi in files.OrderBy(f => f.Name))
            {
                if (unusedOnly && linked.Contains(fi.FullName)) continue;
                folder.Files.Add(new FileModel(Path.GetFileNameWithoutExtension(fi.Name), diSet.Name, fi.FullName, 0) { FileInfo = fi });
            }
            if (!unusedOnly || folder.Files.Count > 0) folders.Add(folder);
        }
        return folders;
    }

    /// <summary>
    /// Removes the option-set folders under the solved-sets folder that hold no files (at any depth).
    /// </summary>
    public static void DeleteEmptySolvedSetFolders(Document doc)
    {
        Logger.LogDebug($"{nameof(MasterSetTools)}.{nameof(DeleteEmptySolvedSetFolders)}");

        var diSolvedSets = GetSolvedSetsDirectory(doc);
        if (!diSolvedSets.Exists) return;
        foreach (var diSet in diSolvedSets.GetDirectories())
        {
            try
            {
                if (!diSet.EnumerateFiles("*", SearchOption.AllDirectories).Any()) diSet.Delete(true);
            }
            catch (Exception ex)
            {
                Logger.LogWarning($"{nameof(MasterSetTools)}.{nameof(DeleteEmptySolvedSetFolders)}: '{diSet.FullName}' not removed - {ex.Message}");
            }
        }
    }

    private static DirectoryInfo GetSolvedSetsDirectory(Document doc) =>
        new DirectoryInfo(Path.Combine(GarbeRenDefaults.GetProjectDir(doc).FullName, GarbeRen.Common.GarbeRenDefaults.OptionSetsCategory));

    /// <summary>
    /// The mapping entries that take a value of the option set (code, name or description) are
    /// written again with the renamed set's values.
    /// </summary>
    private static void ApplyOptionSetMappings(View view, OptSet optionSet, IEntityDao mapping)
    {
        if (mapping == null || !mapping.IsValid()) return;
        foreach (var ent in mapping.Get<IList<Autodesk.Revit.DB.ExtensibleStorage.Entity>>("ViewMaps"))
        {
            var map = EntityDao.EntityDaoFactory.CreateFromEntity(ent);
            if (map.Get<int>("SourceValueType") != (int)MasterSetViewMapSourceValueType.OptionSetValue) continue;
            string value;
            switch ((OptionSetValueType)Convert.ToInt32(map.Get<string>("SourceValue")))
            {
                case OptionSetValueType.Code: value = optionSet.Code; break;
                case OptionSetValueType.Name: value = optionSet.Name; break;
                case OptionSetValueType.Description: value = string.IsNullOrEmpty(optionSet.Description) ? null : optionSet.Description; break;
                default: value = null; break;
            }
            if (value == null) continue;
            Parameter parameter = view.get_Parameter((BuiltInParameter)SettingTools.GetFieldValueRelatedToElementId(map, "TargetParameterId"));
            if (parameter != null && !parameter.IsReadOnly && parameter.StorageType == StorageType.String) parameter.Set(value);
        }
    }
}
