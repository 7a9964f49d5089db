/*
 * Reads and writes per-element settings of a Revit document, kept as extensible storage entities.
 * Each operation wraps an element with ElementDaoFactory, gets a schema from SchemaProvider, and
 * then sets, deletes or reads an entity on that element. For views, having an entity at all is the
 * flag: solve, export, FBX export and IFC export are each marked this way. Link types instead keep
 * a "Conditions" list of sub-entities, each with Rule, FileAddress and NewFileAddress. View sheet
 * sets and wall types keep single-field entities. The getters walk a FilteredElementCollector,
 * turn matching elements into models and sort the result by name or title.
 */
using System.Collections.Generic;
using System.Linq;
using Autodesk.Revit.DB;
using Autodesk.Revit.DB.ExtensibleStorage;
using GarbeRen.DataIsolation.DTOs;
using GarbeRen.DataIsolation.Interfaces;
using GarbeRen.Revit.Models;
using Microsoft.VisualBasic.CompilerServices;

namespace GarbeRen.Revit; 

/// <summary>
/// Works over the single document given to the constructor. Per-view schema lookups receive the
/// element DAO cast to ElementDao, so ElementDaoFactory must return that concrete type or those
/// casts throw InvalidCastException.
/// </summary>
public class DocumentSettingDao : IDocumentSettingDao
{
    /// <summary>
    /// The document queried by every collector and by GetElement below. Writes go to the elements
    /// passed in, which are expected to belong to this document.
    /// </summary>
    private readonly Document doc;
    public DocumentSettingDao(Document doc) => this.doc = doc;

    /// <summary>
    /// Each view's FBX and IFC flags are stored as the presence of an empty entity of the matching
    /// schema. An entity is added only when absent and removed only when present, so saving the
    /// same flags twice changes nothing. For example, ExportFBX true and ExportIFC false leave one
    /// FBX entity and no IFC entity on the view, whatever was stored before.
    /// </summary>
    public void SaveExport3DViews(List<ViewModel> Export3DViews) {
        Logger.LogDebug($"{nameof(DocumentSettingDao)}.{nameof(SaveExport3DViews)}");
        foreach (var vm in Export3DViews) {
            IElementDao element = ElementDaoFactory.Create(vm.View);

            if (vm.ExportFBX) {
                if (!element.GetEntity(SchemaProvider.ExportFBXViewSchema((ElementDao)element)).IsValid()) {
                    IEntityDao entity = EntityDao.EntityDaoFactory.CreateFromSchema(
                        SchemaProvider.ExportFBXViewSchema((ElementDao)element));
                    element.SetEntity(entity);
                }
            }
            else {
                if (element.GetEntity(SchemaProvider.ExportFBXViewSchema((ElementDao)element)).IsValid())
                    element.DeleteEntity(SchemaProvider.ExportFBXViewSchema((ElementDao)element));
            }

            if (vm.ExportIFC) {
                if (!element.GetEntity(SchemaProvider.ExportIFCViewSchema((ElementDao)element)).IsValid()) {
                    IEntityDao entity = EntityDao.EntityDaoFactory.CreateFromSchema(
                        SchemaProvider.ExportIFCViewSchema((ElementDao)element));
                    element.SetEntity(entity);
                }
            }
            else {
                if (element.GetEntity(SchemaProvider.ExportIFCViewSchema((ElementDao)element)).IsValid())
                    element.DeleteEntity(SchemaProvider.ExportIFCViewSchema((ElementDao)element));
            }
        }
    }

    /// <summary>
    /// Each sheet set's entity is replaced, not merged: any existing entity is removed and a new
    /// one is written with Rule and, when one is chosen, the PDF export settings Id.
    /// </summary>
    public void SaveLotJobSheetSets(List<LotJobSheetSet> LotJobSheetSets) {
        Logger.LogDebug($"{nameof(DocumentSettingDao)}.{nameof(SaveLotJobSheetSets)}");
        SchemaDto schema = SchemaProvider.LotJobSheetSetSchema();

        foreach (var ljs in LotJobSheetSets) {
            IElementDao element = ElementDaoFactory.Create(ljs.ViewSheetSet);

            // Deleting first means no field from an earlier save, such as an old PDF settings Id,
            // outlives this call.
            if (element.GetEntity(schema).IsValid()) element.DeleteEntity(schema);
            IEntityDao entity = EntityDao.EntityDaoFactory.CreateFromSchema(schema);
            entity.Set<string>("Rule", ljs.Rule);
            // ExportPDFSettingsModel itself must be non-null; only its wrapped settings may be
            // null. In that case the field stays unset, and the getters treat an InvalidElementId
            // read as "no PDF export chosen".
            if (ljs.ExportPDFSettingsModel.ExportPDFSettings != null)
                entity.Set<ElementId>("ExportPDFSettings", ljs.ExportPDFSettingsModel.ExportPDFSettings.Id);

            element.SetEntity(entity);
        }
    }

