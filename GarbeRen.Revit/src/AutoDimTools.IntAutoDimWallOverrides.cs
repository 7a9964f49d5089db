/*
 * Stores and reads per-view interior wall dimension mode overrides on Revit elements through
 * extensible storage. Saving writes, inside its own transaction, one list entity per element whose
 * child entities each pair a view id with a mode value. Reading rebuilds the full list of solve
 * views, checks those with a stored value and builds a text description. The list readers call the
 * single-element reader for each element, and the distinct reader groups elements whose overrides
 * match.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Autodesk.Revit.Attributes;
using Autodesk.Revit.DB;
using Autodesk.Revit.DB.ExtensibleStorage;
using Autodesk.Revit.UI;
using Autodesk.Revit.UI.Selection;
using GarbeRen.DataIsolation.DTOs;
using GarbeRen.DataIsolation.Interfaces;
using GarbeRen.Revit.Models;

namespace GarbeRen.Revit;
public sealed partial class AutoDimTools {
    /// <summary>
    /// Holds dimension defaults as plain public fields; the relocate width and height factors are
    /// kept as strings, not numbers.
    /// </summary>
    public class ExtAutoDimDefaults {
        public AutoDimSpacing Spacing;
        public DimensionType WallType, OpeningType, InteriorType;
        public string ExtOpgHideDims, ExtWallHideDims, IntHideDims;
        public bool ExtOpgRelocateDims;
        public string ExtOpgRelocateWidthFactor, ExtOpgRelocateHeightFactor;
        public bool ExtWallRelocateDims;
        public string ExtWallRelocateWidthFactor, ExtWallRelocateHeightFactor;
        public bool IntRelocateDims;
        public string IntRelocateWidthFactor;
        public IntAutoDimWallMode IntWallMode;
    }
    /// <summary>
    /// Rebuilds the override list for every element in opt.Elems from the checked views in
    /// opt.Views, so the same view settings are written to each element.
    /// </summary>
    public static void SaveIntAutoDimWallOverrides(Document doc, IntAutoDimWallOverride opt) {
        Logger.LogDebug($"{nameof(AutoDimTools)}.{nameof(SaveIntAutoDimWallOverrides)}");
        using (var tran = new Transaction(doc, "Save Interior Auto Dimension Wall Override")) {
            tran.Start();

            SchemaDto schemaOL = SchemaProvider.IntAutoDimWallInstanceOverridesSchema();
            SchemaDto schemaO = SchemaProvider.IntAutoDimWallInstanceOverrideSchema();
            foreach (Element elem in opt.Elems) {
                IElementDao elemDao = ElementDaoFactory.Create(elem);
                // Removing the old list first means an element whose checked views all have
                // negative modes ends up with no override at all, not a stale one.
                if (elemDao.GetEntity(schemaOL).IsValid()) elemDao.DeleteEntity(schemaOL);

                var entityOL = new List<Entity>();
                foreach (ViewModel vm in opt.Views) {
                    if (vm.IsChecked == true) {
                        // A negative mode value is not stored; the view is unchecked instead.
                        if (vm.IntAutoDimWallMode.Value >= 0) {
                            IEntityDao entityDao = EntityDao.EntityDaoFactory.CreateFromSchema(schemaO);
                            entityDao.Set<ElementId>("ViewId", vm.View.Id);
                            entityDao.Set<int>("Value", vm.IntAutoDimWallMode.Value);

                            // The list field holds raw Revit entities, so the DAO is turned back
                            // into its wrapped Entity.
                            Entity entity = (Entity)EntityDao.EntityDaoFactory.CreateFromDao(entityDao).WrappedObject;
                            entityOL.Add(entity);
                        } else {
                            // This changes the shared opt.Views, so later elements in the outer
                            // loop see this view as unchecked too.
                            vm.IsChecked = false;
                        }
                    }
                }

                // An element gets a new list entity only when at least one view has a stored
                // value.
                if (entityOL.Count > 0) {
                    IEntityDao entityDaoOL = EntityDao.EntityDaoFactory.CreateFromSchema(schemaOL);
                    entityDaoOL.Set<IList<Entity>>("WallInstanceOverrides", entityOL);
                    elemDao.SetEntity(entityDaoOL);
                }
            }

            tran.Commit();
        }
    }
    public static IntAutoDimWallOverride GetIntAutoDimWallOverride(Element elem) {
        Logger.LogDebug($"{nameof(AutoDimTools)}.{nameof(GetIntAutoDimWallOverride)}");
        Document doc = elem.Document;
        IElementDao elemDao = ElementDaoFactory.Create(elem);
        SchemaDto schemaOL = SchemaProvider.IntAutoDimWallInstanceOverridesSchema();
        List<EnumModel> intAutoDimWallModes = GarbeRenDefaults.GetIntAutoDimWallModes();
        var io = new IntAutoDimWallOverride(elem);
        // Every solve view is listed, sorted by ViewTypeAndTitle, so unchecked views show too;
        // stored entries only check and set the matching ones.
        foreach (var vm in SettingTools.GetSolveViews(elem.Document, false).OrderBy(vmTmp => vmTmp.ViewTypeAndTitle)) {
            io.Views.Add(vm);
        }
        string s = "";
        IEntityDao entityDao = elemDao.GetEntity(schemaOL);
        if (entityDao.IsValid()) {
            foreach (Entity entity in entityDao.Get<IList<Entity>>("WallInstanceOverrides")) {
                try {
                    ElementId viewId = entity.Get<ElementId>("ViewId");
                    int val = entity.Get<int>("Value");
                    foreach (var vm in io.Views) {
                        // Views are matched by the numeric id value, so an entry whose view no
                        // longer appears in the list is skipped silently.
                        if (vm.View.Id.Value == viewId.Value) {
                            vm.IsChecked = true;
                            // The mode is rebuilt with an empty name; the name is looked up from
                            // the defaults only for the description.
                            vm.IntAutoDimWallMode = new EnumModel("", val);
                            // With two stored views the description reads "TitleA =
                            // NameA\r\nTitleB = NameB"; a value with no matching default leaves
                            // "Title = " with no name.
                            if (!string.IsNullOrEmpty(s)) s += "\r\n";
                            s += $"{vm.ViewTypeAndTitle} = ";
                            foreach (var intAutoDimWallMode in intAutoDimWallModes) {
                                if (intAutoDimWallMode.Value == vm.IntAutoDimWallMode.Value) {
                                    s += intAutoDimWallMode.Name;
                                    break;
                                }
                            }
                            break;
                        }
                    }
                } catch (Exception ex) {
                    // A failing entry is logged and skipped, so the remaining entries still load.
                    Logger.LogWarning(ex);
                }
            }
        }
        // When nothing matched, Description keeps the value set by the constructor.
        if (!string.IsNullOrEmpty(s)) io.Description = s;
        return io;
    }
    public static List<IntAutoDimWallOverride> GetIntAutoDimWallOverrides(Document doc, List<Element> elems, View? v = null) {
        //  if elems is null -> get every override, else get versions of each instance
        Logger.LogDebug($"{nameof(AutoDimTools)}.{nameof(GetIntAutoDimWallOverrides)}");
        List<IntAutoDimWallOverride> ol = new();
        SchemaDto schemaOL = SchemaProvider.IntAutoDimWallInstanceOverridesSchema();
        // Scans non-type elements in view v, or in the whole document when v is null, keeping only
        // those that hold the override list.
        foreach (Element elem in
                            (v is null ? new FilteredElementCollector(doc) : new FilteredElementCollector(doc, v.Id))
                .WhereElementIsNotElementType()
            .Select(elem => new { elem, elemDao = ElementDaoFactory.Create(elem) })
            .Where(a => a.elemDao.GetEntity(schemaOL).IsValid())
            .Select(a => a.elem)) {
            // An empty elems list also means no filter; otherwise an element is kept only if elems
            // holds that same object by reference.
            if (elems is not null && elems.Count >= 1 && elems.Where(elem2 => elem == elem2).ToList().Count < 1) continue;
            ol.Add(GetIntAutoDimWallOverride(elem));
        }
        return ol;
    }
    /// <summary>
    /// Groups the given elements by equal override settings, using FindDuplicate against the groups
    /// found so far.
    /// </summary>
    public static List<IntAutoDimWallOverride> GetDistinctIntAutoDimWallOverrides(List<Element> _elems) {
        Logger.LogDebug($"{nameof(AutoDimTools)}.{nameof(GetDistinctIntAutoDimWallOverrides)}");
        List<IntAutoDimWallOverride> distinctOLs = new();
        foreach (Element elem in _elems) {
            IntAutoDimWallOverride ol = GetIntAutoDimWallOverride(elem);
            IntAutoDimWallOverride? dupeOL = ol.FindDuplicate(distinctOLs);
            // The first element with a given setting starts a new group; later matches are added
            // to that group's Elems, so each result lists every element sharing it.
            if (dupeOL is null) {
                ol.Elems.Add(elem);
                distinctOLs.Add(ol);
            } else {
                dupeOL.Elems.Add(elem);
            }
        }
        return distinctOLs;
    }
}
