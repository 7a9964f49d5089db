/*
 * Reads and writes exterior-opening auto-dimension rules that are stored as extensible-storage
 * entities on elements, and runs interior auto-dimensioning over chosen plan views.
 * GetExtOpeningAutoDims finds the elements that carry the rule entity and passes each one to
 * GetExtOpeningAutoDim, which rebuilds the list of conditions from the stored sub-entities.
 * SaveExtOpeningAutoDims does the reverse and replaces the entity on every target element inside
 * one transaction. AddIntAutoDims reads the project settings once. Then, for each chosen view, it
 * widens the view range, collects walls, processes the marked lines and restores the range. It
 * uses sub-transactions, so the caller must already have a transaction open on the document.
 */
using Autodesk.Revit.DB;
using Autodesk.Revit.DB.ExtensibleStorage;
using Autodesk.Revit.UI;
using Autodesk.Revit.UI.Selection;
using GarbeRen.DataIsolation;
using GarbeRen.DataIsolation.DTOs;
using GarbeRen.DataIsolation.Interfaces;
using GarbeRen.Revit.Helpers;
using GarbeRen.Revit.Models;
using Microsoft.VisualBasic;
using System;
using System.Collections.Generic;
using System.Linq;

namespace GarbeRen.Revit
{
    /// <summary>
    /// Manages auto dim
    /// </summary>
    public sealed partial class AutoDimTools
    {
        /// <summary>
        /// get all autodims
        /// </summary>
        public static List<ExtOpeningAutoDim> GetExtOpeningAutoDims(Document doc, List<Element> elems = null, View v = null)
        {
            Logger.LogDebug($"{nameof(AutoDimTools)}.{nameof(GetExtOpeningAutoDims)}");
            var extOpeningAutoDimSchema = SchemaProvider.ExtOpeningAutoDimSchema();
            List<ExtOpeningAutoDim> ExtOpeningAutoDims = new List<ExtOpeningAutoDim>();
            FilteredElementCollector fillCol;
            // Without a view the collector spans the whole document; with one it covers only
            // elements visible in that view.
            if(v == null)
                fillCol = new FilteredElementCollector(doc);
            else
            {
                fillCol = new FilteredElementCollector(doc, v.Id);
            }
            // Element types are excluded, so only instances are tested for the rule entity.
            fillCol.WhereElementIsNotElementType();
            List<Element> elements = fillCol.Select(elem => new
            {
                elem = elem,
                elementDao = ElementDaoFactory.Create(elem)
            }).Where(a => a.elementDao.HasEntity(extOpeningAutoDimSchema)).Select(a => a.elem).ToList();
            foreach (Element item in elements)
            {
                // The elems list filters only when it is non-empty. A null or empty list keeps
                // every tagged element. Matching is by Id, with a linear scan for each element.
                if (elems is not null && elems.Count >= 1)
                {
                    var getSelElem = elems.Where(selE => selE.Id == item.Id).ToList();
                    if (getSelElem.Count <= 0)
                        continue;
                }
                var ExtOpeningAutoDim = GetExtOpeningAutoDim(doc, item);
                // A rule whose conditions all pointed at deleted views, or whose read failed,
                // comes back with no conditions and is left out of the result.
                if (ExtOpeningAutoDim.Conditions.Count > 0) ExtOpeningAutoDims.Add(ExtOpeningAutoDim);
            }
            return ExtOpeningAutoDims;
        }
        public static ExtOpeningAutoDim GetExtOpeningAutoDim(Document doc, Element elem)
        {
            Logger.LogDebug($"{nameof(AutoDimTools)}.{nameof(GetExtOpeningAutoDim)}");
            SchemaDto extOpeningAutoDimSchema = SchemaProvider.ExtOpeningAutoDimSchema();
            ExtOpeningAutoDim extOpeningAutoDim = new ExtOpeningAutoDim();
            extOpeningAutoDim.Elem = elem;
            IElementDao elemDao = ElementDaoFactory.Create(elem);
            // If the element has no valid entity, the object is returned with only Elem set.
            if(elemDao.GetEntity(extOpeningAutoDimSchema).IsValid())
            {
                IEntityDao? entDao = elemDao.GetEntity(extOpeningAutoDimSchema);
                extOpeningAutoDim.Conditions = new System.Collections.ObjectModel.ObservableCollection<ExtOpeningAutoDimCond>();
                foreach (var item in entDao.Get<IList<Entity>>("Conditions"))
                {
                    var extOpeningAutoDimCond = new ExtOpeningAutoDimCond(extOpeningAutoDim,"");
                    // The stored view id is read first, so a condition whose view is gone can be
                    // skipped before its other fields are read.
                    extOpeningAutoDimCond.ViewId = item.Get<ElementId>("View");
                    try
                    {
                        // A condition whose view no longer exists is skipped, and the others are kept.
                        Element condView = doc.GetElement(extOpeningAutoDimCond.ViewId);
                        if (condView == null)
                            continue;
                        extOpeningAutoDimCond.ViewName = condView.Name;
                    }
                    catch (Exception ex)
                    {
                        Logger.LogWarning(ex);
                        // If reading any condition's view fails, the whole result is dropped.
                        // The null check below then returns an empty rule that keeps only the
                        // element.
                        extOpeningAutoDim = null;
                        break;
                    }

                    extOpeningAutoDimCond.IsFront = item.Get<Boolean>("IsFront");
                    extOpeningAutoDimCond.IsBack = item.Get<Boolean>("IsBack");
                    extOpeningAutoDimCond.IsLeft = item.Get<Boolean>("IsLeft");
                    extOpeningAutoDimCond.IsRight = item.Get<Boolean>("IsRight");
                    extOpeningAutoDimCond.DimLeft = item.Get<Boolean>("DimLeft");
                    extOpeningAutoDimCond.DimRight = item.Get<Boolean>("DimRight");
                    extOpeningAutoDimCond.DimCenter = item.Get<Boolean>("DimCenter");
                    // These field names must match the ones SaveExtOpeningAutoDims writes, or Get
                    // fails for that field.
                    extOpeningAutoDimCond.Rule = item.Get<string>("Rule");
                    extOpeningAutoDim.Conditions.Add(extOpeningAutoDimCond);
                }
            }
            // This also handles the catch path, where the partly built result was discarded.
            if (extOpeningAutoDim == null)
            {
                extOpeningAutoDim = new ExtOpeningAutoDim();
                extOpeningAutoDim.Elem = elem;
            }
            return extOpeningAutoDim;
        }