    /// <summary>
    /// Removes the sheet set entity from every listed sheet set, with no check that one exists
    /// first.
    /// </summary>
    public void DeleteLotJobSheetSets(List<LotJobSheetSet> LotJobSheetSets) {
        Logger.LogDebug($"{nameof(DocumentSettingDao)}.{nameof(DeleteLotJobSheetSets)}");
        SchemaDto schema = SchemaProvider.LotJobSheetSetSchema();
        foreach (var setValue in LotJobSheetSets) {
            IElementDao element = ElementDaoFactory.Create(setValue.ViewSheetSet);
            element.DeleteEntity(schema);
        }
    }

    /// <summary>
    /// Removes the entity only from list entries whose sheet set Id equals the Id of setValue. When
    /// several entries share that Id, each of them is processed.
    /// </summary>
    public void DeleteLotJobSheetSets(List<LotJobSheetSet> LotJobSheetSets, LotJobSheetSet setValue) {
        SchemaDto schema = SchemaProvider.LotJobSheetSetSchema();
        IEntityDao entity = EntityDao.EntityDaoFactory.CreateFromSchema(schema);
        foreach (var ljs in LotJobSheetSets) {
            if (ljs.ViewSheetSet.Id == setValue.ViewSheetSet.Id) {
                IElementDao element = ElementDaoFactory.Create(ljs.ViewSheetSet);
                element.DeleteEntity(schema);
            }
        }
    }

    /// <summary>
    /// Writes one option entity per link type from the listed entries. Entries without a
    /// RevitLinkType are skipped before any element is touched.
    /// </summary>
    public void SaveRevitLinkedFiles(List<LinkedFile> RevitLinkedFiles) {
        Logger.LogDebug($"{nameof(DocumentSettingDao)}.{nameof(SaveRevitLinkedFiles)}");
        SchemaDto schema = SchemaProvider.LinkedFileOptionSchema();
        SchemaDto schemaCondition = SchemaProvider.LinkedFileOptionConditionSchema();

        IList<Entity> conditions = new List<Entity>();
        foreach (var rlf in RevitLinkedFiles) {
            if (rlf.RevitLinkType == null) continue;
            IElementDao element = ElementDaoFactory.Create(rlf.RevitLinkType);

            // The old option entity is removed before the new one is written, so the "Conditions"
            // field written below is what the link keeps.
            if (element.GetEntity(schema).IsValid()) element.DeleteEntity(schema);

            IEntityDao entityCondition = EntityDao.EntityDaoFactory.CreateFromSchema(schemaCondition);
            entityCondition.Set<string>("Rule", rlf.Rules);
            entityCondition.Set<string>("FileAddress", rlf.OriginalFilePath);
            entityCondition.Set<string>("NewFileAddress", rlf.NewFilePath);

            // A condition is added only when the original path contains the link type's name,
            // using an ordinal, case-sensitive substring test. For example, "C:\\Proj\\Arch.rvt"
            // with type name "Arch" passes, while "arch" would not. GetRevitLinkedFiles applies
            // the same test when reading back.
            if (rlf.OriginalFilePath.Contains(rlf.RevitLinkType.Name)) {
                // The Entity that goes into the list is the wrapped object of a DAO built from
                // entityCondition by CreateFromDao.
                IEntityDao tempEntity = EntityDao.EntityDaoFactory.CreateFromDao(entityCondition);
                conditions.Add((Entity)tempEntity.WrappedObject);
            }

            IEntityDao entity = EntityDao.EntityDaoFactory.CreateFromSchema(schema);
            entity.Set<IList<Entity>>("Conditions", conditions);

            element.SetEntity(entity);
        }
    }

