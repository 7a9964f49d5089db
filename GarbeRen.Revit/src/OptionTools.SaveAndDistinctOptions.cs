/*
 * Writes option settings into Revit extensible storage and groups elements that share equal option
 * settings. The save methods first remove any entity the element already holds under the option
 * schema. They then build condition entities from the model's conditions, wrap them in a list
 * under "Conditions" (or "Options" for batch property options, which live on the project
 * information element) and attach the result to the element. The first four methods start and
 * commit their own transaction. The batch property add and delete methods and RemoveException
 * start none, so they must run while the caller holds one open. The GetDistinct methods read each
 * element's option and collect elements with duplicate options into one shared option object.
 */
using Autodesk.Revit.DB;
using Autodesk.Revit.DB.ExtensibleStorage;
using GarbeRen.DataIsolation.DTOs;
using GarbeRen.DataIsolation.Interfaces;
using GarbeRen.Revit.Helpers;
using GarbeRen.Revit.Models;
using System;
using System.Collections.Generic;
using System.Linq;
using static GarbeRen.DataIsolation.MapperFactory;

namespace GarbeRen.Revit
{
    public static partial class OptionTools
    {

        /// <summary>
        /// Stores one linked-file option on every element in opt.Elems, inside a single transaction
        /// that is committed only after the loop finishes.
        /// </summary>
        public static void SaveLinkedFileOptions(Document doc, LinkedFileOpt opt)
        {
            Logger.LogDebug($"{nameof(OptionTools)}.{nameof(SaveLinkedFileOptions)}");

            using (Transaction transaction = new(doc, "Save Linked File Option"))
            {
                transaction.Start();

                SchemaDto linkOptionsSchema = SchemaProvider.LinkedFileOptionSchema();
                SchemaDto conditionSchema = SchemaProvider.LinkedFileOptionConditionSchema();

                // Every element gets the same conditions, because the one opt object is shared by
                // all elements grouped into opt.Elems.
                foreach (Element elem  in opt.Elems)
                {
                    IElementDao linkElementDao = ElementDaoFactory.Create(elem);

                    // Any stored option is removed first, so when no conditions are written below,
                    // the element ends up with no option entity at all; this is how an option is
                    // cleared.
                    if (linkElementDao.GetEntity(linkOptionsSchema).IsValid())
                        linkElementDao.DeleteEntity(linkOptionsSchema);

                    // Only the first condition's Rule is tested. An empty list or a blank first
                    // rule means nothing is stored for any element.
                    if (opt.Conditions.Count > 0 &&
                        !string.IsNullOrEmpty(opt.Conditions[0].Rule))
                    {
                        // The list is rebuilt for each element, so each element receives its own
                        // set of condition entities.
                        List<Entity> conditions = [];

                        foreach (var cond in opt.Conditions)
                        {
                            IEntityDao entityDao = EntityDao.EntityDaoFactory.CreateFromSchema(conditionSchema);

                            // The rule is trimmed before it is stored; the two file paths are
                            // stored as given.
                            entityDao.Set("Rule", cond.Rule.Trim());
                            entityDao.Set("FileAddress", cond.CurrentFilePath);
                            entityDao.Set("NewFileAddress", cond.NewFilePath);

                            // The DAO's wrapped object is the Revit Entity filled by the Set calls
                            // above, and a new Entity built from it goes into the list.
                            Entity entity = (Entity)entityDao.WrappedObject;
                            conditions.Add(new Entity(entity));
                        }

                        // The outer option entity holds only the list of condition entities, under
                        // "Conditions".
                        var entDao = EntityDao.EntityDaoFactory.CreateFromSchema(linkOptionsSchema);
                        entDao.Set("Conditions", conditions);

                        linkElementDao.SetEntity(entDao);
                    }
                }

                transaction.Commit();
            }
        }