        /// <summary>
        /// One rule set is written to every element in opt.Elems. Each element's existing entity is
        /// deleted first, and a new one is written only when there are conditions, so saving with
        /// zero conditions removes the rule from all of them. This method opens its own
        /// Transaction, so it cannot run while another transaction is active on the document.
        /// </summary>
        public static void SaveExtOpeningAutoDims(Document doc, ExtOpeningAutoDim opt)
        {
            Logger.LogDebug($"{nameof(AutoDimTools)}.{nameof(SaveExtOpeningAutoDims)}");
            using (var t = new Transaction(doc, "Save Exterior Opening Auto Dim"))
            {
                t.Start();
                var extOpeningAutoDimSchema = SchemaProvider.ExtOpeningAutoDimSchema();
                var extOpeningAutoDimCondSchema = SchemaProvider.ExtOpeningAutoDimConditionSchema();

                foreach (var item in opt.Elems)
                {
                    IElementDao elemDao = ElementDaoFactory.Create(item);
                    if (elemDao.GetEntity(extOpeningAutoDimSchema).IsValid())
                        elemDao.DeleteEntity(extOpeningAutoDimSchema);
                    if (opt.Conditions.Count > 0)
                    {
                        IList<Entity> extOpeningAutoDimCondList = new List<Entity>();

                        foreach (ExtOpeningAutoDimCond extOpeningAutoDimCond in opt.Conditions)
                        {
                            IEntityDao? extOpeningAutoDimCondEnt = EntityDao.EntityDaoFactory.CreateFromSchema(extOpeningAutoDimCondSchema);
                            // The selected view's id is stored under "View". GetExtOpeningAutoDim
                            // reads it back into ViewId and looks up ViewName from it.
                            extOpeningAutoDimCondEnt.Set("View", extOpeningAutoDimCond.SelView.Id);
                            extOpeningAutoDimCondEnt.Set("IsFront", extOpeningAutoDimCond.IsFront);
                            extOpeningAutoDimCondEnt.Set("IsBack", extOpeningAutoDimCond.IsBack);
                            extOpeningAutoDimCondEnt.Set("IsLeft", extOpeningAutoDimCond.IsLeft);
                            extOpeningAutoDimCondEnt.Set("IsRight", extOpeningAutoDimCond.IsRight);
                            extOpeningAutoDimCondEnt.Set("DimLeft", extOpeningAutoDimCond.DimLeft);
                            extOpeningAutoDimCondEnt.Set("DimRight", extOpeningAutoDimCond.DimRight);
                            extOpeningAutoDimCondEnt.Set("DimCenter", extOpeningAutoDimCond.DimCenter);
                            // The rule text is trimmed before storage, so Rule must not be null at
                            // this point.
                            extOpeningAutoDimCondEnt.Set("Rule", extOpeningAutoDimCond.Rule.Trim());
                            // The wrapper is turned back into a raw Revit Entity, because the
                            // parent's "Conditions" field holds a list of Entity objects.
                            Entity extOpeningAutoDimCondEntity = (Entity)EntityDao.EntityDaoFactory.CreateFromDao(extOpeningAutoDimCondEnt).WrappedObject;
                            extOpeningAutoDimCondList.Add(extOpeningAutoDimCondEntity);
                        }

                        // A fresh parent entity and condition list are built for each element, so
                        // no entity instance is shared between elements.
                        IEntityDao? extOpeningAutoDimEnt = EntityDao.EntityDaoFactory.CreateFromSchema(extOpeningAutoDimSchema);
                        extOpeningAutoDimEnt.Set("Conditions", extOpeningAutoDimCondList);
                        elemDao.SetEntity(extOpeningAutoDimEnt);
                    }
                }
                // All element updates commit together. If an exception escapes before this line,
                // disposing the uncommitted transaction rolls everything back.
                t.Commit();
            }
        }