    /// <summary>
    /// Finds the link by scanning the Revit links category for an element whose Id equals the given
    /// link type's Id. If the stored list holds exactly one condition, the whole entity is deleted
    /// without comparing any fields. Otherwise the first condition whose Rule, FileAddress and
    /// NewFileAddress all equal the given values is removed, and the entity is written back.
    /// </summary>
    public void DeleteRevitLinkedFiles(LinkedFile RevitLinkedFiles) {
        Logger.LogDebug($"{nameof(DocumentSettingDao)}.{nameof(DeleteRevitLinkedFiles)}");
        SchemaDto schema = SchemaProvider.LinkedFileOptionSchema();
        SchemaDto schemaCondition = SchemaProvider.LinkedFileOptionConditionSchema();
        FilteredElementCollector col = new FilteredElementCollector(doc).OfCategory(BuiltInCategory.OST_RvtLinks);
        foreach (Element ele in col) {
            if (ele.Id == RevitLinkedFiles.RevitLinkType.Id) {
                IElementDao element = ElementDaoFactory.Create(ele);
                IEntityDao entity = element.GetEntity(schema);
                if (entity.IsValid()) {
                    IList<Entity> conditions = 
                        entity.Get<IList<Entity>>("Conditions");
                    // Clear whole schema
                    if (conditions.Count == 1) element.DeleteEntity(schema);
                    // Remove one condition
                    else {
                        // Comparisons turn null into "" on both sides, so a null Rule matches a
                        // stored empty Rule. For example, Rules null, OriginalFilePath "a.rvt" and
                        // NewFilePath "b.rvt" match a stored ("", "a.rvt", "b.rvt").
                        foreach (var cond in conditions) {
                            IEntityDao tempEntity = EntityDao.EntityDaoFactory.CreateFromEntity(cond);
                            if (((RevitLinkedFiles.Rules ?? "") == (tempEntity.Get<string>(FieldFactory.CreateField(SchemaProvider.LinkedFileOptionConditionSchema(), "Rule")) ?? "")) &&
                                ((RevitLinkedFiles.OriginalFilePath ?? "") == (tempEntity.Get<string>(FieldFactory.CreateField(SchemaProvider.LinkedFileOptionConditionSchema(), "FileAddress")) ?? "")) &&
                                ((RevitLinkedFiles.NewFilePath ?? "") == (tempEntity.Get<string>(FieldFactory.CreateField(SchemaProvider.LinkedFileOptionConditionSchema(), "NewFileAddress")) ?? ""))) {
                                tempEntity.Clear("Rule");
                                tempEntity.Clear("FileAddress");
                                tempEntity.Clear("NewFileAddress");

                                // Because the list is being enumerated, the loop breaks right
                                // after this removal. At most one condition is dropped, and the
                                // changed list is not enumerated again.
                                conditions.Remove(cond);
                                entity.Set<IList<Entity>>("Conditions", conditions);
                                // The updated entity is written through a fresh DAO for the
                                // argument's link type. The Id check above ensures this is the
                                // same element that was scanned.
                                ElementDaoFactory.Create(RevitLinkedFiles.RevitLinkType).SetEntity(entity);
                                break;
                            }
                        }
                    }
                }
            }
        }
    }

    /// <summary>
    /// Unlike the single-file overload, this deletes the whole option entity of each matching link,
    /// so all of its conditions go at once rather than one matching condition.
    /// </summary>
    public void DeleteRevitLinkedFiles(List<LinkedFile> RevitLinkedFiles, LinkedFile setValue) {
        SchemaDto schema = SchemaProvider.LinkedFileOptionConditionSchema();
        IEntityDao entity = EntityDao.EntityDaoFactory.CreateFromSchema(schema);
        foreach (var rf in RevitLinkedFiles) {
            // Every listed link whose type Id matches the given link has its option schema
            // entity removed.
            if (rf.RevitLinkType.Id == setValue.RevitLinkType.Id) {
                IElementDao element = ElementDaoFactory.Create(rf.RevitLinkType);
                element.DeleteEntity(SchemaProvider.LinkedFileOptionSchema());
            }
        }
    }

    /// <summary>
    /// Builds IFC conditions on the same option schema that Revit-link conditions use; the readers
    /// tell the two apart by the extension of NewFilePath. Conditions are grouped by link type Id.
    /// Each time an entry is handled, its type's entity is rewritten with every condition collected
    /// so far for that type. For example, two .ifc entries for link 101 leave one entity on 101
    /// holding both conditions. An entry whose new path lacks ".ifc" still deletes its link's
    /// stored entity.
    /// </summary>
    public void SaveIFCLinkedFiles(List<LinkedFile> IFCLinkedFiles) {
        Logger.LogDebug($"{nameof(DocumentSettingDao)}.{nameof(SaveIFCLinkedFiles)}");
        SchemaDto schema = SchemaProvider.LinkedFileOptionSchema();
        SchemaDto schemaCondition = SchemaProvider.LinkedFileOptionConditionSchema();

        var conditionsByType = new Dictionary<ElementId, IList<Entity>>();
        foreach (var ilf in IFCLinkedFiles) {
            IElementDao element = ElementDaoFactory.Create(ilf.RevitLinkType);
            
            if (element.GetEntity(schema).IsValid()) element.DeleteEntity(schema);
            
            // This is a case-sensitive substring test. GetIFCLinkedFiles reads back only paths
            // that end in ".ifc", so "m.ifc.bak" is written here but not listed there.
            if (ilf.NewFilePath.Contains(".ifc")) {
                IEntityDao entityCondition = EntityDao.EntityDaoFactory.CreateFromSchema(schemaCondition);
                entityCondition.Set<string>("Rule", ilf.Rules);
                entityCondition.Set<string>("FileAddress", ilf.OriginalFilePath);
                entityCondition.Set<string>("NewFileAddress", ilf.NewFilePath);

                // Each link type stores only its own conditions.
                if (!conditionsByType.TryGetValue(ilf.RevitLinkType.Id, out IList<Entity> conditions))
                    conditionsByType[ilf.RevitLinkType.Id] = conditions = new List<Entity>();
                conditions.Add((Entity)entityCondition.WrappedObject);
                
                IEntityDao entity = EntityDao.EntityDaoFactory.CreateFromSchema(schema);
                entity.Set<IList<Entity>>("Conditions", conditions);

                element.SetEntity(entity);
            }
        }
    }