        /// <summary>
        /// Follows the same delete-then-rebuild pattern as linked files, but each condition also
        /// carries translate, rotate, mirror and copy settings. The method also writes cleaned
        /// values back onto the condition objects themselves.
        /// </summary>
        public static void SaveTransformOptions(Document doc, TransformOpt opt)
        {
            Logger.LogDebug($"{nameof(OptionTools)}.{nameof(SaveTransformOptions)}");

            using (Transaction transaction = new(doc, "Save Transform Option"))
            {
                transaction.Start();

                SchemaDto optionSchema = SchemaProvider.TransformOptionSchema();
                SchemaDto conditionSchema = SchemaProvider.TransformOptionConditionSchema();

                foreach (Element elem in opt.Elems)
                {
                    IElementDao transDao = ElementDaoFactory.Create(elem);

                    if (transDao.GetEntity(optionSchema).IsValid())
                        transDao.DeleteEntity(optionSchema);

                    if (opt.Conditions.Count > 0 &&
                        !string.IsNullOrEmpty(opt.Conditions[0].Rule))
                    {
                        List<Entity> conditions = [];

                        foreach (var cond in opt.Conditions)
                        {
                            IEntityDao entityDao = EntityDao.EntityDaoFactory.CreateFromSchema(conditionSchema);
                            entityDao.Set("Rule", cond.Rule.Trim());
                            entityDao.Set("Translate", cond.Translate);
                            // Offsets are written only when Translate is true; otherwise X, Y and
                            // Z are left unset in the entity.
                            if (cond.Translate)
                            {
                                // Rounding changes the model as well, so the value held in memory
                                // after saving matches the stored one; for example, 12.3456789
                                // becomes 12.345679.
                                cond.X.UserInputTypeDouble = Math.Round(cond.X.UserInputTypeDouble, 6);
                                cond.Y.UserInputTypeDouble = Math.Round(cond.Y.UserInputTypeDouble, 6);
                                cond.Z.UserInputTypeDouble = Math.Round(cond.Z.UserInputTypeDouble, 6);

                                // Each offset goes through ConverterUnit with the document's
                                // display unit system and millimeters, and is stored tagged with
                                // the inches unit id.
                                ForgeTypeIdDto ftd = MapperFactory.GetForgeTypeIdMapper().MapToDto(UnitTypeId.Inches);
                                entityDao.Set(nameof(cond.X), ConverterUnit.FromDisplayToInchesDouble(cond.X.UserInputTypeDouble, doc.DisplayUnitSystem, UnitTypeId.Millimeters), ftd);
                                entityDao.Set(nameof(cond.Y), ConverterUnit.FromDisplayToInchesDouble(cond.Y.UserInputTypeDouble, doc.DisplayUnitSystem, UnitTypeId.Millimeters), ftd);
                                entityDao.Set(nameof(cond.Z), ConverterUnit.FromDisplayToInchesDouble(cond.Z.UserInputTypeDouble, doc.DisplayUnitSystem, UnitTypeId.Millimeters), ftd);
                            }

                            entityDao.Set("Rotate", cond.Rotate);
                            if (cond.Rotate)
                            {
                                // A plane reference is written only when the plane exists and is
                                // still valid. A deleted plane leaves the field unset while Rotate
                                // stays true.
                                if (cond.RotatePlane1 != null && cond.RotatePlane1.IsValidObject)
                                    entityDao.Set("RotatePlane1", cond.RotatePlane1.Id);

                                if (cond.RotatePlane2 != null && cond.RotatePlane2.IsValidObject)
                                    entityDao.Set("RotatePlane2", cond.RotatePlane2.Id);

                                // The angle is stored as entered, tagged with the degrees unit id.
                                ForgeTypeIdDto ftd = MapperFactory.GetForgeTypeIdMapper().MapToDto(UnitTypeId.Degrees);
                                entityDao.Set("RotateAngle", cond.RotateAngle, ftd);
                            }
                            else
                            {
                                // When rotation is off, the model's rotation fields are reset, so
                                // stale planes or a stale angle do not stay on the in-memory
                                // condition.
                                cond.RotatePlane1 = null;
                                cond.RotatePlane2 = null;
                                cond.RotatePlanesSet = false;
                                cond.RotateAngle = 0.0;
                            }
                            entityDao.Set("Mirror", cond.Mirror);
                            // The Mirror flag is stored as chosen, but the plane is written only
                            // when Mirror is on and the plane is valid. In every other case,
                            // including Mirror true with a missing plane, the model's plane is
                            // cleared and MirrorPlaneSet becomes false.
                            if (cond.Mirror && cond.MirrorPlane != null && cond.MirrorPlane.IsValidObject)
                                entityDao.Set("MirrorPlane", cond.MirrorPlane.Id);
                            else
                            {
                                cond.MirrorPlane = null;
                                cond.MirrorPlaneSet = false;
                            }
                            entityDao.Set("Copy", cond.Copy);

                            Entity entity = (Entity)entityDao.WrappedObject;
                            conditions.Add(new Entity(entity));
                        }

                        var entDao = EntityDao.EntityDaoFactory.CreateFromSchema(optionSchema);
                        entDao.Set("Conditions", conditions);

                        transDao.SetEntity(entDao);
                    }
                }

                transaction.Commit();
            }
        }

