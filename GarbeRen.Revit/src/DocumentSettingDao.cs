/*
 * Stores and reads per-document settings as Revit extensible storage entities on views, view sheet
 * sets, Revit and CAD link types, and wall types. All access goes through IElementDao and
 * IEntityDao wrappers, using schemas from SchemaProvider. Save methods usually delete an element's
 * existing entity for a schema and attach a newly built one, so each call replaces the stored data
 * rather than merging it. Get methods walk the captured document with FilteredElementCollector,
 * turn valid entities into model objects, and return them sorted by name or title. Revit, IFC and
 * CAD link settings share one option schema whose "Conditions" field is a list of condition
 * entities, and the read methods separate them with path and name tests. Revit allows entity
 * writes and deletes only inside an open transaction, and no method here starts one.
 */
using Autodesk.Revit.DB;
using Autodesk.Revit.DB.ExtensibleStorage;
using GarbeRen.DataIsolation;
using GarbeRen.DataIsolation.DTOs;
using GarbeRen.DataIsolation.Interfaces;
using GarbeRen.Logging;
using GarbeRen.Revit.Models;
using System.Collections.Generic;
using System.Linq;

namespace GarbeRen.Revit;

/// <summary>
/// Every collector and GetElement call uses the document passed to the primary constructor. Element
/// DAOs are created fresh through ElementDaoFactory inside each call, so no other state carries
/// over between calls.
/// </summary>
public class DocumentSettingDao(Document doc) : IDocumentSettingDao
{
    // Saving get data
    public void SaveExport3DViews(List<ViewModel> Export3DViews)
    {
        Logger.LogDebug($"{nameof(DocumentSettingDao)}.{nameof(SaveExport3DViews)}");

        // Each view's FBX and IFC flags are stored only as the presence of a marker entity. A true
        // flag adds an empty entity from the matching schema when no valid one exists; any other
        // value removes an existing one. GetExport3DViews reads the same markers back.
        foreach (ViewModel ViewModel in Export3DViews)
        {
            IElementDao ViewElementDao = ElementDaoFactory.Create(ViewModel.View);

            // Checking validity before SetEntity leaves a view that already has the marker
            // untouched instead of replacing its entity.
            if (ViewModel.ExportFBX == true)
            {
                if (!ViewElementDao.GetEntity(SchemaProvider.ExportFBXViewSchema((ElementDao)ViewElementDao)).IsValid())
                {
                    IEntityDao Ent = GarbeRen.DataIsolation.EntityDao.EntityDaoFactory.CreateFromSchema(SchemaProvider.ExportFBXViewSchema((ElementDao)ViewElementDao));
                    ViewElementDao.SetEntity(Ent);
                }

            }
            else
            {
                // The delete runs only when a valid marker exists, so views that never had one are
                // left alone.
                if (ViewElementDao.GetEntity(SchemaProvider.ExportFBXViewSchema((ElementDao)ViewElementDao)).IsValid())
                    ViewElementDao.DeleteEntity(SchemaProvider.ExportFBXViewSchema((ElementDao)ViewElementDao));
            }

            if (ViewModel.ExportIFC == true)
            {
                if (!ViewElementDao.GetEntity(SchemaProvider.ExportIFCViewSchema((ElementDao)ViewElementDao)).IsValid())
                {
                    IEntityDao Ent = GarbeRen.DataIsolation.EntityDao.EntityDaoFactory.CreateFromSchema(SchemaProvider.ExportIFCViewSchema((ElementDao)ViewElementDao));
                    ViewElementDao.SetEntity(Ent);
                }

            }
            else
            {
                if (ViewElementDao.GetEntity(SchemaProvider.ExportIFCViewSchema((ElementDao)ViewElementDao)).IsValid())
                    ViewElementDao.DeleteEntity(SchemaProvider.ExportIFCViewSchema((ElementDao)ViewElementDao));
            }
        }
    }

    /// <summary>
    /// Each sheet set's entity is replaced outright. The old one is deleted, and a new one gets the
    /// Rule string plus, when a PDF settings element is chosen, that element's Id under
    /// ExportPDFSettings. The schema is fetched once before the loop because every sheet set uses
    /// the same one.
    /// </summary>
    public void SaveLotJobSheetSets(List<LotJobSheetSet> LotJobSheetSets)
    {
        Logger.LogDebug($"{nameof(DocumentSettingDao)}.{nameof(SaveLotJobSheetSets)}");

        SchemaDto sd = SchemaProvider.LotJobSheetSetSchema();
        foreach (LotJobSheetSet LotJobSheetSet in LotJobSheetSets)
        {
            IElementDao SheetSetDao = ElementDaoFactory.Create(LotJobSheetSet.ViewSheetSet);

            if (SheetSetDao.GetEntity(sd).IsValid())
                SheetSetDao.DeleteEntity(sd);

            IEntityDao Ent = GarbeRen.DataIsolation.EntityDao.EntityDaoFactory.CreateFromSchema(sd);
            Ent.Set<string>("Rule", LotJobSheetSet.Rule);
            // With no PDF settings element the ExportPDFSettings field is left unset. The Get
            // methods turn an InvalidElementId read from it into the "(Choose a PDF Export)"
            // placeholder model.
            if (LotJobSheetSet.ExportPDFSettingsModel.ExportPDFSettings != null)
                Ent.Set<ElementId>("ExportPDFSettings", LotJobSheetSet.ExportPDFSettingsModel.ExportPDFSettings.Id);

            SheetSetDao.SetEntity(Ent);
        }
    }