    /// <summary>
    /// For each listed link this removes both the condition-schema entity and the option entity.
    /// Any Revit-link conditions stored under the same option schema go with them.
    /// </summary>
    public void DeleteIFCLinkedFiles(List<LinkedFile> IFCLinkedFiles) {
        
        Logger.LogDebug($"{nameof(DocumentSettingDao)}.{nameof(DeleteIFCLinkedFiles)}");
        SchemaDto schema = SchemaProvider.LinkedFileOptionSchema();
        SchemaDto schemaCondition = SchemaProvider.LinkedFileOptionConditionSchema();

        foreach (var ilfT in IFCLinkedFiles) {
            IElementDao element = ElementDaoFactory.Create(ilfT.RevitLinkType);
            element.DeleteEntity(schemaCondition);
            element.DeleteEntity(schema);
        }
    }

    /// <summary>
    /// Writes a condition for every CAD entry, with no extension or name check here.
    /// GetCADLinkedFiles later shows only conditions whose new path contains ".dwg" and whose
    /// original path contains the type name.
    /// </summary>
    public void SaveCADLinkedFiles(List<CADLinkedFile> CADLinkedFiles) {
        Logger.LogDebug($"{nameof(DocumentSettingDao)}.{nameof(SaveCADLinkedFiles)}");
        SchemaDto schema = SchemaProvider.LinkedFileOptionSchema();
        SchemaDto schemaCondition = SchemaProvider.LinkedFileOptionConditionSchema();

        IList<Entity> conditions = new List<Entity>();
        foreach (var clf in CADLinkedFiles) {
                IElementDao element = ElementDaoFactory.Create(clf.CADLinkType);
                if (element.GetEntity(schema).IsValid()) element.DeleteEntity(schema);

                IEntityDao entityCondition = EntityDao.EntityDaoFactory.CreateFromSchema(schemaCondition);
                entityCondition.Set<string>("Rule", clf.Rules);
                entityCondition.Set<string>("FileAddress", clf.OriginalFilePath);
                entityCondition.Set<string>("NewFileAddress", clf.NewFilePath);
                conditions.Add((Entity)entityCondition.WrappedObject);

                IEntityDao entity = EntityDao.EntityDaoFactory.CreateFromSchema(schema);
                entity.Set<IList<Entity>>("Conditions", conditions);

                element.SetEntity(entity);
        }
    }

    /// <summary>
    /// Same removal logic as the single-file DeleteRevitLinkedFiles, except that the search runs
    /// over CADLinkType elements.
    /// </summary>
    public void DeleteCADLinkedFiles(CADLinkedFile CADLinkedFiles) {
        Logger.LogDebug($"{nameof(DocumentSettingDao)}.{nameof(DeleteCADLinkedFiles)}");
        SchemaDto schema = SchemaProvider.LinkedFileOptionSchema();
        SchemaDto schemaCondition = SchemaProvider.LinkedFileOptionConditionSchema();
        FilteredElementCollector col = new FilteredElementCollector(doc).OfClass(typeof(CADLinkType));
        
       foreach (Element ele in col) {
            if (ele.Id == CADLinkedFiles.CADLinkType.Id) {
                IElementDao element = ElementDaoFactory.Create(ele);
                IEntityDao entity = element.GetEntity(schema);
                if (entity.IsValid()) {
                    IList<Entity> conditions = 
                        entity.Get<IList<Entity>>("Conditions");
                    
                    // A link with exactly one stored condition loses its whole entity, even if
                    // that condition differs from the given values.
                    if (conditions.Count == 1) element.DeleteEntity(schema);
                    
                    else {
                        foreach (var cond in conditions) {
                            IEntityDao tempEntity = EntityDao.EntityDaoFactory.CreateFromEntity(cond);
                            if (((CADLinkedFiles.Rules ?? "") == (tempEntity.Get<string>(FieldFactory.CreateField(SchemaProvider.LinkedFileOptionConditionSchema(), "Rule")) ?? "")) &&
                                ((CADLinkedFiles.OriginalFilePath ?? "") == (tempEntity.Get<string>(FieldFactory.CreateField(SchemaProvider.LinkedFileOptionConditionSchema(), "FileAddress")) ?? "")) &&
                                ((CADLinkedFiles.NewFilePath ?? "") == (tempEntity.Get<string>(FieldFactory.CreateField(SchemaProvider.LinkedFileOptionConditionSchema(), "NewFileAddress")) ?? ""))) {
                                tempEntity.Clear("Rule");
                                tempEntity.Clear("FileAddress");
                                tempEntity.Clear("NewFileAddress");

                                // The loop breaks right after the list changes, so at most one
                                // condition is removed per call.
                                conditions.Remove((Entity)tempEntity.WrappedObject);
                                entity.Set<IList<Entity>>("Conditions", conditions);
                                ElementDaoFactory.Create(CADLinkedFiles.CADLinkType).SetEntity(entity);
                                break;
                            }
                        }
                    }
                }
            }
        }
    }
    