        /// <summary>
        /// Stores or clears the marker value on a view section. A null Marker means unset: the
        /// existing entity is deleted and nothing new is written.
        /// </summary>
        public static void SaveViewSectionMarker(Document doc, ViewSectionModel vsm)
        {
            Logger.LogDebug($"{nameof(OptionTools)}.{nameof(SaveViewSectionMarker)}");

            try
            {
                using (Transaction transaction = new(doc, "Set/Unset ViewSection Marker Location"))
                {
                    transaction.Start();

                    SchemaDto saveViewSectionMarkersAtSchema = SchemaProvider.ViewSectionMarkerSchema();

                    // The entity is kept on the view element itself.
                    IElementDao viewElementDao = ElementDaoFactory.Create(vsm.View);

                    if (viewElementDao.GetEntity(saveViewSectionMarkersAtSchema).IsValid())
                        viewElementDao.DeleteEntity(saveViewSectionMarkersAtSchema);

                    if (vsm.Marker != null)
                    {
                        IEntityDao entDao = EntityDao.EntityDaoFactory.CreateFromSchema(saveViewSectionMarkersAtSchema);

                        // The marker value is stored tagged with the custom unit id.
                        ForgeTypeIdDto ftdCustom = MapperFactory.GetForgeTypeIdMapper().MapToDto(UnitTypeId.Custom);
                        entDao.Set("Value", vsm.Marker, ftdCustom);

                        viewElementDao.SetEntity(entDao);
                    }

                    transaction.Commit();
                }
            }
            catch (Exception e)
            {
                // On any exception the error is shown and logged, and the method returns without
                // rethrowing. The transaction is left uncommitted when the using block ends.
                Logger.messageLogProvider.ShowErrorDialogWhenUnhandledExceptionWithErrorLevel("saving View Section Marker");
                Logger.LogError(nameof(SaveViewSectionMarker), e);
                return;
            }
        }