    public static void AddIntAutoDims(Document doc, List<ViewPlan> IntAutoDimViews)
{
    Logger.LogDebug($"{nameof(AutoDimTools)}.{nameof(AddIntAutoDims)}");

    IAutoDimWallCollectorStrategy autoDimWallStrategy = new InteriorAutoDimWallCollectorStrategy();

    var dimTypeId = SettingTools.GetElemIdProjectSetting(doc, SchemaProvider.AutoDimIntTypeSchema());
    // With no project setting, the document's default linear dimension type is used.
    if (dimTypeId == null) dimTypeId = doc.GetDefaultElementTypeId(ElementTypeGroup.LinearDimensionType);
    DimensionType dimType = (DimensionType)doc.GetElement(dimTypeId);
    string defSettings = ConverterUnit.FromInchesToDisplayString(SettingTools.GetGeneralProjectSetting(doc, SchemaProvider.IntAutoDimHideDimensionsSchema(), false), doc.DisplayUnitSystem, UnitTypeId.Millimeters);
    string defRel = SettingTools.GetGeneralProjectSetting(doc, SchemaProvider.IntAutoDimRelocateDimensionsSchema(), true);
    Boolean assigned = false;
    // assigned records whether a relocate setting exists at all. A missing one becomes an empty
    // string.
    if (defRel == null)
        defRel = "";
    else
        assigned = true;

    var intAutoDimLineSchema = SchemaProvider.InteriorAutoDimLineSchema();
    var intAutoDimWallModeSchema = SchemaProvider.IntAutoDimWallModeSchema();
    var intAutoDimWallModeValue = SettingTools.GetIntegerProjectSetting(doc, intAutoDimWallModeSchema);
    // Any negative stored mode value falls back to mode value 1 before the cast to the enum.
    if (intAutoDimWallModeValue < 0)
        intAutoDimWallModeValue = 1;
    IntAutoDimWallMode intAutoDimWallModeMode = (IntAutoDimWallMode)intAutoDimWallModeValue;
    List<WallTypeModel> wallTypes = SettingTools.GetWallTypes(doc);
    FilteredElementCollector fillColV = new FilteredElementCollector(doc);
    fillColV.OfClass(typeof(ViewPlan));
    // Keeps plan views that are not templates, carry a valid entity of the schema SolveViewSchema
    // picks for them, and appear in IntAutoDimViews, matched by Id. A requested view without that
    // entity is skipped.
    var views = fillColV.Select(vp => (ViewPlan)vp).Select(vp => new
    {
        vp = vp,
        vpDao = ElementDaoFactory.Create(vp)
    }).Select(a => new
    {
        a = a,
        entDao = a.vpDao.GetEntity(SchemaProvider.SolveViewSchema((ElementDao)a.vpDao))
    }).Where(a => !a.a.vp.IsTemplate && a.entDao.IsValid()).Select(a => a.a.vp)
    .Where(view => IntAutoDimViews.Any(intView => intView.Id == view.Id)).ToList();
    foreach (ViewPlan v in views)
    {
        FilteredElementCollector fillCol = new FilteredElementCollector(doc, v.Id);
        List<CurveElement> autoDimLines = fillCol.OfCategory(BuiltInCategory.OST_Lines).OfType<CurveElement>().Select(ceTmp => new
        {
            ceTmp = (CurveElement)ceTmp,
            ceTmpDao = ElementDaoFactory.Create(ceTmp)
        }).Where(a => a.ceTmpDao.HasEntity(intAutoDimLineSchema)).Select(a => a.ceTmp).ToList();
        // Views with no tagged lines are skipped before any view-range change is made.
        if (autoDimLines.Count < 1)
            continue;
        var viewModel = new ViewModel(v);
        // The view model must get its defaults before its hide-dimension input is read on the next
        // line.
        InteriorDimensionManager.EnsureInteriorAutoDimViewModelInitialized(doc, viewModel, dimType, defSettings, assigned, defRel);
        string[] hideDimsInput = ConverterUnit.FromDisplayToInchesString(viewModel.IntAutoDimHideDims.UserInputTypeString, doc.DisplayUnitSystem, UnitTypeId.Millimeters).Split(',');
        IntAutoDimWallModeResolver.EnsureValidIntAutoDimWallMode(viewModel, intAutoDimWallModeMode);
        
        List<WallModel> wallList = new List<WallModel>();
        // The original bottom and depth settings are captured here so they can be restored after
        // processing.
        PlanViewRange viewRange = v.GetViewRange();
        ElementId view_BottomLevelId = viewRange.GetLevelId(PlanViewPlane.BottomClipPlane);
        ElementId view_DepthLevelId = viewRange.GetLevelId(PlanViewPlane.ViewDepthPlane);
        double view_BottomOffset = viewRange.GetOffset(PlanViewPlane.BottomClipPlane);
        double view_DepthOffset = viewRange.GetOffset(PlanViewPlane.ViewDepthPlane);
        var level = (Level)doc.GetElement(viewRange.GetLevelId(PlanViewPlane.CutPlane));
        // The cut plane's absolute height is its level elevation plus its offset, for example 10
        // ft plus 4 ft gives 14 ft. The cut plane itself is never changed.
        double cut_Elevation = level.Elevation + viewRange.GetOffset(PlanViewPlane.CutPlane);

        using (SubTransaction subT = new SubTransaction(doc))
        {
            subT.Start();
            // The bottom clip and view depth are moved to the view's generated level at zero
            // offset. The regenerate that follows makes the changed range take effect before walls
            // are collected.
            viewRange.SetLevelId(PlanViewPlane.BottomClipPlane, v.GenLevel.Id);
            viewRange.SetLevelId(PlanViewPlane.ViewDepthPlane, v.GenLevel.Id);
            viewRange.SetOffset(PlanViewPlane.BottomClipPlane, 0);
            viewRange.SetOffset(PlanViewPlane.ViewDepthPlane, 0);
            v.SetViewRange(viewRange);
            subT.Commit();
        }

        doc.Regenerate();

        using (SubTransaction subT = new SubTransaction(doc))
        {
            subT.Start();
            // Wall collection uses the cut elevation captured before the range change. Its result
            // feeds straight into line processing within the same sub-transaction.
            autoDimWallStrategy.CollectAutoDimWalls(doc, v, cut_Elevation, wallList);
            InteriorDimensionManager.ProcessInteriorAutoDimensionLines(doc, viewModel, v, autoDimLines, wallList, wallTypes, hideDimsInput);
            subT.Commit();
        }
        using (SubTransaction subT = new SubTransaction(doc))
        {
            subT.Start();
            // Restores the captured bottom and depth levels and offsets, so the view keeps its own
            // range once dimensioning is done.
            viewRange.SetLevelId(PlanViewPlane.BottomClipPlane, view_BottomLevelId);
            viewRange.SetLevelId(PlanViewPlane.ViewDepthPlane, view_DepthLevelId);
            viewRange.SetOffset(PlanViewPlane.BottomClipPlane, view_BottomOffset);
            viewRange.SetOffset(PlanViewPlane.ViewDepthPlane, view_DepthOffset);
            v.SetViewRange(viewRange);
            subT.Commit();
        }
        // Regenerates so the next view and the caller see the restored range.
        doc.Regenerate();
    }
}
    }

}
