/*
 * Reads and writes exterior opening auto-dimension conditions kept in extensible storage on
 * elements, and runs interior auto-dimensioning over chosen plan views. GetExtOpeningAutoDims
 * finds elements carrying the auto-dim entity and builds one model each through
 * GetExtOpeningAutoDim, which reads the stored "Conditions" list of sub-entities.
 * SaveExtOpeningAutoDims writes the same field names back, replacing any earlier entity, inside
 * its own Transaction. AddIntAutoDims reads project settings once. Then, for each selected plan
 * view with tagged lines, it widens the view range, collects walls, processes the dimension lines
 * and restores the range, all in SubTransactions that need an enclosing open Transaction.
 */
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;
using Autodesk.Revit.DB.ExtensibleStorage;
using GarbeRen.DataIsolation.DTOs;
using GarbeRen.DataIsolation.Daos;
using GarbeRen.DataIsolation.Daos.EntityDaos;
using GarbeRen.DataIsolation.Interfaces;
using GarbeRen.Revit.Helpers;
using GarbeRen.Revit.Models;
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq;

namespace GarbeRen.Revit
{
    public static partial class AutoDimTools
    {
        /// <summary>
        /// Collects from the whole document, or only from what is visible in v when v is given. A
        /// null or empty elems list means no filtering. Only models holding at least one condition
        /// are returned, so elements whose conditions were all skipped for missing views are
        /// dropped.
        /// </summary>
        public static List<ExtOpeningAutoDim> GetExtOpeningAutoDims(Document doc, List<Element> elems, View v = null)
        {
            Logger.LogDebug($"{nameof(AutoDimTools)}.{nameof(GetExtOpeningAutoDims)}");

            var autoDimSchema = SchemaProvider.ExtOpeningAutoDimSchema();
            var res = new List<ExtOpeningAutoDim>();
            var fec = v == null
                ? new FilteredElementCollector(doc)
                : new FilteredElementCollector(doc, v.Id);

            // One DAO is created per element just to test for a valid auto-dim entity. The query
            // is lazy and runs inside the foreach.
            var elements = fec.WhereElementIsNotElementType()
                              .Select(elem => new { elem, elemDao = ElementDaoFactory.Create(elem) })
                              .Where(a => a.elemDao.GetEntity(autoDimSchema).IsValid())
                              .Select(a => a.elem);

            foreach (var elem in elements)
            {
                //if filtering by elems, only add item to return list if elem was found on selected elems list
                if (elems != null && elems.Count >= 1 && elems.Where(e => e.Id == elem.Id).ToList().Count <= 0) continue;

                // The entity is read again here per element rather than reusing the DAO from the
                // filter.
                var autoDimSettings = GetExtOpeningAutoDim(doc, elem);
                if (autoDimSettings.Conditions.Count > 0)
                    res.Add(autoDimSettings);
            }

            return res;
        }

