/*
 * Stores and reads per-view interior wall dimension mode overrides on Revit elements through
 * extensible storage. Saving gives each element one parent entity whose list field holds nested
 * entities, each pairing a view id with a mode value. GetIntAutoDimWallOverride rebuilds a model
 * from that data by marking the matching solve views and building a readable description. The
 * plural getters either gather elements that carry the parent entity, optionally limited to one
 * view and an element list, or group the given elements whose overrides FindDuplicate reports as
 * equal. A plain holder class for exterior and interior dimension defaults closes the file.
 */
using Autodesk.Revit.DB;
using Autodesk.Revit.DB.ExtensibleStorage;
using GarbeRen.DataIsolation;
using GarbeRen.DataIsolation.DTOs;
using GarbeRen.DataIsolation.Interfaces;
using GarbeRen.Revit.Models;
using System;
using System.Collections.Generic;
using System.Linq;

namespace GarbeRen.Revit;

public static partial class AutoDimTools
{
    #region Save Settings

    /// <summary>
    /// All edits happen in one transaction opened here, so the caller must not have another
    /// transaction open on doc.
    /// </summary>
    public static void SaveIntAutoDimWallOverrides(Document doc, GarbeRen.Revit.Models.IntAutoDimWallOverride opt)
    {
        Logger.LogDebug($"AutoDimTools.SaveIntAutoDimWallOverrides");

        using (var t = new Transaction(doc, "Save Interior Auto Dimension Wall Override"))
        {
            t.Start();

            SchemaDto parent = SchemaProvider.IntAutoDimWallInstanceOverridesSchema();
            SchemaDto nested = SchemaProvider.IntAutoDimWallInstanceOverrideSchema();

            foreach (var elem in opt.Elems)
            {
                var elemdao = ElementDaoFactory.Create(elem);

                // The old parent entity is removed first so that views now unchecked leave nothing
                // behind; if no view qualifies below, the element ends with no override entity at
                // all.
                if (elemdao.GetEntity(parent).IsValid()) elemdao.DeleteEntity(parent);

                var entities = new List<Entity>();

                foreach (ViewModel vm in opt.Views)
                {
                    if (vm.IsChecked.GetValueOrDefault())
                    {
                        // A negative mode means no mode was picked, so the view is unchecked in
                        // the model instead of being stored; for example a value of -1 is neither
                        // saved nor left checked.
                        if (vm.IntAutoDimWallMode.Value >= 0)
                        {
                            var dao = EntityDao.EntityDaoFactory.CreateFromSchema(nested);
                            dao.Set<ElementId>("ViewId", vm.View.Id);
                            dao.Set<int>("Value", vm.IntAutoDimWallMode.Value);
                            // The DAO is converted to a Revit Entity because the parent's list
                            // field holds Entity objects.
                            Entity entity = (Entity)EntityDao.EntityDaoFactory.CreateFromDao(dao).WrappedObject;

                            entities.Add(entity);
                        }
                        else
                        {
                            vm.IsChecked = false;
                        }
                    }
                }

                if (entities.Count > 0)
                {
                    var edao = EntityDao.EntityDaoFactory.CreateFromSchema(parent);
                    // The field name must match the one GetIntAutoDimWallOverride reads back.
                    edao.Set<IList<Entity>>("WallInstanceOverrides", entities);
                    elemdao.SetEntity(edao);
                }
            }

            t.Commit();
        }
    }
    #endregion

    #region GetMethods