    /// <summary>
    /// Each wall type is fetched again from the document by Id before its entity is replaced. A new
    /// entity is written only when the project-level option is checked and the mode is zero or
    /// more. For example, unchecked, or a mode of -1, leaves the wall type with no stored mode,
    /// because the old entity was already deleted.
    /// </summary>
    public void SaveWallTypeIntAutoDimWallModes(List<WallTypeModel> wts) {
        Logger.LogDebug($"{nameof(DocumentSettingDao)}.{nameof(SaveWallTypeIntAutoDimWallModes)}");
        SchemaDto schema = SchemaProvider.IntAutoDimWallModeSchema();

        foreach (var wt in wts) {
            WallType wallType = doc.GetElement(wt.WallType.Id) as WallType;
            IElementDao element = ElementDaoFactory.Create(wallType);

            if (element.GetEntity(schema).IsValid()) element.DeleteEntity(schema);
            if (wt.IsCheckedProjectLevel && wt.IntAutoDimWallMode.Value >= 0) {
                IEntityDao entity = EntityDao.EntityDaoFactory.CreateFromSchema(schema);
                entity.Set<int>("Value", wt.IntAutoDimWallMode.Value);
            
                element.SetEntity(entity);
            }
        }
    }
    
    /// <summary>
    /// Lists non-template plan views that carry neither master-set entity. With ForEdit true, every
    /// such plan is returned so it can be toggled. With ForEdit false, only plans that hold a
    /// solve-view entity are returned. Results are ordered by ViewTitle.
    /// </summary>
    public IList<ViewModel> GetSolveViews(bool ForEdit) {
        Logger.LogDebug($"{nameof(DocumentSettingDao)}.{nameof(GetSolveViews)}");
        List<ViewModel> vms = new List<ViewModel>();
        SchemaDto schema = SchemaProvider.MasterSetViewSchema();
        FilteredElementCollector col = new FilteredElementCollector(doc)
            .OfClass(typeof(ViewPlan)).WhereElementIsNotElementType();

        foreach (View view in col) {
            IElementDao element = ElementDaoFactory.Create(view);
            IEntityDao schemaEntity = element.GetEntity(schema);
            // The _Old master-set schema is checked as a fallback, so a view carrying either
            // marker is excluded.
            if (!schemaEntity.IsValid()) {
                SchemaDto oldSchema = SchemaProvider.MasterSetViewSchema_Old();
                schemaEntity = element.GetEntity(oldSchema);
            }

            if (view.IsTemplate || schemaEntity.IsValid()) continue;
            // The solve-view schema is built per element from the ElementDao, which is why the
            // cast is needed.
            IEntityDao vmEntity = element.GetEntity(SchemaProvider.SolveViewSchema((ElementDao)element));

            if (!ForEdit && !vmEntity.IsValid()) continue;
            ViewModel vm = new ViewModel(view);
            vms.Add(vm);
        }

        vms = vms.OrderBy(vm => vm.ViewTitle).ToList();
        return vms;
    }
    
    /// <summary>
    /// Same selection as GetSolveViews, applied to ViewSection instances instead of ViewPlan.
    /// </summary>
    public IList<ViewModel> GetSolveElevationViews(bool ForEdit) {
        Logger.LogDebug($"{nameof(DocumentSettingDao)}.{nameof(GetSolveElevationViews)}");
        List<ViewModel> vms = new List<ViewModel>();
        SchemaDto schema = SchemaProvider.MasterSetViewSchema();
        FilteredElementCollector col = new FilteredElementCollector(doc)
            .OfClass(typeof(ViewSection)).WhereElementIsNotElementType();

        foreach (View view in col) {
            IElementDao element = ElementDaoFactory.Create(view);
            IEntityDao schemaEntity = element.GetEntity(schema);
            if (!schemaEntity.IsValid()) {
                SchemaDto oldSchema = SchemaProvider.MasterSetViewSchema_Old();
                schemaEntity = element.GetEntity(oldSchema);
            }

            if (view.IsTemplate || schemaEntity.IsValid()) continue;
            IEntityDao vmEntity = element.GetEntity(SchemaProvider.SolveViewSchema((ElementDao)element));

            if (!ForEdit && !vmEntity.IsValid()) continue;
            ViewModel vm = new ViewModel(view);
            vms.Add(vm);
        }

        vms = vms.OrderBy(vm => vm.ViewTitle).ToList();
        return vms;
    }

    /// <summary>
    /// Lists views and sheets (both categories are joined with an OR filter) that are not templates
    /// and have no master-set marker. When ForEdit is false, the list is narrowed to those holding
    /// an export-view entity.
    /// </summary>
    public IList<ViewModel> GetExportViews(bool ForEdit) {
        Logger.LogDebug($"{nameof(DocumentSettingDao)}.{nameof(GetExportViews)}");
        List<ViewModel> vms = new List<ViewModel>();
        SchemaDto schema = SchemaProvider.MasterSetViewSchema();
        FilteredElementCollector col = new FilteredElementCollector(doc).WhereElementIsNotElementType();
        List<ElementFilter> filters = new List<ElementFilter>();
        
        filters.Add(new ElementCategoryFilter(BuiltInCategory.OST_Views));
        filters.Add(new ElementCategoryFilter(BuiltInCategory.OST_Sheets));
        
        // WherePasses narrows this collector in place, which is why its return value is not
        // reassigned.
        col.WherePasses(new LogicalOrFilter(filters));

        foreach (View view in col) {
            IElementDao element = ElementDaoFactory.Create(view);
            IEntityDao schemaEntity = element.GetEntity(schema);
            if (!schemaEntity.IsValid())
            {
                SchemaDto oldSchema = SchemaProvider.MasterSetViewSchema_Old();
                schemaEntity = element.GetEntity(oldSchema);
            }

            if (view.IsTemplate || schemaEntity.IsValid()) continue;
            IEntityDao vmEntity = element.GetEntity(SchemaProvider.ExportViewSchema((ElementDao)element));

            if (!ForEdit && !vmEntity.IsValid()) continue;
            ViewModel vm = new ViewModel(view);
            vms.Add(vm);
        }

        vms = vms.OrderBy(vm => vm.ViewTitle).ToList();
        return vms;
    }