    /// <summary>
    /// Removes the sheet-set entity from every listed sheet set without first checking whether one
    /// exists.
    /// </summary>
    public void DeleteLotJobSheetSets(List<LotJobSheetSet> LotJobSheetSets)
    {
        Logger.LogDebug($"{nameof(DocumentSettingDao)}.{nameof(DeleteLotJobSheetSets)}");
        SchemaDto sd = SchemaProvider.LotJobSheetSetSchema();
        foreach (LotJobSheetSet LotJobSheetSet in LotJobSheetSets)
        {
            IElementDao SheetSetDao = ElementDaoFactory.Create(LotJobSheetSet.ViewSheetSet);
            SheetSetDao.DeleteEntity(sd);
        }
    }

    /// <summary>
    /// Only entries whose ViewSheetSet Id equals setValue's lose their entity. For a list of three
    /// sheet sets where one matches, exactly one DeleteEntity call runs. This overload writes no
    /// debug log line.
    /// </summary>
    public void DeleteLotJobSheetSets(List<LotJobSheetSet> LotJobSheetSets, LotJobSheetSet setValue)
    {
        SchemaDto sd = SchemaProvider.LotJobSheetSetSchema();
        IEntityDao Ent = GarbeRen.DataIsolation.EntityDao.EntityDaoFactory.CreateFromSchema(sd);
        foreach (LotJobSheetSet LotJobSheetSet in LotJobSheetSets)
        {
            if (LotJobSheetSet.ViewSheetSet.Id == setValue.ViewSheetSet.Id)
            {
                IElementDao SheetSetDao = ElementDaoFactory.Create(LotJobSheetSet.ViewSheetSet);
                SheetSetDao.DeleteEntity(sd);
            }
        }
    }

    /// <summary>
    /// For each link type, the existing option entity is deleted. A condition entity is then built
    /// from Rules, OriginalFilePath and NewFilePath, and an option entity whose Conditions field
    /// holds the collected list is attached.
    /// </summary>
    public void SaveRevitLinkedFiles(List<LinkedFile> RevitLinkedFiles)
    {
        Logger.LogDebug($"{nameof(DocumentSettingDao)}.{nameof(SaveRevitLinkedFiles)}");
        SchemaDto sd = SchemaProvider.LinkedFileOptionSchema();
        SchemaDto cond_sd = SchemaProvider.LinkedFileOptionConditionSchema();

        IList<Entity> Ents = new List<Entity>();

        int linkedFileCount = 0;

        foreach (LinkedFile RevitLinkedFile in RevitLinkedFiles)
        {
            // A LinkedFile with no link type is skipped entirely, so nothing is deleted or written
            // for it.
            if (RevitLinkedFile.RevitLinkType == null)
            {
                continue;
            }
            IElementDao LinkedFileTypeDao = ElementDaoFactory.Create(RevitLinkedFile.RevitLinkType);

            if (LinkedFileTypeDao.GetEntity(sd).IsValid())
                LinkedFileTypeDao.DeleteEntity(sd);


            IEntityDao CondEnt = GarbeRen.DataIsolation.EntityDao.EntityDaoFactory.CreateFromSchema(cond_sd);
            CondEnt.Set<string>("Rule", RevitLinkedFile.Rules);
            CondEnt.Set<string>("FileAddress", RevitLinkedFile.OriginalFilePath);
            CondEnt.Set<string>("NewFileAddress", RevitLinkedFile.NewFilePath);

            // The condition joins the written list only when the original path contains the link
            // type's name, the same test GetRevitLinkedFiles applies on read. For a type named
            // "Site.rvt" and an original path "C:\in\Site.rvt" it is kept; with "C:\in\Other.rvt"
            // it is left out.
            if (RevitLinkedFile.OriginalFilePath.Contains(RevitLinkedFile.RevitLinkType.Name))
            {
                IEntityDao resetEnt = GarbeRen.DataIsolation.EntityDao.EntityDaoFactory.CreateFromDao(CondEnt);
                Ents.Add((Entity)resetEnt.WrappedObject);
            }

            IEntityDao Ent = GarbeRen.DataIsolation.EntityDao.EntityDaoFactory.CreateFromSchema(sd);
            Ent.Set<IList<Entity>>("Conditions", Ents);

            LinkedFileTypeDao.SetEntity(Ent);
        }
    }