        /// <summary>
        /// Elem is always set on the result. Conditions is replaced with a fresh collection only
        /// when the element holds a valid auto-dim entity; otherwise the model keeps whatever its
        /// constructor provides.
        /// </summary>
        public static ExtOpeningAutoDim GetExtOpeningAutoDim(Document doc, Element elem)
        {
            Logger.LogDebug($"{nameof(AutoDimTools)}.{nameof(GetExtOpeningAutoDim)}");

            SchemaDto autoDimSchema = SchemaProvider.ExtOpeningAutoDimSchema();
            var res = new ExtOpeningAutoDim();
            res.Elem = elem;

            var elemDao = ElementDaoFactory.Create(elem);
            if (elemDao.GetEntity(autoDimSchema).IsValid())
            {
                var entityDao = elemDao.GetEntity(autoDimSchema);
                res.Conditions = new ObservableCollection<ExtOpeningAutoDimCond>();
                var entities = entityDao.Get<IList<Entity>>("Conditions");
                foreach (var entity in entities)
                {
                    ExtOpeningAutoDimCond autoDimCon = new ExtOpeningAutoDimCond(res, "");
                    // The view id is read before the other fields because the view check below
                    // decides whether the rest of this condition is read at all.
                    autoDimCon.ViewId = entity.Get<ElementId>("View");
                    try
                    {
                        // A condition whose view no longer exists is skipped, and the others are kept.
                        var condView = doc.GetElement(autoDimCon.ViewId);
                        if (condView == null) continue;
                        autoDimCon.ViewName = condView.Name;
                    }
                    catch (Exception ex)
                    {
                        Logger.LogWarning(ex);
                        // If reading any stored view fails, the whole result is thrown away.
                        // The element is then returned below with no conditions read from storage.
                        res = null;
                        break;
                    }
                    // These field names must match the ones written in SaveExtOpeningAutoDims.
                    autoDimCon.IsFront = entity.Get<bool>("IsFront");
                    autoDimCon.IsBack = entity.Get<bool>("IsBack");
                    autoDimCon.IsLeft = entity.Get<bool>("IsLeft");
                    autoDimCon.IsRight = entity.Get<bool>("IsRight");
                    autoDimCon.DimLeft = entity.Get<bool>("DimLeft");
                    autoDimCon.DimRight = entity.Get<bool>("DimRight");
                    autoDimCon.DimCenter = entity.Get<bool>("DimCenter");
                    autoDimCon.Rule = entity.Get<string>("Rule");
                    res.Conditions.Add(autoDimCon);
                }

            }

            // Only reached as null after the catch above, so a failed read still returns a model
            // bound to the element.
            if (res == null)
            {
                res = new ExtOpeningAutoDim();
                res.Elem = elem;
            }

            return res;
        }

        /// <summary>
        /// Starts its own Transaction, so it must be called while no other transaction is open on
        /// doc. For every element in opt.Elems, the old entity is deleted first and a new one is
        /// written only when conditions exist, so an empty Conditions list clears the storage.
        /// </summary>
        public static void SaveExtOpeningAutoDims(Document doc, ExtOpeningAutoDim opt)
        {
            Logger.LogDebug($"{nameof(AutoDimTools)}.{nameof(SaveExtOpeningAutoDims)}");
            using (var tX = new Transaction(doc, "Save Exterior Opening Auto Dim"))
            {
                tX.Start();

                var autoDimSchema = SchemaProvider.ExtOpeningAutoDimSchema();
                var autoDimCondSchema = SchemaProvider.ExtOpeningAutoDimConditionSchema();

                foreach (var elem in opt.Elems)
                {
                    var elemDao = ElementDaoFactory.Create(elem);
                    if (elemDao.GetEntity(autoDimSchema).IsValid())
                        elemDao.DeleteEntity(autoDimSchema);

                    if (opt.Conditions.Count > 0)
                    {
                        var entities = new List<Entity>();
                        foreach (var cond in opt.Conditions)
                        {
                            var entityDao = EntityDao.EntityDaoFactory.CreateFromSchema(autoDimCondSchema);
                            // Saving uses SelView, while reading fills ViewId, so SelView must be
                            // set on every condition before saving.
                            entityDao.Set("View", cond.SelView.Id);
                            entityDao.Set("IsFront", cond.IsFront);
                            entityDao.Set("IsBack", cond.IsBack);
                            entityDao.Set("IsLeft", cond.IsLeft);
                            entityDao.Set("IsRight", cond.IsRight);
                            entityDao.Set("DimLeft", cond.DimLeft);
                            entityDao.Set("DimRight", cond.DimRight);
                            entityDao.Set("DimCenter", cond.DimCenter);
                            // Rule must not be null; it is stored with surrounding whitespace
                            // trimmed.
                            entityDao.Set("Rule", cond.Rule.Trim());
                            // Each condition becomes a sub-entity of the condition schema; the raw
                            // Entity is unwrapped from the DAO so it can go into the parent's
                            // list.
                            var entity = (Entity)EntityDao.EntityDaoFactory.CreateFromDao(entityDao).WrappedObject;
                            entities.Add(entity);
                        }
                        // The entities list is rebuilt inside the element loop, so each element
                        // receives its own set of condition entities.
                        var autoDimEntityDao = EntityDao.EntityDaoFactory.CreateFromSchema(autoDimSchema);
                        autoDimEntityDao.Set<IList<Entity>>("Conditions", entities);
                        elemDao.SetEntity(autoDimEntityDao);
                    }
                }

                tX.Commit();
            }
        }