    /// <summary>
    /// Returns every non-template 3D view without a master-set marker, with no ForEdit filtering.
    /// ExportFBX and ExportIFC are set from the presence of their entities, which is the state
    /// SaveExport3DViews writes.
    /// </summary>
    public IList<ViewModel> GetExport3DViews() {
        Logger.LogDebug($"{nameof(DocumentSettingDao)}.{nameof(GetExport3DViews)}");
        List<ViewModel> vms = new List<ViewModel>();
        SchemaDto schema = SchemaProvider.MasterSetViewSchema();
        FilteredElementCollector col = new FilteredElementCollector(doc).WhereElementIsNotElementType();
        List<ElementFilter> filters = new List<ElementFilter>();

        filters.Add(new ElementClassFilter(typeof(View3D)));
        col.WherePasses(new LogicalOrFilter(filters));

        foreach (View view in col) {
            IElementDao element = ElementDaoFactory.Create(view);
            IEntityDao schemaEntity = element.GetEntity(schema);
            if (!schemaEntity.IsValid())
            {
                SchemaDto oldSchema = SchemaProvider.MasterSetViewSchema_Old();
                schemaEntity = element.GetEntity(oldSchema);
            }
            if (view.IsTemplate || schemaEntity.IsValid()) continue;

            ViewModel vm = new ViewModel(view);
            if (element.GetEntity(SchemaProvider.ExportFBXViewSchema((ElementDao)element)).IsValid())
                vm.ExportFBX = true;
            if (element.GetEntity(SchemaProvider.ExportIFCViewSchema((ElementDao)element)).IsValid())
                vm.ExportIFC = true;

            vms.Add(vm);
        }

        vms = vms.OrderBy(vm => vm.ViewTitle).ToList();
        return vms;
    }

    /// <summary>
    /// Returns only sheet sets that hold a sheet set entity, each with IsChecked set to true,
    /// ordered by sheet set name. An unset or invalid PDF settings Id gives a placeholder model
    /// named "(Choose a PDF Export)" instead of a lookup.
    /// </summary>
    public IList<LotJobSheetSet> GetFilteredLotJobSheetSets() {
        Logger.LogDebug($"{nameof(DocumentSettingDao)}.{nameof(GetFilteredLotJobSheetSets)}");
        List<LotJobSheetSet> ljss = new List<LotJobSheetSet>();
        SchemaDto schema = SchemaProvider.LotJobSheetSetSchema();
        FilteredElementCollector col = new FilteredElementCollector(doc)
            .OfClass(typeof(ViewSheetSet)).WhereElementIsNotElementType();

        foreach (ViewSheetSet sheetSet in col) {
            LotJobSheetSet ljssTemp = new LotJobSheetSet(sheetSet);
            IElementDao element = ElementDaoFactory.Create(sheetSet);
            IEntityDao entity = element.GetEntity(schema);

            if (!entity.IsValid()) continue;
            
            ljssTemp.IsChecked = true;
            ljssTemp.Rule = entity.Get<string>(FieldFactory.CreateField(schema, "Rule"));
            
            ElementId ExportPDFSettingsId = entity.Get<ElementId>(FieldFactory.CreateField(schema, "ExportPDFSettings"));
            // This placeholder branch adds the entry and skips the document lookup below.
            if (ExportPDFSettingsId == ElementId.InvalidElementId) {
                ExportPDFSettingsModel tempExportPDFSettingsModel = new ExportPDFSettingsModel();
                tempExportPDFSettingsModel.Name = "(Choose a PDF Export)";
                ljssTemp.ExportPDFSettingsModel = tempExportPDFSettingsModel;
                ljss.Add(ljssTemp);
                continue;
            }
            ExportPDFSettings propExport = doc.GetElement(ExportPDFSettingsId) as ExportPDFSettings;
            ljssTemp.ExportPDFSettingsModel = new ExportPDFSettingsModel(propExport);
            ljss.Add(ljssTemp);
        }

        ljss = ljss.OrderBy(ljssTemp => ljssTemp.ViewSheetSet.Name).ToList();
        return ljss;
    }