    /// <summary>
    /// Finds the link type element by Id among elements of the Revit links category. It then
    /// removes the stored condition whose Rule, FileAddress and NewFileAddress all equal those of
    /// the given LinkedFile.
    /// </summary>
    public void DeleteRevitLinkedFiles(LinkedFile RevitLinkedFiles)
    {
        Logger.LogDebug($"{nameof(DocumentSettingDao)}.{nameof(DeleteRevitLinkedFiles)}");
        SchemaDto sd = SchemaProvider.LinkedFileOptionSchema();
        SchemaDto cond_sd = SchemaProvider.LinkedFileOptionConditionSchema();

        FilteredElementCollector RevitLinkTypeCollector;
        RevitLinkTypeCollector = new FilteredElementCollector(doc);
        RevitLinkTypeCollector.OfCategory(BuiltInCategory.OST_RvtLinks);

        foreach (Element e in RevitLinkTypeCollector)
        {
            // The comparison uses the argument's RevitLinkType Id, so among the category's
            // elements only that type element matches.
            if (e.Id == RevitLinkedFiles.RevitLinkType.Id)
            {
                IElementDao LinkedFileTypeDao = ElementDaoFactory.Create(e);
                IEntityDao Ent = LinkedFileTypeDao.GetEntity(sd);
                if (Ent.IsValid())
                {
                    IList<Entity> conds = Ent.Get<IList<Entity>>("Conditions");
                    // With exactly one stored condition, the whole option entity is deleted
                    // without comparing any fields. With three conditions, only the matching one
                    // is removed and the other two are written back.
                    if (conds.Count == 1)
                        LinkedFileTypeDao.DeleteEntity(sd);
                    else
                    {
                        foreach (Entity condEnt in conds)
                        {
                            IEntityDao cond = GarbeRen.DataIsolation.EntityDao.EntityDaoFactory.CreateFromEntity(condEnt);
                            // All three strings must be equal under C# string ==, which is
                            // ordinal. A path differing only in letter case therefore leaves the
                            // condition in place.
                            if (RevitLinkedFiles.Rules == cond.Get<string>(FieldFactory.CreateField(SchemaProvider.LinkedFileOptionConditionSchema(), "Rule"))
                                && RevitLinkedFiles.OriginalFilePath == cond.Get<string>(FieldFactory.CreateField(SchemaProvider.LinkedFileOptionConditionSchema(), "FileAddress"))
                                && RevitLinkedFiles.NewFilePath == cond.Get<string>(FieldFactory.CreateField(SchemaProvider.LinkedFileOptionConditionSchema(), "NewFileAddress")))
                            {
                                // The matched condition's fields are cleared and it is taken out
                                // of the list. The shorter list is then stored back on the option
                                // entity, which is reattached to the link type.
                                cond.Clear("Rule");
                                cond.Clear("FileAddress");
                                cond.Clear("NewFileAddress");
                                conds.Remove(condEnt);
                                Ent.Set<IList<Entity>>("Conditions", conds);
                                ElementDaoFactory.Create(RevitLinkedFiles.RevitLinkType).SetEntity(Ent);
                                // Leaving the loop right after Remove means the changed list is
                                // not enumerated again. It also means at most one condition is
                                // removed per call, even when duplicates exist.
                                break;
                            }
                        }
                    }
                }
            }
        }
    }

    /// <summary>
    /// Deletes the whole option entity from every listed link type whose Id equals setValue's,
    /// dropping all of its conditions at once rather than a single one.
    /// </summary>
    public void DeleteRevitLinkedFiles(List<LinkedFile> RevitLinkedFiles, LinkedFile setValue)
    {
        SchemaDto cond_sd = SchemaProvider.LinkedFileOptionConditionSchema();
        IEntityDao cond = GarbeRen.DataIsolation.EntityDao.EntityDaoFactory.CreateFromSchema(cond_sd);

        foreach (LinkedFile revitLinkedFile in RevitLinkedFiles)
        {
            if (revitLinkedFile.RevitLinkType.Id == setValue.RevitLinkType.Id)
            {
                ElementDaoFactory.Create(revitLinkedFile.RevitLinkType).DeleteEntity(SchemaProvider.LinkedFileOptionSchema());
            }
        }
    }

    /// <summary>
    /// Every entry first deletes its type's option entity. Only entries whose new path contains
    /// ".ifc" rebuild it, using the list gathered so far for that type in EntsByType. As a result,
    /// several IFC entries for one link type end up in one entity that lists all of them.
    /// </summary>
    public void SaveIFCLinkedFiles(List<LinkedFile> IFCLinkedFiles)
    {
        Logger.LogDebug($"{nameof(DocumentSettingDao)}.{nameof(SaveIFCLinkedFiles)}");

        SchemaDto sd = SchemaProvider.LinkedFileOptionSchema();
        SchemaDto cond_sd = SchemaProvider.LinkedFileOptionConditionSchema();

        IList<Entity> Ents = new List<Entity>();
        Dictionary<ElementId, IList<Entity>> EntsByType = new Dictionary<ElementId, IList<Entity>>();

        int linkedFileCount = 0;

        foreach (LinkedFile linkedFile in IFCLinkedFiles)
        {
            IElementDao LinkedFileTypeDao = ElementDaoFactory.Create(linkedFile.RevitLinkType);

            if (LinkedFileTypeDao.GetEntity(sd).IsValid())
                LinkedFileTypeDao.DeleteEntity(sd);

            // Contains(".ifc") is a case-sensitive substring test, so "model.IFC" is skipped here.
            // GetIFCLinkedFiles reads back with a stricter pattern that requires the path to end
            // in ".ifc".
            if (linkedFile.NewFilePath.Contains(".ifc"))
            {
                IEntityDao CondEnt = GarbeRen.DataIsolation.EntityDao.EntityDaoFactory.CreateFromSchema(cond_sd);
                CondEnt.Set<string>("Rule", linkedFile.Rules);
                CondEnt.Set<string>("FileAddress", linkedFile.OriginalFilePath);
                CondEnt.Set<string>("NewFileAddress", linkedFile.NewFilePath);

                // TryGetValue reuses the list already started for this type Id. The first IFC
                // entry for a type creates a new list and registers it.
                if (!EntsByType.TryGetValue(linkedFile.RevitLinkType.Id, out Ents))
                {
                    Ents = new List<Entity>();
                    EntsByType[linkedFile.RevitLinkType.Id] = Ents;
                }
                Ents.Add((Entity)CondEnt.WrappedObject);

                IEntityDao Ent = GarbeRen.DataIsolation.EntityDao.EntityDaoFactory.CreateFromSchema(sd);
                Ent.Set<IList<Entity>>("Conditions", Ents);

                LinkedFileTypeDao.SetEntity(Ent);
            }
        }
    }

    /// <summary>
    /// Removes both the condition-schema entity and the option-schema entity from each listed type.
    /// Every condition stored on that type goes at once, including non-IFC ones.
    /// </summary>
    public void DeleteIFCLinkedFiles(List<LinkedFile> IFCLinkedFiles)
    {
        Logger.LogDebug($"{nameof(DocumentSettingDao)}.{nameof(DeleteIFCLinkedFiles)}");
        SchemaDto sd = SchemaProvider.LinkedFileOptionSchema();
        SchemaDto cond_sd = SchemaProvider.LinkedFileOptionConditionSchema();

        foreach (LinkedFile IFCLinkedFile in IFCLinkedFiles)
        {
            IElementDao LinkedFileTypeDao = ElementDaoFactory.Create(IFCLinkedFile.RevitLinkType);

            LinkedFileTypeDao.DeleteEntity(cond_sd);
            LinkedFileTypeDao.DeleteEntity(sd);
        }
    }