    public static GarbeRen.Revit.Models.IntAutoDimWallOverride GetIntAutoDimWallOverride(Element elem)
    {
        Logger.LogDebug($"AutoDimTools.GetIntAutoDimWallOverride");

        Document doc = elem.Document;
        IElementDao elemdao = ElementDaoFactory.Create(elem);
        SchemaDto entSchema = SchemaProvider.IntAutoDimWallInstanceOverridesSchema();
        List<EnumModel> layoutModes = GarbeRenDefaults.GetIntAutoDimWallModes();
        var option = new GarbeRen.Revit.Models.IntAutoDimWallOverride(elem);

        // Views are listed in ViewTypeAndTitle order, but description lines follow the order of
        // the stored entries.
        foreach (ViewModel vm in SettingTools.GetSolveViews(elem.Document).OrderBy(vmTmp => vmTmp.ViewTypeAndTitle))
        {
            option.Views.Add(vm);
        }

        string desc = "";
        IEntityDao edao = elemdao.GetEntity(entSchema);
        if (edao.IsValid())
        {
            foreach (Entity entity in edao.Get<IList<Entity>>("WallInstanceOverrides"))
            {
                try
                {
                    var viewid = entity.Get<ElementId>("ViewId");
                    var val = entity.Get<int>("Value");
                    foreach (var vm in option.Views)
                    {
                        // Stored entries whose view id is not among the solve views are skipped
                        // without a warning.
                        if (vm.View.Id.Value == viewid.Value)
                        {
                            vm.IsChecked = true;
                            // The name is left empty because only the value is needed; the display
                            // name is looked up in layoutModes just below.
                            vm.IntAutoDimWallMode = new EnumModel("", val);
                            if (!string.IsNullOrEmpty(desc)) desc += "\r\n";
                            desc += $"{vm.ViewTypeAndTitle} = ";
                            // If no layout mode has this value, the line ends after " = " with no
                            // name; two matched entries give two lines joined by CRLF.
                            foreach (var v in layoutModes)
                            {
                                if (v.Value == vm.IntAutoDimWallMode.Value)
                                {
                                    desc += v.Name;
                                    break;
                                }
                            }
                            break;
                        }
                    }
                }
                catch (Exception ex)
                {
                    // A bad entry is logged and skipped, so the remaining entries are still read.
                    Logger.LogWarning(ex);
                }
            }
        }

        // When no entry matched, Description keeps the value set by the constructor.
        if (!string.IsNullOrEmpty(desc)) option.Description = desc;

        return option;
    }

    public static List<GarbeRen.Revit.Models.IntAutoDimWallOverride> GetIntAutoDimWallOverrides(Document doc, List<Element> elems, View v = null)
    {
        Logger.LogDebug($"AutoDimTools.GetIntAutoDimWallOverrides");

        var dedupedOpts = new List<GarbeRen.Revit.Models.IntAutoDimWallOverride>();

        SchemaDto entSchema = SchemaProvider.IntAutoDimWallInstanceOverridesSchema();

        // With a view, only elements in that view are scanned; otherwise the whole document is.
        var collector = v != null ? new FilteredElementCollector(doc, v.Id) : new FilteredElementCollector(doc);
        collector.WhereElementIsNotElementType();
        var allElems = collector
            .Select(elem => new { elem, elemDao = ElementDaoFactory.Create(elem) })
            .Where(a => a.elemDao.GetEntity(entSchema).IsValid())
            .Select(a => a.elem);

        foreach (Element elem in allElems)
        {
            // A null or empty elems list applies no filter; otherwise the element must compare
            // equal to an entry of elems.
            if (elems == null || elems.Count < 1 || elems.Where(e => e == elem).ToList().Count > 0)
                dedupedOpts.Add(GetIntAutoDimWallOverride(elem));
        }

        return dedupedOpts;
    }

    /// <summary>
    /// Elements whose overrides are duplicates share one result; for example A, B and C where A
    /// matches C give two results, with Elems [A, C] and [B].
    /// </summary>
    public static List<GarbeRen.Revit.Models.IntAutoDimWallOverride> GetDistinctIntAutoDimWallOverrides(List<Element> _elems)
    {
        Logger.LogDebug($"AutoDimTools.GetDistinctIntAutoDimWallOverrides");

        var dedupedOpts = new List<GarbeRen.Revit.Models.IntAutoDimWallOverride>();

        foreach (Element elem in _elems)
        {
            GarbeRen.Revit.Models.IntAutoDimWallOverride opt = GetIntAutoDimWallOverride(elem);

            var opt_dup = opt.FindDuplicate(dedupedOpts);
            if (opt_dup == null)
            {
                opt.Elems.Add(elem);
                dedupedOpts.Add(opt);
            }
            else
            {
                opt_dup.Elems.Add(elem);
            }
        }

        return dedupedOpts;
    }

    #endregion
    #region Private

    /// <summary>
    /// Width and height factors are kept as strings, and the hide settings are strings as well.
    /// </summary>
    public class ExtAutoDimDefaults
    {
        public AutoDimSpacing Spacing;
        public DimensionType WallType;
        public DimensionType OpeningType;
        public DimensionType InteriorType;
        public string ExtOpgHideDims;
        public string ExtWallHideDims;
        public string IntHideDims;
        public bool ExtOpgRelocateDims;
        public string ExtOpgRelocateWidthFactor;
        public string ExtOpgRelocateHeightFactor;
        public bool ExtWallRelocateDims;
        public string ExtWallRelocateWidthFactor;
        public string ExtWallRelocateHeightFactor;
        public bool IntRelocateDims;
        public string IntRelocateWidthFactor;
        public IntAutoDimWallMode IntWallMode;
    }

    #endregion
}