        /// <summary>
        /// Unlike the linked-file and transform saves, this targets a single element and always
        /// writes an option entity. An empty opt.Conditions therefore leaves an empty "Conditions"
        /// list rather than no entity.
        /// </summary>
        public static void SaveGlobalParameterOption(Document doc, GlobalParameterOpt opt)
        {
            Logger.LogDebug($"{nameof(OptionTools)}.{nameof(SaveGlobalParameterOption)}");

            using (Transaction transaction = new(doc, "Save Global Parameter Option"))
            {
                transaction.Start();

                SchemaDto optionSchema = SchemaProvider.GlobalParameterOptionSchema();
                SchemaDto conditionSchema = SchemaProvider.GlobalParameterOptionConditionSchema();
                IElementDao globalParamController = ElementDaoFactory.Create(opt.Elem);

                if (globalParamController.GetEntity(optionSchema).IsValid())
                    globalParamController.DeleteEntity(optionSchema);

                List<Entity> conditions = [];

                foreach (var cond in opt.Conditions)
                {
                    IEntityDao entityDao = EntityDao.EntityDaoFactory.CreateFromSchema(conditionSchema);
                    entityDao.Set("Rule", cond.Rule.Trim());
                    // The value is stored as a string whatever the parameter's type.
                    entityDao.Set("ValueAsString", cond.OptValue);

                    Entity entity = (Entity)entityDao.WrappedObject;
                    conditions.Add(new Entity(entity));
                }

                var entDao = EntityDao.EntityDaoFactory.CreateFromSchema(optionSchema);
                entDao.Set("Conditions", conditions);

                globalParamController.SetEntity(entDao);

                transaction.Commit();
            }
        }