    /// <summary>
    /// Builds one condition per CAD link from Rules, OriginalFilePath and NewFilePath. It then
    /// replaces the CAD link type's option entity with one whose Conditions field holds the list
    /// gathered in Ents.
    /// </summary>
    public void SaveCADLinkedFiles(List<CADLinkedFile> CADLinkedFiles)
    {
        Logger.LogDebug($"{nameof(DocumentSettingDao)}.{nameof(SaveCADLinkedFiles)}");
        SchemaDto sd = SchemaProvider.LinkedFileOptionSchema();
        SchemaDto cond_sd = SchemaProvider.LinkedFileOptionConditionSchema();

        IList<Entity> Ents = new List<Entity>();

        foreach (CADLinkedFile CADLinkedFile in CADLinkedFiles)
        {
            IElementDao LinkedFileTypeDao = ElementDaoFactory.Create(CADLinkedFile.CADLinkType);

            if (LinkedFileTypeDao.GetEntity(sd).IsValid())
                LinkedFileTypeDao.DeleteEntity(sd);

            IEntityDao CondEnt = GarbeRen.DataIsolation.EntityDao.EntityDaoFactory.CreateFromSchema(cond_sd);
            CondEnt.Set<string>("Rule", CADLinkedFile.Rules);
            CondEnt.Set<string>("FileAddress", CADLinkedFile.OriginalFilePath);
            CondEnt.Set<string>("NewFileAddress", CADLinkedFile.NewFilePath);

            Ents.Add((Entity)CondEnt.WrappedObject);

            IEntityDao Ent = GarbeRen.DataIsolation.EntityDao.EntityDaoFactory.CreateFromSchema(sd);
            Ent.Set<IList<Entity>>("Conditions", Ents);

            LinkedFileTypeDao.SetEntity(Ent);
        }
    }

    /// <summary>
    /// Follows the same removal steps as the Revit overload, but candidates are collected by class
    /// CADLinkType. A single stored condition deletes the whole entity; otherwise the first
    /// condition equal in all three strings is removed and the rest are written back.
    /// </summary>
    public void DeleteCADLinkedFiles(CADLinkedFile CADLinkedFiles)
    {
        Logger.LogDebug($"{nameof(DocumentSettingDao)}.{nameof(DeleteCADLinkedFiles)}");
        SchemaDto sd = SchemaProvider.LinkedFileOptionSchema();
        SchemaDto cond_sd = SchemaProvider.LinkedFileOptionConditionSchema();

        FilteredElementCollector CADLinkTypeCollector;
        CADLinkTypeCollector = new FilteredElementCollector(doc);
        CADLinkTypeCollector.OfClass(typeof(CADLinkType));

        foreach (Element e in CADLinkTypeCollector)
        {
            if (e.Id == CADLinkedFiles.CADLinkType.Id)
            {
                IElementDao LinkedFileTypeDao = ElementDaoFactory.Create(e);
                IEntityDao Ent = LinkedFileTypeDao.GetEntity(sd);
                if (Ent.IsValid())
                {
                    IList<Entity> conds = Ent.Get<IList<Entity>>("Conditions");
                    if (conds.Count == 1)
                        LinkedFileTypeDao.DeleteEntity(sd);
                    else
                    {
                        foreach (Entity condEnt in conds)
                        {
                            IEntityDao cond = GarbeRen.DataIsolation.EntityDao.EntityDaoFactory.CreateFromEntity(condEnt);
                            if (CADLinkedFiles.Rules == cond.Get<string>(FieldFactory.CreateField(SchemaProvider.LinkedFileOptionConditionSchema(), "Rule"))
                                && CADLinkedFiles.OriginalFilePath == cond.Get<string>(FieldFactory.CreateField(SchemaProvider.LinkedFileOptionConditionSchema(), "FileAddress"))
                                && CADLinkedFiles.NewFilePath == cond.Get<string>(FieldFactory.CreateField(SchemaProvider.LinkedFileOptionConditionSchema(), "NewFileAddress")))
                            {
                                cond.Clear("Rule");
                                cond.Clear("FileAddress");
                                cond.Clear("NewFileAddress");
                                conds.Remove((Entity)cond.WrappedObject);
                                Ent.Set<IList<Entity>>("Conditions", conds);
                                ElementDaoFactory.Create(CADLinkedFiles.CADLinkType).SetEntity(Ent);
                                break;
                            }
                        }
                    }
                }
            }
        }
    }

    /// <summary>
    /// For each wall type, the stored mode entity is removed first. It is written again only when
    /// the type is checked at project level and the mode value is zero or more, so a value of -1 or
    /// an unchecked type leaves no entity.
    /// </summary>
    public void SaveWallTypeIntAutoDimWallModes(List<WallTypeModel> wts)
    {
        Logger.LogDebug($"{nameof(DocumentSettingDao)}.{nameof(SaveWallTypeIntAutoDimWallModes)}");
        SchemaDto sd = SchemaProvider.IntAutoDimWallModeSchema();

        foreach (WallTypeModel wt in wts)
        {
            // The WallType is fetched from doc by the model's Id, so the DAO wraps this document's
            // element.
            WallType v = (WallType)doc.GetElement(wt.WallType.Id);
            IElementDao wtDao = ElementDaoFactory.Create(v);
            if (wtDao.GetEntity(sd).IsValid())
                wtDao.DeleteEntity(sd);
            if (wt.IsCheckedProjectLevel && wt.IntAutoDimWallMode.Value >= 0)
            {
                IEntityDao Ent = GarbeRen.DataIsolation.EntityDao.EntityDaoFactory.CreateFromSchema(sd);
                Ent.Set<int>("Value", wt.IntAutoDimWallMode.Value);
                wtDao.SetEntity(Ent);
            }
        }
    }