        /// <summary>
        /// Uses SubTransactions and Regenerate, so the caller must have a Transaction open on doc.
        /// Views are processed only if they are both in IntAutoDimViews and carry a valid view
        /// entity.
        /// </summary>
        public static void AddIntAutoDims(Document doc, List<ViewPlan> IntAutoDimViews)
        {
            Logger.LogDebug($"{nameof(AutoDimTools)}.{nameof(AddIntAutoDims)}");

            //Collector to find relevant walls
            IAutoDimWallCollectorStrategy wallCollector = new InteriorAutoDimWallCollectorStrategy();
            var autoDimType = SettingTools.GetElemIdProjectSetting(doc, SchemaProvider.AutoDimIntTypeSchema());
            // Falls back to the document's default linear dimension type when no project setting
            // is stored.
            autoDimType ??= doc.GetDefaultElementTypeId(ElementTypeGroup.LinearDimensionType);
            var dimensionType = (DimensionType)doc.GetElement(autoDimType);
            // The hide-dimensions setting is held in inches and is converted to a millimetre
            // display string for the view model.
            string dimHideValue = ConverterUnit.FromInchesToDisplayString(SettingTools.GetGeneralProjectSetting(doc, SchemaProvider.IntAutoDimHideDimensionsSchema(), false), doc.DisplayUnitSystem, UnitTypeId.Millimeters);
            string? dimRelocateValue = SettingTools.GetGeneralProjectSetting(doc, SchemaProvider.IntAutoDimRelocateDimensionsSchema(), true);

            var relocateDims = false;
            // A null relocate setting turns relocation off and uses an empty value. Any non-null
            // value, even an empty string, turns it on.
            if (dimRelocateValue is null)
                dimRelocateValue = "";
            else
                relocateDims = true;

            var lineSchema = SchemaProvider.InteriorAutoDimLineSchema();

            // Read the user's Wall Mode selection
            var wallModeSchema = SchemaProvider.IntAutoDimWallModeSchema();
            int wallModeValue = SettingTools.GetIntegerProjectSetting(doc, wallModeSchema);
            // Negative stored values fall back to mode 1. The integer is cast straight to the
            // enum, so stored values must follow its numbering.
            if (wallModeValue < 0) wallModeValue = 1;
            var selectedWallMode = (IntAutoDimWallMode)wallModeValue;

            var wallTypes = SettingTools.GetWallTypes(doc);

            var fec = new FilteredElementCollector(doc);
            fec.OfClass(typeof(ViewPlan));
            // Keeps only non-template plan views whose entity, under the schema resolved for that
            // view, is valid.
            var viewPlanDaos = fec.Select(vp => (ViewPlan)vp)
                                  .Select(vp => new { vp, vpDao = ElementDaoFactory.Create(vp) })
                                  .Select(a => new { a, entDao = a.vpDao.GetEntity(SchemaProvider.SolveViewSchema((ElementDao)a.vpDao)) })
                                  .Where(a => !a.a.vp.IsTemplate && a.entDao.IsValid())
                                  .Select(a => a.a.vp);

            foreach (var viewPlanDao in viewPlanDaos) {
                // Matched by Id.Value, so the ViewPlan objects passed in need not be the same
                // instances.
                if (!IntAutoDimViews.Select(v => v.Id.Value).Contains(viewPlanDao.Id.Value))
                    continue;
                var collector = new FilteredElementCollector(doc, viewPlanDao.Id);

                // Only lines carrying a valid interior auto-dim line entity take part. Views
                // without any are skipped before their view range is touched.
                var curveElements = collector.OfCategory(BuiltInCategory.OST_Lines)
                                             .OfType<CurveElement>();
                var curveElementsDaos = curveElements.Select(ceTmp => new { ceTmp, ceTmpDao = ElementDaoFactory.Create(ceTmp) })
                                                     .Where(a => a.ceTmpDao.GetEntity(lineSchema).IsValid())
                                                     .Select(a => a.ceTmp).ToList();

                if (curveElementsDaos.Count < 1)
                    continue;

                UIDocument uiDoc = new UIDocument(doc);

                var viewTmp = new GarbeRen.Revit.Models.ViewModel(viewPlanDao);
                InteriorDimensionManager.EnsureInteriorAutoDimViewModelInitialized(doc, viewTmp, dimensionType, dimHideValue, relocateDims, dimRelocateValue);
                // The display string is turned back into inches and split on commas; for example,
                // a value holding two comma-separated distances yields a two-entry array.
                var unsortedDistValues = ConverterUnit.FromDisplayToInchesString(viewTmp.IntAutoDimHideDims.UserInputTypeString, doc.DisplayUnitSystem, UnitTypeId.Millimeters).Split(",");

                IntAutoDimWallModeResolver.EnsureValidIntAutoDimWallMode(viewTmp, selectedWallMode);

                var wallTmps = new List<WallModel>();

                // The original bottom and view depth levels and offsets are saved so the third
                // SubTransaction can restore them.
                var vr = viewPlanDao.GetViewRange();
                var botOld = vr.GetLevelId(PlanViewPlane.BottomClipPlane);
                var depthOld = vr.GetLevelId(PlanViewPlane.ViewDepthPlane);

                var botOldOffset = vr.GetOffset(PlanViewPlane.BottomClipPlane);
                var depthOldOffset = vr.GetOffset(PlanViewPlane.ViewDepthPlane);

                var viewPlanLevel = (Level)doc.GetElement(vr.GetLevelId(PlanViewPlane.CutPlane));
                // The absolute cut height is the cut level's elevation plus its offset; a level at
                // 10 ft with a 4 ft offset gives 14 ft.
                var cutPlaneCalc = viewPlanLevel.Elevation + vr.GetOffset(PlanViewPlane.CutPlane);

                Level genLevel = viewPlanDao.GenLevel;

                // Bottom clip and view depth are moved to the view's generating level at offset 0.
                // Regenerate then applies the new range before walls are collected.
                using (SubTransaction subT = new SubTransaction(doc))
                {
                    subT.Start();
                    vr.SetLevelId(PlanViewPlane.BottomClipPlane, genLevel.Id);
                    vr.SetLevelId(PlanViewPlane.ViewDepthPlane, genLevel.Id);
                    vr.SetOffset(PlanViewPlane.BottomClipPlane, 0.0);
                    vr.SetOffset(PlanViewPlane.ViewDepthPlane, 0.0);
                    viewPlanDao.SetViewRange(vr);
                    subT.Commit();
                }
                doc.Regenerate();

                using (SubTransaction subT = new SubTransaction(doc))
                {
                    subT.Start();
                    //collect walls for intAutoDims
                    wallCollector.CollectAutoDimWalls(doc, viewPlanDao, cutPlaneCalc, wallTmps);

                    //handle interior dimensioning in every instance
                    InteriorDimensionManager.ProcessInteriorAutoDimensionLines(doc, viewTmp, viewPlanDao, curveElementsDaos, wallTmps, wallTypes, unsortedDistValues);
                    subT.Commit();
                }

                // Puts back the saved levels and offsets, then regenerates, so the view range ends
                // as it started.
                using (SubTransaction subT = new SubTransaction(doc))
                {
                    subT.Start();
                    vr.SetLevelId(PlanViewPlane.BottomClipPlane, botOld);
                    vr.SetLevelId(PlanViewPlane.ViewDepthPlane, depthOld);
                    vr.SetOffset(PlanViewPlane.BottomClipPlane, botOldOffset);
                    vr.SetOffset(PlanViewPlane.ViewDepthPlane, depthOldOffset);

                    viewPlanDao.SetViewRange(vr);
                    subT.Commit();
                }
                doc.Regenerate();
            }
        }
    }

}