        /// <summary>
        /// Appends one batch property option to the list kept on the project information element.
        /// No transaction is started here, so the caller must have one open for the final
        /// SetEntity.
        /// </summary>
        public static void AddBatchPropertyOption(Document doc, BatchPropertyOpt bpo)
        {
            Logger.LogDebug($"{nameof(OptionTools)}.{nameof(AddBatchPropertyOption)}");

            // The first project information element acts as the shared holder for all batch
            // property options in the document.
            var bpoController = new FilteredElementCollector(doc).OfCategory(BuiltInCategory.OST_ProjectInformation).ElementAtOrDefault(0);
            IElementDao batchPropertyOptionsDao = ElementDaoFactory.Create(bpoController);

            SchemaDto schemaOptions = SchemaProvider.BatchPropertyOptionsSchema();
            SchemaDto schemaOption = SchemaProvider.BatchPropertyOptionSchema();
            SchemaDto schemaPropOpt = SchemaProvider.PropertyOptionSchema();
            SchemaDto schemaPropOptCond = SchemaProvider.PropertyOptionConditionSchema();
            SchemaDto schemaBPOFilter = SchemaProvider.BatchPropertyOptionFilterSchema();
            SchemaDto schemaBPOFilterCond = SchemaProvider.BatchPropertyOptionFilterConditionSchema();

            IEntityDao optionsEntDao = batchPropertyOptionsDao.GetEntity(schemaOptions);

            IList<Entity> entOptions;
            // When no options entity exists yet, a new one with an empty list is created, so the
            // first added option starts the list.
            if (optionsEntDao.IsValid())
                entOptions = optionsEntDao.Get<IList<Entity>>("Options");
            else
            {
                optionsEntDao = EntityDao.EntityDaoFactory.CreateFromSchema(schemaOptions);
                entOptions = [];
            }

            IEntityDao optionEntDao = EntityDao.EntityDaoFactory.CreateFromSchema(schemaOption);
            IEntityDao propOptEntDao = EntityDao.EntityDaoFactory.CreateFromSchema(schemaPropOpt);

            IList<Entity> propOptConds = [];

            // Each condition's value goes into exactly one field, AsElementId or AsString.
            foreach (var cond in bpo.PropertyOpt.Conditions)
            {
                IEntityDao pOptCondDao = EntityDao.EntityDaoFactory.CreateFromSchema(schemaPropOptCond);
                pOptCondDao.Set("Rule", cond.Rule.Trim());
                // A null ParameterId is stored as InvalidElementId, and so is a null ElementId
                // below.
                pOptCondDao.Set("ParameterId", cond.ParameterId ?? ElementId.InvalidElementId);

                // The checks run in order: ElementId storage, then a parameter with enum values,
                // then Yes/No, then any other type. A Yes/No value becomes "1" or "0" via
                // Convert.ToInt32, so true is stored as "1".
                if (cond.SelProperty.Parameter.StorageType == StorageType.ElementId)
                    pOptCondDao.Set("AsElementId", cond.ElementId ?? ElementId.InvalidElementId);

                else if (cond.SelProperty.EnumValues.Count > 0)
                    pOptCondDao.Set("AsString", cond.SelEnumValue.Value.ToString());

                else if (cond.SelProperty.Parameter.Definition.GetDataType().Equals(SpecTypeId.Boolean.YesNo))
                    pOptCondDao.Set("AsString", Convert.ToInt32(cond.YesNoValue).ToString());

                else
                    pOptCondDao.Set("AsString", cond.OptValue);

                Entity entity = (Entity)pOptCondDao.WrappedObject;
                propOptConds.Add(new Entity(entity));
            }

            propOptEntDao.Set("Conditions", propOptConds);


            // The GUID in bpo.Id is what DeleteBatchPropertyOption and RemoveException use to find
            // this option later.
            optionEntDao.Set("GUID", bpo.Id);
            optionEntDao.Set("Name", bpo.Name);
            // The category is taken from the property option's element, so that element must have
            // a category.
            optionEntDao.Set("Category", bpo.PropertyOpt.Elem.Category.Id);
            optionEntDao.Set("IsDisabled", bpo.IsDisabled);
            Entity propOptEnt = (Entity)propOptEntDao.WrappedObject;
            optionEntDao.Set("PropertyOption", propOptEnt);

            IList<Entity> filters = [];

            foreach (var filter in bpo.Filters)
            {
                // Filters with no conditions are skipped and are not persisted.
                if (filter.Conditions.Count < 1) continue;

                IEntityDao filterEntDao = EntityDao.EntityDaoFactory.CreateFromSchema(schemaBPOFilter);

                IList<Entity> filterConds = [];
                foreach (var cond in filter.Conditions)
                {
                    IEntityDao propOptDao = EntityDao.EntityDaoFactory.CreateFromSchema(schemaBPOFilterCond);
                    propOptDao.Set("ParameterId", cond.ParameterId ?? ElementId.InvalidElementId);
                    propOptDao.Set("IsEqual", cond.IsEqual);
                    // Uses the same value-selection order as the property option conditions, with
                    // an added IsEqual flag.
                    if (cond.SelProperty.Parameter.StorageType == StorageType.ElementId)
                        propOptDao.Set("AsElementId", cond.ElementId ?? ElementId.InvalidElementId);

                    else if (cond.SelProperty.EnumValues.Count > 0)
                        propOptDao.Set("AsString", cond.SelEnumValue.Value.ToString());

                    else if (cond.SelProperty.Parameter.Definition.GetDataType().Equals(SpecTypeId.Boolean.YesNo))
                        propOptDao.Set("AsString", Convert.ToInt32(cond.YesNoValue).ToString());

                    else
                        propOptDao.Set("AsString", cond.OptValue);

                    Entity filterCondEnt = (Entity)propOptDao.WrappedObject;
                    filterConds.Add(filterCondEnt);
                }
                filterEntDao.Set("Conditions", filterConds);

                Entity propOptEntFil = (Entity)filterEntDao.WrappedObject;

                filters.Add(propOptEntFil);
            }

            optionEntDao.Set("Filters", filters);

            Entity optionEnt = (Entity)optionEntDao.WrappedObject;
            // The new option is appended to the end of the list read from storage, and existing
            // entries keep their order.
            entOptions.Add(optionEnt);

            optionsEntDao.Set("Options", entOptions);

            // Writing the options entity replaces the earlier one on the project information
            // element.
            batchPropertyOptionsDao.SetEntity(optionsEntDao);
        }