    // Get saved data            
    public IList<ViewModel> GetSolveViews(bool ForEdit)
    {
        // Collects every non-template ViewPlan not tagged as a master-set view under either the
        // current or the old master-set schema. With ForEdit true all of them are returned; with
        // ForEdit false only views with a valid solve-view entity remain. The result is ordered by
        // ViewTitle.
        Logger.LogDebug($"{nameof(DocumentSettingDao)}.{nameof(GetSolveViews)}");
        IList<ViewModel> ret;
        List<ViewModel> viewModels = new List<ViewModel>();
        SchemaDto sdMasterSheetSetModel = SchemaProvider.MasterSetViewSchema();

        FilteredElementCollector CollectViewPlans;
        CollectViewPlans = new FilteredElementCollector(doc);
        CollectViewPlans.OfClass(typeof(ViewPlan)).WhereElementIsNotElementType();

        foreach (ViewPlan v in CollectViewPlans)
        {
            IElementDao ViewDao = ElementDaoFactory.Create(v);

            // check either masterset or backup master set
            IEntityDao ent = ViewDao.GetEntity(sdMasterSheetSetModel);
            // Falling back to the old schema excludes views tagged under the older master-set
            // schema as well.
            if (!ent.IsValid())
            {
                SchemaDto SchemaMasterSetOld = SchemaProvider.MasterSetViewSchema_Old();
                ent = ViewDao.GetEntity(SchemaMasterSetOld);
            }

            if (!v.IsTemplate && !ent.IsValid())
            {
                IEntityDao entSV = ViewDao.GetEntity(SchemaProvider.SolveViewSchema((ElementDao)ViewDao));
                if (!ForEdit && !entSV.IsValid())
                    continue;

                ViewModel viewModelTemp = new ViewModel(v);
                viewModels.Add(viewModelTemp);
            }
        }
        viewModels = viewModels.OrderBy(vm => vm.ViewTitle).ToList();
        ret = viewModels;
        return ret;
    }

    /// <summary>
    /// Applies the same rules as GetSolveViews to ViewSection elements, which include sections and
    /// elevations. The solve-view schema marks kept views here too.
    /// </summary>
    public IList<ViewModel> GetSolveElevationViews(bool ForEdit)
    {
        Logger.LogDebug($"{nameof(DocumentSettingDao)}.{nameof(GetSolveElevationViews)}");
        IList<ViewModel> ret;
        List<ViewModel> viewModels = new List<ViewModel>();
        SchemaDto SchemaMasterSet = SchemaProvider.MasterSetViewSchema();

        FilteredElementCollector CollectViewPlans;
        CollectViewPlans = new FilteredElementCollector(doc);
        CollectViewPlans.OfClass(typeof(ViewSection)).WhereElementIsNotElementType();

        foreach (ViewSection v in CollectViewPlans)
        {
            IElementDao ViewDao = ElementDaoFactory.Create(v);

            // check either masterset or backup master set
            IEntityDao ent = ViewDao.GetEntity(SchemaMasterSet);
            if (!ent.IsValid())
            {
                SchemaDto SchemaMasterSetOld = SchemaProvider.MasterSetViewSchema_Old();
                ent = ViewDao.GetEntity(SchemaMasterSetOld);
            }

            if (!v.IsTemplate && !ent.IsValid())
            {
                IEntityDao entEV = ViewDao.GetEntity(SchemaProvider.SolveViewSchema((ElementDao)ViewDao));
                if (!ForEdit && !entEV.IsValid())
                    continue;

                ViewModel viewModelTemp = new ViewModel(v);

                viewModels.Add(viewModelTemp);
            }
        }
        viewModels = viewModels.OrderBy(vm => vm.ViewTitle).ToList();
        ret = viewModels;
        return ret;
    }

    /// <summary>
    /// Gathers elements of the views and sheets categories through a LogicalOrFilter and excludes
    /// templates and master-set views. With ForEdit false it keeps only those with a valid
    /// export-view entity. The result is sorted by ViewTitle.
    /// </summary>
    public IList<ViewModel> GetExportViews(bool ForEdit)
    {
        Logger.LogDebug($"{nameof(DocumentSettingDao)}.{nameof(GetExportViews)}");
        IList<ViewModel> ret;
        List<ViewModel> viewModels = new List<ViewModel>();
        SchemaDto SchemaMasterSet = SchemaProvider.MasterSetViewSchema();

        FilteredElementCollector CollectViews;
        CollectViews = new FilteredElementCollector(doc);
        CollectViews.WhereElementIsNotElementType();

        List<ElementFilter> tempList = new List<ElementFilter>();
        tempList.Add(new ElementCategoryFilter(BuiltInCategory.OST_Views));
        tempList.Add(new ElementCategoryFilter(BuiltInCategory.OST_Sheets));
        CollectViews.WherePasses(new LogicalOrFilter(tempList));

        // Casting to View works for both categories because ViewSheet derives from View.
        foreach (View v in CollectViews)
        {
            IElementDao ViewDao = ElementDaoFactory.Create(v);

            // check either masterset or backup master set
            IEntityDao ent = ViewDao.GetEntity(SchemaMasterSet);
            if (!ent.IsValid())
            {
                SchemaDto SchemaMasterSetOld = SchemaProvider.MasterSetViewSchema_Old();
                ent = ViewDao.GetEntity(SchemaMasterSetOld);
            }

            if (!v.IsTemplate && !ent.IsValid())
            {
                IEntityDao entEV = ViewDao.GetEntity(SchemaProvider.ExportViewSchema((ElementDao)ViewDao));
                if (!ForEdit && !entEV.IsValid())
                    continue;

                ViewModel viewModelTemp = new ViewModel(v);
                viewModels.Add(viewModelTemp);
            }
        }

        viewModels = viewModels.OrderBy(vm => vm.ViewTitle).ToList();
        ret = viewModels;

        return ret;
    }