    /// <summary>
    /// Builds the same list as GetFilteredLotJobSheetSets, but leaves IsChecked untouched and
    /// writes trace logs for each sheet set, its stored Rule and PDF settings Id, and the resulting
    /// model name.
    /// </summary>
    public IList<LotJobSheetSet> GetLotJobSheetSets() {
        Logger.LogDebug($"{nameof(DocumentSettingDao)}.{nameof(GetLotJobSheetSets)}");
        List<LotJobSheetSet> ljss = new List<LotJobSheetSet>();
        SchemaDto schema = SchemaProvider.LotJobSheetSetSchema();
        FilteredElementCollector col = new FilteredElementCollector(doc)
            .OfClass(typeof(ViewSheetSet)).WhereElementIsNotElementType();

        foreach (ViewSheetSet sheetSet in col) {
            LotJobSheetSet ljssTemp = new LotJobSheetSet(sheetSet);
            IElementDao element = ElementDaoFactory.Create(sheetSet);
            IEntityDao entity = element.GetEntity(schema);

             Logger.LogTrace(
                "Checking LotJobSheetSet", 
                new() {{"ViewSheetSetModel Name", ljssTemp.ViewSheetSetModel.Name}, { "ent is valid", entity.IsValid().ToString() }});
            
            if (!entity.IsValid()) continue;
            ljssTemp.Rule = entity.Get<string>(FieldFactory.CreateField(schema, "Rule"));
            
            ElementId ExportPDFSettingsId = entity.Get<ElementId>(FieldFactory.CreateField(schema, "ExportPDFSettings"));
            Logger.LogTrace(
                "Checking Entity Schema LotJobSheetSet", 
                new() {
                    {"LotJobSheetSet Rule", ljssTemp.Rule},
                    {"ExportPDFSettings Id", (ExportPDFSettingsId == null ? "Invalid Element Id" : ExportPDFSettingsId.Value.ToString())}
                });
            
            // A stored Id is resolved through the document. Without one, the same "(Choose a PDF
            // Export)" placeholder as the filtered getter is used.
            if (ExportPDFSettingsId != ElementId.InvalidElementId) {
                ExportPDFSettings propExport = doc.GetElement(ExportPDFSettingsId) as ExportPDFSettings;
                ljssTemp.ExportPDFSettingsModel = new ExportPDFSettingsModel(propExport);
            }
            else {
                ExportPDFSettingsModel tempExportPDFSettingsModel = new ExportPDFSettingsModel();
                tempExportPDFSettingsModel.Name = "(Choose a PDF Export)";
                ljssTemp.ExportPDFSettingsModel = tempExportPDFSettingsModel;
            }
            ljss.Add(ljssTemp);
            
            Logger.LogTrace(
                "Checking ExportPDFSettingsModel", 
                new() {{"ExportPDFSettingsModel Name", ljssTemp.ExportPDFSettingsModel.Name}});
        }

        ljss = ljss.OrderBy(ljssTemp => ljssTemp.ViewSheetSet.Name).ToList();
        return ljss;
    }

    /// <summary>
    /// Returns one LinkedFile per stored condition on each Revit link type, ordered by link type
    /// name. A condition is kept only when its new path contains ".rvt" or ".RVT" and its original
    /// path contains the link's name. This is what separates Revit conditions from IFC ones in the
    /// shared schema. For example, ".Rvt" in mixed case is not kept.
    /// </summary>
    public IList<LinkedFile> GetRevitLinkedFiles() {
        Logger.LogDebug($"{nameof(DocumentSettingDao)}.{nameof(GetRevitLinkedFiles)}");
        List<LinkedFile> rlfs = new List<LinkedFile>();
        SchemaDto schema = SchemaProvider.LinkedFileOptionSchema();
        SchemaDto schemaCondition = SchemaProvider.LinkedFileOptionConditionSchema();
        FilteredElementCollector col = new FilteredElementCollector(doc)
            .OfCategory(BuiltInCategory.OST_RvtLinks).OfClass(typeof(RevitLinkType));

        foreach (RevitLinkType revitLink in col) {
            LinkedFile rltTemp = new LinkedFile(revitLink);
            IElementDao element = ElementDaoFactory.Create(revitLink);
            IEntityDao entity = element.GetEntity(schema);

            if (!entity.IsValid()) continue;
            
            IList<Entity> conditions = entity.Get<IList<Entity>>("Conditions");

            // Each condition gets its own LinkedFile, so one link type can appear several times in
            // the result.
            foreach (var cond in conditions) {
                LinkedFile rltTemp2 = new LinkedFile(revitLink);
                IEntityDao tempEntity = EntityDao.EntityDaoFactory.CreateFromEntity(cond);
                rltTemp2.Rules = tempEntity.Get<string>("Rule");
                rltTemp2.OriginalFilePath = tempEntity.Get<string>("FileAddress");
                rltTemp2.NewFilePath = tempEntity.Get<string>("NewFileAddress");
                
                if ((rltTemp2.NewFilePath.Contains(".rvt") ||
                    rltTemp2.NewFilePath.Contains(".RVT")) && rltTemp2.OriginalFilePath.Contains(revitLink.Name))
                    rlfs.Add(rltTemp2);
            }
        }

        rlfs = rlfs.OrderBy(rltTemp => rltTemp.RevitLinkType.Name).ToList();
        return rlfs;
    }