        /// <summary>
        /// Removes the option whose GUID equals bpo.Id from the stored list. When PurgeExceptions
        /// is true, it also removes that GUID from every element's include and exclude lists. No
        /// transaction is started here.
        /// </summary>
        public static void DeleteBatchPropertyOption(Document doc, BatchPropertyOpt bpo, bool PurgeExceptions = false)
        {
            Logger.LogDebug($"{nameof(OptionTools)}.{nameof(DeleteBatchPropertyOption)}");

            var bpoController = new FilteredElementCollector(doc).OfCategory(BuiltInCategory.OST_ProjectInformation).ElementAtOrDefault(0);
            IElementDao batchPropertyOptionsDao = ElementDaoFactory.Create(bpoController);

            SchemaDto schemaOptions = SchemaProvider.BatchPropertyOptionsSchema();

            IEntityDao optionsEntDao = batchPropertyOptionsDao.GetEntity(schemaOptions);

            if (optionsEntDao.IsValid())
            {
                // The null check covers an entity that exists but has no readable list.
                IList<Entity> entOptions = optionsEntDao.Get<IList<Entity>>("Options");

                if (entOptions != null)
                {
                    Entity ent = null;
                    foreach (var option in entOptions)
                    {
                        // Each stored entity is turned back into a model through
                        // GetBatchPropertyOption only to compare GUIDs, and the first match is the
                        // one removed.
                        var opt = GetBatchPropertyOption(doc, option);
                        if (opt.Id == bpo.Id)
                        {
                            ent = option;
                            break;
                        }
                    }

                    if (ent != null)
                    {
                        entOptions.Remove(ent);

                        // An emptied list is not stored; the whole options entity is deleted
                        // instead, so a later add starts from a fresh entity.
                        if (entOptions.Count > 0)
                        {
                            optionsEntDao.Set("Options", entOptions);
                            batchPropertyOptionsDao.SetEntity(optionsEntDao);
                        }
                        else
                            batchPropertyOptionsDao.DeleteEntity(schemaOptions);
                    }
                }
            }

            if (PurgeExceptions)
            {
                SchemaDto schemaExclude = SchemaProvider.ExcludeBatchOptionsSchema();
                SchemaDto schemaInclude = SchemaProvider.IncludeBatchOptionsSchema();

                // The purge visits every non-type element in the document, so its cost grows with
                // the size of the model.
                FilteredElementCollector collector = new(doc);
                collector.WhereElementIsNotElementType();
                foreach (var elem in collector.ToElements())
                {
                    RemoveException(elem, bpo.Id, schemaExclude);
                    RemoveException(elem, bpo.Id, schemaInclude);
                }
            }

        }

        /// <summary>
        /// Removes one GUID from the "GUIDS" list kept under the given schema on an element, and
        /// deletes the entity when the list ends up empty. An element without that entity is left
        /// unchanged.
        /// </summary>
        public static void RemoveException(Element elem, Guid guid, SchemaDto schem)
        {
            Logger.LogDebug($"{nameof(OptionTools)}.{nameof(RemoveException)}");

            IElementDao elemDao = ElementDaoFactory.Create(elem);

            IEntityDao optionsEntDao = elemDao.GetEntity(schem);

            if (optionsEntDao.IsValid())
            {
                var guids = optionsEntDao.Get<IList<Guid>>("GUIDS");

                // Guid.Empty marks "not found", so a call with guid equal to Guid.Empty never
                // removes anything.
                Guid g = Guid.Empty;
                foreach (var i in guids)
                {
                    if (i == guid)
                    {
                        g = i;
                        break;
                    }
                }

                if (g != Guid.Empty)
                {
                    // List.Remove drops only the first matching entry.
                    guids.Remove(g);

                    if (guids.Count < 1) elemDao.DeleteEntity(schem);
                    else
                    {
                        optionsEntDao.Set("GUIDS", guids);
                        elemDao.SetEntity(optionsEntDao);
                    }
                }
            }
        }