    /// <summary>
    /// Collects every non-template View3D outside the master sets, regardless of markers. ExportFBX
    /// and ExportIFC are set to true only where SaveExport3DViews left a valid marker entity.
    /// </summary>
    public IList<ViewModel> GetExport3DViews()
    {
        Logger.LogDebug($"{nameof(DocumentSettingDao)}.{nameof(GetExport3DViews)}");
        IList<ViewModel> ret;
        List<ViewModel> viewModels = new List<ViewModel>();
        SchemaDto SchemaMasterSet = SchemaProvider.MasterSetViewSchema();

        FilteredElementCollector CollectViews;
        CollectViews = new FilteredElementCollector(doc);
        CollectViews.WhereElementIsNotElementType();

        List<ElementFilter> tempList = new List<ElementFilter>();
        tempList.Add(new ElementClassFilter(typeof(View3D)));
        // A LogicalOrFilter holding one ElementClassFilter passes the same elements as that filter
        // alone.
        CollectViews.WherePasses(new LogicalOrFilter(tempList));

        foreach (View v in CollectViews)
        {
            IElementDao ViewDao = ElementDaoFactory.Create(v);

            // check either masterset or backup master set
            IEntityDao ent = ViewDao.GetEntity(SchemaMasterSet);
            if (!ent.IsValid())
            {
                SchemaDto SchemaMasterSetOld = SchemaProvider.MasterSetViewSchema_Old();
                ent = ViewDao.GetEntity(SchemaMasterSetOld);
            }

            if (!v.IsTemplate && !ent.IsValid())
            {
                ViewModel viewModelTemp = new ViewModel(v);
                if (ViewDao.GetEntity(SchemaProvider.ExportFBXViewSchema((ElementDao)ViewDao)).IsValid())
                    viewModelTemp.ExportFBX = true;
                if (ViewDao.GetEntity(SchemaProvider.ExportIFCViewSchema((ElementDao)ViewDao)).IsValid())
                    viewModelTemp.ExportIFC = true;

                viewModels.Add(viewModelTemp);
            }
        }
        viewModels = viewModels.OrderBy(vm => vm.ViewTitle).ToList();
        ret = viewModels;
        return ret;
    }

    /// <summary>
    /// Only sheet sets that carry the entity are returned; one saved without PDF settings gets a
    /// placeholder PDF model. IsChecked is only set on those.
    /// </summary>
    public IList<LotJobSheetSet> GetFilteredLotJobSheetSets()
    {
        Logger.LogDebug($"{nameof(DocumentSettingDao)}.{nameof(GetFilteredLotJobSheetSets)}");
        IList<LotJobSheetSet> ret;
        List<LotJobSheetSet> lotJobSheetSets = new List<LotJobSheetSet>();
        SchemaDto sdLJSS = SchemaProvider.LotJobSheetSetSchema();

        FilteredElementCollector CollectLotJobSheetSets;
        CollectLotJobSheetSets = new FilteredElementCollector(doc);
        CollectLotJobSheetSets.OfClass(typeof(ViewSheetSet)).WhereElementIsNotElementType();
        foreach (ViewSheetSet v in CollectLotJobSheetSets)
        {
            LotJobSheetSet lotJobSheetSet = new LotJobSheetSet(v);
            IElementDao ss = ElementDaoFactory.Create(v);
            IEntityDao ent = ss.GetEntity(sdLJSS);
            if (ent.IsValid())
            {
                lotJobSheetSet.IsChecked = true;
                lotJobSheetSet.Rule = ent.Get<string>(FieldFactory.CreateField(sdLJSS, "Rule"));
                ElementId eid = ent.Get<ElementId>(FieldFactory.CreateField(sdLJSS, "ExportPDFSettings"));
                if (eid != ElementId.InvalidElementId)
                {
                    ExportPDFSettings p = (ExportPDFSettings)doc.GetElement(eid);
                    lotJobSheetSet.ExportPDFSettingsModel = new ExportPDFSettingsModel(p);
                }
                else
                {
                    ExportPDFSettingsModel temp = new ExportPDFSettingsModel();
                    temp.Name = "(Choose a PDF Export)";
                    lotJobSheetSet.ExportPDFSettingsModel = temp;

                }
                lotJobSheetSets.Add(lotJobSheetSet);
            }
        }
        // Sorting by sheet set name makes the returned order independent of collector order.
        lotJobSheetSets = lotJobSheetSets.OrderBy(ljssTemp => ljssTemp.ViewSheetSet.Name).ToList();
        ret = lotJobSheetSets;
        return ret;

    }