    /// <summary>
    /// Reads the same option entities as GetRevitLinkedFiles but keeps only IFC conditions. No
    /// check is made against the link's name.
    /// </summary>
    public IList<LinkedFile> GetIFCLinkedFiles() {
        Logger.LogDebug($"{nameof(DocumentSettingDao)}.{nameof(GetIFCLinkedFiles)}");
        List<LinkedFile> rlfs = new List<LinkedFile>();
        SchemaDto schema = SchemaProvider.LinkedFileOptionSchema();
        SchemaDto schemaCondition = SchemaProvider.LinkedFileOptionConditionSchema();
        FilteredElementCollector col = new FilteredElementCollector(doc)
            .OfCategory(BuiltInCategory.OST_RvtLinks).OfClass(typeof(RevitLinkType));

        foreach (RevitLinkType revitLink in col) {
            LinkedFile rltTemp = new LinkedFile(revitLink);
            IElementDao element = ElementDaoFactory.Create(revitLink);
            IEntityDao entity = element.GetEntity(schema);

            if (!entity.IsValid()) continue;
            
            IList<Entity> conditions = 
                entity.Get<IList<Entity>>("Conditions");

            foreach (var cond in conditions) {
                LinkedFile rltTemp2 = new LinkedFile(revitLink);
                IEntityDao tempEntity = EntityDao.EntityDaoFactory.CreateFromEntity(cond);
                rltTemp2.Rules = tempEntity.Get<string>("Rule");
                rltTemp2.OriginalFilePath = tempEntity.Get<string>("FileAddress");
                rltTemp2.NewFilePath = tempEntity.Get<string>("NewFileAddress");

                // LikeString with "*.ifc" and a binary compare matches only paths that end in
                // lowercase ".ifc". For example, "model.ifc" passes, while "model.IFC" and
                // "model.ifc.bak" do not.
                if (LikeOperator.LikeString(rltTemp2.NewFilePath, "*.ifc", Microsoft.VisualBasic.CompareMethod.Binary))
                    rlfs.Add(rltTemp2);
            }
        }

        rlfs = rlfs.OrderBy(rltTemp => rltTemp.RevitLinkType.Name).ToList();
        return rlfs;
    }

    /// <summary>
    /// Returns one CADLinkedFile per stored condition on each CAD link type, ordered by type name.
    /// </summary>
    public IList<CADLinkedFile> GetCADLinkedFiles() {
        Logger.LogDebug($"{nameof(DocumentSettingDao)}.{nameof(GetCADLinkedFiles)}");
        List<CADLinkedFile> clfs = new List<CADLinkedFile>();
        SchemaDto schema = SchemaProvider.LinkedFileOptionSchema();
        SchemaDto schemaCondition = SchemaProvider.LinkedFileOptionConditionSchema();
        FilteredElementCollector col = new FilteredElementCollector(doc)
            .OfClass(typeof(CADLinkType));

        foreach (CADLinkType cadLink in col) {
            CADLinkedFile cltTemp = new CADLinkedFile(cadLink);
            IElementDao element = ElementDaoFactory.Create(cadLink);
            IEntityDao entity = element.GetEntity(schema);

            if (!entity.IsValid()) continue;
            IList<Entity> conditions = entity.Get<IList<Entity>>("Conditions");

            foreach (var cond in conditions) {
                CADLinkedFile cltTemp2 = new CADLinkedFile(cadLink);
                IEntityDao tempEntity = EntityDao.EntityDaoFactory.CreateFromEntity(cond);
                cltTemp2.Rules = tempEntity.Get<string>("Rule");
                cltTemp2.OriginalFilePath = tempEntity.Get<string>("FileAddress");
                cltTemp2.NewFilePath = tempEntity.Get<string>("NewFileAddress");
                // A condition is kept only when its new path contains ".dwg" (case-sensitive) and
                // its original path contains the CAD type's name.
                if (cltTemp2.NewFilePath.Contains(".dwg") && cltTemp2.OriginalFilePath.Contains(cadLink.Name))
                    clfs.Add(cltTemp2);
            }
        }

        clfs = clfs.OrderBy(cltTemp => cltTemp.CADLinkType.Name).ToList();
        return clfs;
    }

    /// <summary>
    /// Returns every basic wall type ordered by name; wall types of any other WallKind are skipped.
    /// The stored dimension mode is not read here.
    /// </summary>
    public IList<WallTypeModel> GetWallTypes() {
        Logger.LogDebug($"{nameof(DocumentSettingDao)}.{nameof(GetWallTypes)}");
        List<WallTypeModel> wtms = new List<WallTypeModel>();
        FilteredElementCollector col = new FilteredElementCollector(doc)
            .OfClass(typeof(WallType));

        foreach (WallType wallType in col) {
            if (wallType.Kind != WallKind.Basic) continue;
            wtms.Add(new WallTypeModel(wallType));
        }

        wtms = wtms.OrderBy(wtm => wtm.WallType.Name).ToList();
        return wtms;
    }
}