        /// <summary>
        /// Groups elements by equal object options. Each element's option is compared with the
        /// groups found so far through FindDuplicate. On a match the element joins that group;
        /// otherwise the new option becomes a group holding that element. Groups keep first-seen
        /// order: for elements A, B, C where C's option duplicates A's, the result is [A, C] and
        /// [B].
        /// </summary>
        public static List<ObjectOpt> GetDistinctObjectOptions(List<Element> _elems)
        {
            Logger.LogDebug($"{nameof(OptionTools)}.{nameof(GetDistinctObjectOptions)}");

            List<ObjectOpt> uniqueoos = [];

            foreach (var elem in _elems)
            {
                ObjectOpt oo = GetObjectOption(elem);

                var uniqueoo = oo.FindDuplicate(uniqueoos);

                if (uniqueoo == null)
                {
                    oo.Elems.Add(elem);
                    uniqueoos.Add(oo);
                }
                else uniqueoo.Elems.Add(elem);
            }

            return uniqueoos;
        }

        /// <summary>
        /// Uses the same grouping as GetDistinctObjectOptions, applied to property options read
        /// with the flag set to true.
        /// </summary>
        public static List<PropertyOpt> GetDistinctPropertyOptions(Document doc, List<Element> _elems)
        {
            Logger.LogDebug($"{nameof(OptionTools)}.{nameof(GetDistinctPropertyOptions)}");
            List<PropertyOpt> uniquepos = [];

            foreach (var elem in _elems)
            {
                PropertyOpt po = GetPropertyOption(doc, elem, true);

                var uniquepo = po.FindDuplicate(uniquepos);

                if (uniquepo == null)
                {
                    po.Elems.Add(elem);
                    uniquepos.Add(po);
                }
                else uniquepo.Elems.Add(elem);
            }

            return uniquepos;
        }

        /// <summary>
        /// Uses the same grouping for linked-file options, read with the flag set to false. Each
        /// returned group can be passed to SaveLinkedFileOptions, which writes to every element in
        /// its Elems.
        /// </summary>
        public static List<LinkedFileOpt> GetDistinctLinkedFileOptions(Document doc, List<Element> _elems)
        {
            Logger.LogDebug($"{nameof(OptionTools)}.{nameof(GetDistinctLinkedFileOptions)}");

            List<LinkedFileOpt> uniquelfos = [];

            foreach (var elem in _elems)
            {
                LinkedFileOpt o = GetLinkedFileOption(doc, elem, false);

                var unique = o.FindDuplicate(uniquelfos);

                if (unique == null)
                {
                    o.Elems.Add(elem);
                    uniquelfos.Add(o);
                }
                else unique.Elems.Add(elem);
            }

            return uniquelfos;
        }

        /// <summary>
        /// Uses the same grouping for transform options. A returned object can be edited and passed
        /// to SaveTransformOptions, which stores it on every element in Elems.
        /// </summary>
        public static List<TransformOpt> GetDistinctTransformOptions(Document doc, List<Element> _elems)
        {
            Logger.LogDebug($"{nameof(OptionTools)}.{nameof(GetDistinctTransformOptions)}");

            List<TransformOpt> uniquetos = [];

            foreach (var elem in _elems)
            {
                TransformOpt o = GetTransformOption(doc, elem);

                var unique = o.FindDuplicate(uniquetos);

                if (unique == null)
                {
                    o.Elems.Add(elem);
                    uniquetos.Add(o);
                }
                else unique.Elems.Add(elem);
            }

            return uniquetos;
        }

        /// <summary>
        /// Uses the same grouping for opening auto-dimension settings read through AutoDimTools.
        /// </summary>
        public static List<ExtOpeningAutoDim> GetDistinctExtOpeningAutoDims(Document doc, List<Element> _elems)
        {
            Logger.LogDebug($"{nameof(OptionTools)}.{nameof(GetDistinctExtOpeningAutoDims)}");

            List<ExtOpeningAutoDim> uniqueAutoDims = [];

            foreach (var elem in _elems)
            {
                ExtOpeningAutoDim aod = AutoDimTools.GetExtOpeningAutoDim(doc, elem);

                var unique = aod.FindDuplicate(uniqueAutoDims);

                if (unique == null)
                {
                    aod.Elems.Add(elem);
                    uniqueAutoDims.Add(aod);
                }
                else unique.Elems.Add(elem);
            }

            return uniqueAutoDims;
        }

    }
}