    /// <summary>
    /// Returns the same sheet sets as GetFilteredLotJobSheetSets, each with Rule and PDF settings
    /// model filled in, but leaves IsChecked untouched. It also writes trace entries for every
    /// sheet set and every stored entity.
    /// </summary>
    public IList<LotJobSheetSet> GetLotJobSheetSets()
    {
        Logger.LogDebug($"{nameof(DocumentSettingDao)}.{nameof(GetLotJobSheetSets)}");
        IList<LotJobSheetSet> ret;
        List<LotJobSheetSet> lotJobSheetSets = new List<LotJobSheetSet>();
        SchemaDto sd = SchemaProvider.LotJobSheetSetSchema();
        FilteredElementCollector CollectLotJobSheetSets;
        CollectLotJobSheetSets = new FilteredElementCollector(doc);
        CollectLotJobSheetSets.OfClass(typeof(ViewSheetSet)).WhereElementIsNotElementType();
        {
            foreach (ViewSheetSet v in CollectLotJobSheetSets)
            {
                LotJobSheetSet lotJobSheetSet = new LotJobSheetSet(v);
                IElementDao e = ElementDaoFactory.Create(v);
                IEntityDao ent = e.GetEntity(sd);

                Logger.LogTrace("Checking LotJobSheetSet",
                    new Dictionary<string, string>()
                    {
                      { "ViewSheetSetModel Name", lotJobSheetSet.ViewSheetSetModel.Name },
                      { "ent is valid", ent.IsValid().ToString() },
                    });
                // Sheet sets without a valid entity are logged and then left out of the result.
                if (ent.IsValid())
                {
                    lotJobSheetSet.Rule = ent.Get<string>(FieldFactory.CreateField(sd, "Rule"));
                    ElementId eid = ent.Get<ElementId>(FieldFactory.CreateField(sd, "ExportPDFSettings"));
                    Logger.LogTrace("Checking Entity Schema LotJobSheetSet",
                        new Dictionary<string, string>()
                        {
                          { "LotJobSheetSet Rule", lotJobSheetSet.Rule },
                          { "ExportPDFSettings Id", eid == null ? "Invalid Element Id" : eid.Value.ToString() },
                        });

                    if (eid != ElementId.InvalidElementId)
                    {
                        ExportPDFSettings p = (ExportPDFSettings)doc.GetElement(eid);
                        lotJobSheetSet.ExportPDFSettingsModel = new ExportPDFSettingsModel(p);
                    }
                    else
                    {
                        ExportPDFSettingsModel temp = new ExportPDFSettingsModel();
                        temp.Name = "(Choose a PDF Export)";
                        lotJobSheetSet.ExportPDFSettingsModel = temp;

                    }
                    Logger.LogTrace("Checking ExportPDFSettingsModel",
                        new Dictionary<string, string>()
                        {
                          { "ExportPDFSettingsModel Name", lotJobSheetSet.ExportPDFSettingsModel.Name },
                        });
                    lotJobSheetSets.Add(lotJobSheetSet);
                }
            }
        }
        lotJobSheetSets = lotJobSheetSets.OrderBy(ljssTemp => ljssTemp.ViewSheetSet.Name).ToList();
        ret = lotJobSheetSets;
        return ret;

    }

    /// <summary>
    /// Turns each Conditions entry on each RevitLinkType into its own LinkedFile, so one type can
    /// appear several times. An entry is kept only when its new path contains ".rvt" or ".RVT" and
    /// its original path contains the type name. For type "Site.rvt", a new path "C:\out\Site.rvt"
    /// is kept and "C:\out\Site.ifc" is dropped. Results are sorted by link type name.
    /// </summary>
    public IList<LinkedFile> GetRevitLinkedFiles()
    {
        Logger.LogDebug($"{nameof(DocumentSettingDao)}.{nameof(GetRevitLinkedFiles)}");
        IList<LinkedFile> ret;
        List<LinkedFile> revitLinkedFiles = new List<LinkedFile>();
        SchemaDto sd = SchemaProvider.LinkedFileOptionSchema();
        SchemaDto cond_sd = SchemaProvider.LinkedFileOptionConditionSchema();
        FilteredElementCollector RevitLinkTypeCollector;
        RevitLinkTypeCollector = new FilteredElementCollector(doc);
        RevitLinkTypeCollector.OfCategory(BuiltInCategory.OST_RvtLinks).OfClass(typeof(RevitLinkType));
        foreach (RevitLinkType e in RevitLinkTypeCollector)
        {
            LinkedFile revitLink = new LinkedFile((RevitLinkType)e);
            IElementDao LinkedFileTypeDao = ElementDaoFactory.Create(e);
            IEntityDao Ent = LinkedFileTypeDao.GetEntity(sd);
            if (Ent.IsValid())
            {
                foreach (Entity condEnt in Ent.Get<IList<Entity>>("Conditions"))
                {
                    LinkedFile revitLinkedFiles_Temp = new LinkedFile((RevitLinkType)e);
                    IEntityDao cond = GarbeRen.DataIsolation.EntityDao.EntityDaoFactory.CreateFromEntity(condEnt);
                    revitLinkedFiles_Temp.Rules = cond.Get<string>("Rule");
                    revitLinkedFiles_Temp.OriginalFilePath = cond.Get<string>("FileAddress");
                    revitLinkedFiles_Temp.NewFilePath = cond.Get<string>("NewFileAddress");
                    // Only those two spellings are tested, so a mixed-case extension such as
                    // ".Rvt" fails both.
                    if ((revitLinkedFiles_Temp.NewFilePath.Contains(".rvt") || revitLinkedFiles_Temp.NewFilePath.Contains(".RVT")) && revitLinkedFiles_Temp.OriginalFilePath.Contains(e.Name))
                        revitLinkedFiles.Add(revitLinkedFiles_Temp);
                }
            }
        }
        revitLinkedFiles = revitLinkedFiles.OrderBy(rltTemp => rltTemp.RevitLinkType.Name).ToList();
        ret = revitLinkedFiles;
        return ret;
    }

    /// <summary>
    /// Reads the same Conditions lists from every RevitLinkType. An entry is kept only when
    /// NewFilePath matches the Visual Basic Like pattern "*.ifc" under binary comparison; the
    /// original path and type name are not tested.
    /// </summary>
    public IList<LinkedFile> GetIFCLinkedFiles()
    {
        Logger.LogDebug($"{nameof(DocumentSettingDao)}.{nameof(GetIFCLinkedFiles)}");
        IList<LinkedFile> ret;
        List<LinkedFile> revitLinkedFiles = new List<LinkedFile>();
        SchemaDto sd = SchemaProvider.LinkedFileOptionSchema();
        SchemaDto cond_sd = SchemaProvider.LinkedFileOptionConditionSchema();
        FilteredElementCollector RevitLinkTypeCollector;
        RevitLinkTypeCollector = new FilteredElementCollector(doc);
        RevitLinkTypeCollector.OfCategory(BuiltInCategory.OST_RvtLinks).OfClass(typeof(RevitLinkType));
        foreach (RevitLinkType e in RevitLinkTypeCollector)
        {
            LinkedFile revitLink = new LinkedFile((RevitLinkType)e);
            IElementDao LinkedFileTypeDao = ElementDaoFactory.Create(e);
            IEntityDao Ent = LinkedFileTypeDao.GetEntity(sd);
            if (Ent.IsValid())
            {
                foreach (Entity condEnt in Ent.Get<IList<Entity>>("Conditions"))
                {
                    LinkedFile revitLinkedFiles_Temp = new LinkedFile((RevitLinkType)e);
                    IEntityDao cond = GarbeRen.DataIsolation.EntityDao.EntityDaoFactory.CreateFromEntity(condEnt);
                    revitLinkedFiles_Temp.Rules = cond.Get<string>("Rule");
                    revitLinkedFiles_Temp.OriginalFilePath = cond.Get<string>("FileAddress");
                    revitLinkedFiles_Temp.NewFilePath = cond.Get<string>("NewFileAddress");
                    // Binary comparison is case-sensitive and the pattern is anchored at the end:
                    // "D:\x\a.ifc" matches, while "D:\x\a.IFC" and "D:\x\a.ifc.bak" do not.
                    if (Microsoft.VisualBasic.CompilerServices.LikeOperator.LikeString(revitLinkedFiles_Temp.NewFilePath, "*.ifc", Microsoft.VisualBasic.CompareMethod.Binary))
                        revitLinkedFiles.Add(revitLinkedFiles_Temp);
                }
            }
        }
        revitLinkedFiles = revitLinkedFiles.OrderBy(iltTemp => iltTemp.RevitLinkType.Name).ToList();
        ret = revitLinkedFiles;
        return ret;
    }

    /// <summary>
    /// Reads conditions from every CADLinkType. An entry is kept when its new path contains ".dwg"
    /// case-sensitively and its original path contains the type name. A type can yield several
    /// entries, and results are sorted by CAD link type name.
    /// </summary>
    public IList<CADLinkedFile> GetCADLinkedFiles()
    {
        Logger.LogDebug($"{nameof(DocumentSettingDao)}.{nameof(GetCADLinkedFiles)}");
        IList<CADLinkedFile> ret;
        List<CADLinkedFile> cadLinkedFiles = new List<CADLinkedFile>();
        SchemaDto sd = SchemaProvider.LinkedFileOptionSchema();
        SchemaDto cond_sd = SchemaProvider.LinkedFileOptionConditionSchema();
        FilteredElementCollector CADLinkTypeCollector;
        CADLinkTypeCollector = new FilteredElementCollector(doc);
        CADLinkTypeCollector.OfClass(typeof(CADLinkType));
        foreach (CADLinkType e in CADLinkTypeCollector)
        {
            CADLinkedFile cadLink = new CADLinkedFile(e);
            IElementDao CADLinkTypeDao = ElementDaoFactory.Create(e);
            IEntityDao Ent = CADLinkTypeDao.GetEntity(sd);
            if (Ent.IsValid())
            {
                foreach (Entity condEnt in Ent.Get<IList<Entity>>("Conditions"))
                {
                    CADLinkedFile cadLinkedFiles_Temp = new CADLinkedFile((CADLinkType)e);
                    IEntityDao cond = GarbeRen.DataIsolation.EntityDao.EntityDaoFactory.CreateFromEntity(condEnt);
                    cadLinkedFiles_Temp.Rules = cond.Get<string>("Rule");
                    cadLinkedFiles_Temp.OriginalFilePath = cond.Get<string>("FileAddress");
                    cadLinkedFiles_Temp.NewFilePath = cond.Get<string>("NewFileAddress");
                    if (cadLinkedFiles_Temp.NewFilePath.Contains(".dwg") && cadLinkedFiles_Temp.OriginalFilePath.Contains(e.Name))
                        cadLinkedFiles.Add(cadLinkedFiles_Temp);
                }
            }
        }
        cadLinkedFiles = cadLinkedFiles.OrderBy(cltTemp => cltTemp.CADLinkType.Name).ToList();
        ret = cadLinkedFiles;
        return ret;
    }

    /// <summary>
    /// Returns only wall types of kind Basic, skipping curtain and stacked kinds, sorted by name.
    /// The stored auto-dimension mode is not read here.
    /// </summary>
    public IList<WallTypeModel> GetWallTypes()
    {
        Logger.LogDebug($"{nameof(DocumentSettingDao)}.{nameof(GetWallTypes)}");
        IList<WallTypeModel> ret;
        List<WallTypeModel> wallTypes = new List<WallTypeModel>();
        FilteredElementCollector ee;
        ee = new FilteredElementCollector(doc);
        ee.OfClass(typeof(WallType));
        foreach (WallType e in ee)
        {
            if (e.Kind != WallKind.Basic)
                continue;
            wallTypes.Add(new WallTypeModel(e));
        }
        wallTypes = wallTypes.OrderBy(wtm => wtm.WallType.Name).ToList();
        ret = wallTypes;
        return ret;
    }
}
