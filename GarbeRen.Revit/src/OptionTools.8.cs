/*
 * Persists per-element option settings (linked file, transform, view section marker, global
 * parameter and batch property options) as Revit extensible storage entities, and groups elements
 * by equal options for editing. Each Save method opens its own transaction, removes any entity of
 * the target schema from the element, and then writes a new one built from condition sub-entities.
 * Batch property options live in one list entity on the project information element.
 * AddBatchPropertyOption appends to that list and DeleteBatchPropertyOption removes from it,
 * optionally clearing the option's GUID from per-element include and exclude lists. The
 * GetDistinct methods merge elements whose options FindDuplicate reports as equal.
 */
using Autodesk.Revit.DB;
using Autodesk.Revit.DB.Analysis;
using Autodesk.Revit.DB.ExtensibleStorage;
using Autodesk.Revit.UI;
using GarbeRen.Common.Extensions;
using GarbeRen.Common;
using GarbeRen.DataIsolation;
using GarbeRen.DataIsolation.DTOs;
using GarbeRen.DataIsolation.Interfaces;
using GarbeRen.Revit.Helpers;
using GarbeRen.Revit.Models;
using System;
using System.Collections;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using System.Runtime.CompilerServices;

namespace GarbeRen.Revit
{
    public static partial class OptionTools
    {
        /// <summary>
        /// Writes the same condition list to every element in opt.Elems inside one transaction, so
        /// either all of them are written or the transaction is not committed.
        /// </summary>
        public static void SaveLinkedFileOptions(Document doc, LinkedFileOpt opt)
        {
            Logger.LogDebug($"{nameof(OptionTools)}.{nameof(SaveLinkedFileOptions)}");

            using (var trans = new Transaction(doc, "Save Linked File Option"))
            {
                trans.Start();

                // The outer schema holds a "Conditions" array whose items use the condition
                // schema, so both schemas are fetched once, before the element loop.
                var schem = SchemaProvider.LinkedFileOptionSchema();
                var schemCond = SchemaProvider.LinkedFileOptionConditionSchema();
                foreach (var elem in opt.Elems)
                {
                    var elemDao = ElementDaoFactory.Create(elem);
                    if (elemDao.GetEntity(schem).IsValid())
                        elemDao.DeleteEntity(schem); // Delete previous seting to avoid SchemaExists Error //
                    // If the list is empty or its first rule is null or empty, the element keeps
                    // no entity at all: the old one was just removed and nothing replaces it. For
                    // example, Conditions = [{Rule:""}] clears the stored option.
                    if (opt.Conditions.Count > 0 && !string.IsNullOrEmpty(opt.Conditions[0].Rule))
                    {
                        var conditionsArray = new List<Entity>();

                        foreach (var condition in opt.Conditions)
                        {
                            // Each condition becomes its own sub-entity holding the trimmed rule
                            // plus the current and new file paths.
                            var conditionEntity = EntityDao.EntityDaoFactory.CreateFromSchema(schemCond);

                            conditionEntity.Set<string>("Rule", condition.Rule.Trim());
                            conditionEntity.Set<string>("FileAddress", condition.CurrentFilePath);
                            conditionEntity.Set<string>("NewFileAddress", condition.NewFilePath);
                            // The DAO's wrapped Revit Entity is copied into a new Entity before it
                            // goes into the array that is set on the parent.
                            var wrappedObject = (Entity)conditionEntity.WrappedObject;
                            conditionsArray.Add(new Entity(wrappedObject));
                        }
                        // The parent entity is built once per element from the full condition
                        // array, then attached to the element through its DAO.
                        var entity = EntityDao.EntityDaoFactory.CreateFromSchema(schem);

                        entity.Set<IList<Entity>>("Conditions", conditionsArray);
                        elemDao.SetEntity(entity);
                    }
                }
                trans.Commit();
            }
        }

        /// <summary>
        /// Has the same delete-then-write flow as SaveLinkedFileOptions, but each condition stores
        /// translate, rotate, mirror and copy settings. It also changes the passed condition
        /// objects: coordinates are rounded, and unused rotate or mirror data is reset.
        /// </summary>
        public static void SaveTransformOptions(Document doc, TransformOpt opt)
        {
            Logger.LogDebug($"{nameof(OptionTools)}.{nameof(SaveTransformOptions)}");
            using (var trans = new Transaction(doc, "Save Transform Option"))
            {
                trans.Start();

                var schem = SchemaProvider.TransformOptionSchema();
                var schemCond = SchemaProvider.TransformOptionConditionSchema();
                foreach (var elem in opt.Elems)
                {
                    var elemDao = ElementDaoFactory.Create(elem);
                    if (elemDao.GetEntity(schem).IsValid())
                        elemDao.DeleteEntity(schem); // Delete previous seting to avoid SchemaExists Error //
                    if (opt.Conditions.Count > 0 && !string.IsNullOrEmpty(opt.Conditions[0].Rule))
                    {
                        var conditionsArray = new List<Entity>();

                        foreach (var condition in opt.Conditions)
                        {
                            var conditionEntity = EntityDao.EntityDaoFactory.CreateFromSchema(schemCond);

                            conditionEntity.Set<string>("Rule", condition.Rule.Trim());
                            conditionEntity.Set<bool>("Translate", condition.Translate);
                            // Offsets are stored only when Translate is set; otherwise the X, Y
                            // and Z fields are left unset on the sub-entity.
                            if (condition.Translate)
                            {
                                // Rounding writes back into the caller's condition, so the model
                                // shows the stored precision afterwards; for example, 12.3456789
                                // becomes 12.345679.
                                condition.X.UserInputTypeDouble = Math.Round(condition.X.UserInputTypeDouble, 6);
                                condition.Y.UserInputTypeDouble = Math.Round(condition.Y.UserInputTypeDouble, 6);
                                condition.Z.UserInputTypeDouble = Math.Round(condition.Z.UserInputTypeDouble, 6);
                                // Each coordinate is passed through ConverterUnit with the
                                // document's display unit system and millimeters, and is stored
                                // with the inch unit id mapped to a DTO.
                                var forgeTypeIdInches = MapperFactory.GetForgeTypeIdMapper().MapToDto(UnitTypeId.Inches);
                                conditionEntity.Set<double>("X", ConverterUnit.FromDisplayToInchesDouble(condition.X.UserInputTypeDouble,
                                                                                         doc.DisplayUnitSystem,
                                                                                         UnitTypeId.Millimeters), forgeTypeIdInches);
                                conditionEntity.Set<double>("Y", ConverterUnit.FromDisplayToInchesDouble(condition.Y.UserInputTypeDouble,
                                                                                         doc.DisplayUnitSystem,
                                                                                         UnitTypeId.Millimeters), forgeTypeIdInches);
                                conditionEntity.Set<double>("Z", ConverterUnit.FromDisplayToInchesDouble(condition.Z.UserInputTypeDouble,
                                                                                         doc.DisplayUnitSystem,
                                                                                         UnitTypeId.Millimeters), forgeTypeIdInches);
                            }
                            conditionEntity.Set<bool>("Rotate", condition.Rotate);
                            // The plane ids are written only for planes that are set and still
                            // valid; the angle is stored with the degree unit id.
                            if (condition.Rotate)
                            {
                                if (condition.RotatePlane1 is not null && condition.RotatePlane1.IsValidObject)
                                    conditionEntity.Set<ElementId>("RotatePlane1", condition.RotatePlane1.Id);
                                if (condition.RotatePlane2 is not null && condition.RotatePlane2.IsValidObject)
                                    conditionEntity.Set<ElementId>("RotatePlane2", condition.RotatePlane2.Id);
                                var forgeTypeIdDegrees = MapperFactory.GetForgeTypeIdMapper().MapToDto(UnitTypeId.Degrees);
                                conditionEntity.Set<double>("RotateAngle", condition.RotateAngle, forgeTypeIdDegrees);
                            }
                            else
                            {
                                // When rotation is off, the planes, the flag and the angle are
                                // cleared on the model, so stale rotate data does not survive the
                                // save.
                                condition.RotatePlane1 = null;
                                condition.RotatePlane2 = null;
                                condition.RotatePlanesSet = false;
                                condition.RotateAngle = 0;
                            }
                            conditionEntity.Set<bool>("Mirror", condition.Mirror);
                            // The mirror plane is stored only when mirroring is on and the plane
                            // is still valid. In every other case, including Mirror true with a
                            // deleted plane, the model's plane and its set flag are cleared.
                            if (condition.Mirror && condition.MirrorPlane is not null && condition.MirrorPlane.IsValidObject)
                                conditionEntity.Set<ElementId>("MirrorPlane", condition.MirrorPlane.Id);
                            else
                            {
                                condition.MirrorPlane = null;
                                condition.MirrorPlaneSet = false;
                            }
                            conditionEntity.Set<bool>("Copy", condition.Copy);
                            var wrappedObject = (Entity)conditionEntity.WrappedObject;
                            conditionsArray.Add(new Entity(wrappedObject));
                        }
                        var entity = EntityDao.EntityDaoFactory.CreateFromSchema(schem);

                        entity.Set<IList<Entity>>("Conditions", conditionsArray);
                        elemDao.SetEntity(entity);
                    }
                }
                trans.Commit();
            }
        }

        /// <summary>
        /// Stores or clears one XYZ marker on the view's entity. A null Marker only removes the old
        /// entity, which unsets the location.
        /// </summary>
        public static void SaveViewSectionMarker(Document doc, ViewSectionModel vsm)
        {
            Logger.LogDebug($"{nameof(OptionTools)}.{nameof(SaveViewSectionMarker)}");
            // Any exception is caught here: the error dialog is shown and the error is logged, but
            // nothing is rethrown. A failure before Commit leaves the transaction uncommitted when
            // the using block disposes it.
            try
            {
                using (var trans = new Transaction(doc, "Set/Unset ViewSection Marker Location"))
                {
                    trans.Start();

                    var schem = SchemaProvider.ViewSectionMarkerSchema();
                    var viewDao = ElementDaoFactory.Create(vsm.View);
                    if (viewDao.GetEntity(schem).IsValid())
                        viewDao.DeleteEntity(schem); // Delete previous seting to avoid SchemaExists Error //
                    if (vsm.Marker is not null)
                    {
                        var xyzEntityDao = EntityDao.EntityDaoFactory.CreateFromSchema(schem);
                        // The XYZ field is written with the custom unit id mapped to a DTO.
                        var customTypeForgeType = MapperFactory.GetForgeTypeIdMapper().MapToDto(UnitTypeId.Custom);
                        xyzEntityDao.Set<XYZ>("Value", vsm.Marker, customTypeForgeType);
                        viewDao.SetEntity(xyzEntityDao);
                    }
                    trans.Commit();
                }
            }
            catch (Exception ex)
            {
                Logger.messageLogProvider.ShowErrorDialogWhenUnhandledExceptionWithErrorLevel("saving View Section Marker");
                Logger.LogError(nameof(SaveViewSectionMarker), ex);
            }
        }

        /// <summary>
        /// Stores conditions for the single element opt.Elem. Unlike the linked file and transform
        /// saves, it always writes a parent entity, even when the condition list is empty.
        /// </summary>
        public static void SaveGlobalParameterOption(Document doc, GlobalParameterOpt opt)
        {
            Logger.LogDebug($"{nameof(OptionTools)}.{nameof(SaveGlobalParameterOption)}");

            using (var trans = new Transaction(doc, "Save Global Parameter Option"))
            {
                trans.Start();

                var schem = SchemaProvider.GlobalParameterOptionSchema();
                var schemCond = SchemaProvider.GlobalParameterOptionConditionSchema();
                var elemDao = ElementDaoFactory.Create(opt.Elem);
                if (elemDao.GetEntity(schem).IsValid())
                    elemDao.DeleteEntity(schem); // Delete previous seting to avoid SchemaExists Error //
                // Each condition stores its trimmed rule and its value as a string.
                var conditionsArray = new List<Entity>();

                foreach (var condition in opt.Conditions)
                {
                    var conditionEntity = EntityDao.EntityDaoFactory.CreateFromSchema(schemCond);

                    conditionEntity.Set<string>("Rule", condition.Rule.Trim());
                    conditionEntity.Set<string>("ValueAsString", condition.OptValue);
                    var wrappedObject = (Entity)conditionEntity.WrappedObject;
                    conditionsArray.Add(new Entity(wrappedObject));
                }
                var entity = EntityDao.EntityDaoFactory.CreateFromSchema(schem);

                entity.Set<IList<Entity>>("Conditions", conditionsArray);
                elemDao.SetEntity(entity);

                trans.Commit();
            }
        }

        /// <summary>
        /// Appends one batch property option to the list entity on the first project information
        /// element. This method starts no transaction of its own, so any transaction the writes
        /// need must come from the caller.
        /// </summary>
        public static void AddBatchPropertyOption(Document doc, BatchPropertyOpt bpo)
        {
            Logger.LogDebug($"{nameof(OptionTools)}.{nameof(AddBatchPropertyOption)}");

            // The collector takes the first element of the project information category as the
            // storage host for every batch property option in the document.
            var collector = new FilteredElementCollector(doc);
            collector.OfCategory(BuiltInCategory.OST_ProjectInformation);
            // ElementAtOrDefault returns null when the collector finds no such element, and that
            // null is handed to ElementDaoFactory.Create.
            var invalidElem = collector.ElementAtOrDefault(0);
            var optElemDao = ElementDaoFactory.Create(invalidElem);
            var optSchema = SchemaProvider.BatchPropertyOptionsSchema();
            var batchPropertySchema = SchemaProvider.BatchPropertyOptionSchema();
            var propertyOptSchema = SchemaProvider.PropertyOptionSchema();
            var propertyOptCondSchema = SchemaProvider.PropertyOptionConditionSchema();
            var filterSchem = SchemaProvider.BatchPropertyOptionFilterSchema();
            var filterCondSchem = SchemaProvider.BatchPropertyOptionFilterConditionSchema();

            // Grab the existing collection
            var optsEntity = optElemDao.GetEntity(optSchema);
            IList<Entity> options;
            // The existing "Options" list is reused so that earlier options are kept, and the new
            // one is appended to the end. A new list entity is created only when none is stored
            // yet.
            if (optsEntity.IsValid()) // there are existing options
            {
                options = optsEntity.Get<IList<Entity>>("Options");
            }
            else // new set of options
            {
                optsEntity = EntityDao.EntityDaoFactory.CreateFromSchema(optSchema);
                options = new List<Entity>();
            }

            // The option is nested in three levels: an option entity with GUID, name, category and
            // disabled flag, a PropertyOption sub-entity holding the conditions, and a Filters
            // array.
            var wantedOptionEntity = EntityDao.EntityDaoFactory.CreateFromSchema(batchPropertySchema);
            var propOptEntity = EntityDao.EntityDaoFactory.CreateFromSchema(propertyOptSchema);
            // add condition array
            IList<Entity> conditionsArray = new List<Entity>();

            foreach (var condition in bpo.PropertyOpt.Conditions)
            {
                var conditionEntity = EntityDao.EntityDaoFactory.CreateFromSchema(propertyOptCondSchema);

                conditionEntity.Set<string>("Rule", condition.Rule.Trim());
                conditionEntity.Set<ElementId>("ParameterId", condition.ParameterId ?? ElementId.InvalidElementId);
                // The value is encoded by parameter kind, checked in this order. ElementId
                // parameters use AsElementId, with InvalidElementId when none is set. Parameters
                // with enum values store the chosen value's text. Yes/No parameters store "1" or
                // "0". All others store OptValue as it is.
                if (condition.SelProperty.Parameter.StorageType == StorageType.ElementId)
                {
                    conditionEntity.Set<ElementId>("AsElementId", condition.ElementId ?? ElementId.InvalidElementId);
                }
                else if (condition.SelProperty.EnumValues.Count > 0)
                {
                    conditionEntity.Set<string>("AsString", condition.SelEnumValue.Value.ToString());
                }
                else if (condition.SelProperty.Parameter.Definition.GetDataType() == SpecTypeId.Boolean.YesNo)
                {
                    // Convert.ToInt32 turns true into 1 and false into 0, so a Yes value is saved
                    // as the string "1".
                    conditionEntity.Set<string>("AsString", Convert.ToInt32(condition.YesNoValue).ToString());
                }
                else
                {
                    conditionEntity.Set<string>("AsString", condition.OptValue);
                }
                var wrappedObject = (Entity)conditionEntity.WrappedObject;
                conditionsArray.Add(new Entity(wrappedObject));
            }
            propOptEntity.Set<IList<Entity>>("Conditions", conditionsArray);
            // No check is made for an option already stored with the same GUID, so adding the same
            // option twice stores two entries.
            wantedOptionEntity.Set<System.Guid>("GUID", bpo.Id);
            wantedOptionEntity.Set<string>("Name", bpo.Name);
            // The category is read from the property option's element, so that element and its
            // Category must be non-null.
            wantedOptionEntity.Set<ElementId>("Category", bpo.PropertyOpt.Elem.Category.Id);
            wantedOptionEntity.Set<bool>("IsDisabled", bpo.IsDisabled);
            var wrappedObject1 = (Entity)propOptEntity.WrappedObject;
            wantedOptionEntity.Set<Entity>("PropertyOption", wrappedObject1);

            IList<Entity> filtArray = new List<Entity>();
            foreach (var batchFilt in bpo.Filters)
            {
                // Filters with no conditions are skipped and leave no entry in the Filters array.
                if (batchFilt.Conditions.Count < 1) continue;
                var batchFiltEntity = EntityDao.EntityDaoFactory.CreateFromSchema(filterSchem);
                IList<Entity> filtCondArray = new List<Entity>();
                foreach (var condition in batchFilt.Conditions)
                {
                    var conditionEntity = EntityDao.EntityDaoFactory.CreateFromSchema(filterCondSchem);
                    conditionEntity.Set<ElementId>("ParameterId", condition.ParameterId ?? ElementId.InvalidElementId);
                    conditionEntity.Set<bool>("IsEqual", condition.IsEqual);
                    if (condition.SelProperty.Parameter.StorageType == StorageType.ElementId)
                    {
                        conditionEntity.Set<ElementId>("AsElementId", condition.ElementId ?? ElementId.InvalidElementId);
                    }
                    else if (condition.SelProperty.EnumValues.Count > 0)
                    {
                        conditionEntity.Set<string>("AsString", condition.SelEnumValue.Value.ToString());
                    }
                    else if (condition.SelProperty.Parameter.Definition.GetDataType() == SpecTypeId.Boolean.YesNo)
                    {
                        conditionEntity.Set<string>("AsString", Convert.ToInt32(condition.YesNoValue).ToString());
                    }
                    else
                    {
                        conditionEntity.Set<string>("AsString", condition.OptValue);
                    }
                    var wrappedObject = (Entity)conditionEntity.WrappedObject;
                    // Filter conditions use the same parameter-kind encoding as the property
                    // conditions, plus an IsEqual flag. Here the wrapped entity is added directly,
                    // without being copied into a new Entity.
                    filtCondArray.Add(wrappedObject);
                }
                batchFiltEntity.Set<IList<Entity>>("Conditions", filtCondArray);
                var batchFilterWrapped = (Entity)batchFiltEntity.WrappedObject;
                filtArray.Add(batchFilterWrapped);
            }
            wantedOptionEntity.Set<IList<Entity>>("Filters", filtArray);
            var wrappedObject2 = (Entity)wantedOptionEntity.WrappedObject;
            // The whole list, old options plus the new one, is written back over the stored
            // "Options" field.
            options.Add(wrappedObject2);
            optsEntity.Set<IList<Entity>>("Options", options);
            optElemDao.SetEntity(optsEntity);
        }

        /// <summary>
        /// Finds the stored option whose GUID matches bpo.Id by reading each entry through
        /// GetBatchPropertyOption, and removes only the first match. When PurgeExceptions is true,
        /// it also scans every non-type element in the document.
        /// </summary>
        public static void DeleteBatchPropertyOption(Document doc, BatchPropertyOpt bpo, bool PurgeExceptions = false)
        {
            Logger.LogDebug($"{nameof(OptionTools)}.{nameof(DeleteBatchPropertyOption)}");

            var collector = new FilteredElementCollector(doc);
            collector.OfCategory(BuiltInCategory.OST_ProjectInformation);
            var invalidElem = collector.ElementAtOrDefault(0);
            var optElemDao = ElementDaoFactory.Create(invalidElem);
            var optSchema = SchemaProvider.BatchPropertyOptionsSchema();

            var optsEntity = optElemDao.GetEntity(optSchema);
            if (optsEntity.IsValid())
            {
                var options = optsEntity.Get<IList<Entity>>("Options");
                // A stored entity with a null "Options" list is left unchanged.
                if (options is not null)
                {
                    Entity wantedOptEntity = null;
                    foreach (var opt in options)
                    {
                        // Each stored entry is turned into a model only to compare its Id; the
                        // loop stops at the first match.
                        var compOpt = GetBatchPropertyOption(doc, opt);
                        if (compOpt.Id == bpo.Id)
                        {
                            wantedOptEntity = opt;
                            break;
                        }
                    }
                    if (wantedOptEntity is not null)
                    {
                        options.Remove(wantedOptEntity);
                        // An emptied list is not written back: the whole list entity is deleted
                        // from the host element, so the next AddBatchPropertyOption starts a new
                        // list.
                        if (options.Count > 0)
                        {
                            optsEntity.Set<IList<Entity>>("Options", options);
                            optElemDao.SetEntity(optsEntity);
                        }
                        else
                        {
                            optElemDao.DeleteEntity(optSchema);
                        }
                    }
                }
            }
            // Delete from Excluded and Included lists for all Elements in the doc
            if (PurgeExceptions)
            {
                // The GUID is removed from both the exclude and include lists of each element.
                // Elements without those entities are passed over inside RemoveException.
                var excludeSchem = SchemaProvider.ExcludeBatchOptionsSchema();
                var includeSchem = SchemaProvider.IncludeBatchOptionsSchema();
                var elemCollector = new FilteredElementCollector(doc);
                elemCollector.WhereElementIsNotElementType();
                foreach (var elem in elemCollector.ToElements())
                {
                    RemoveException(elem, bpo.Id, excludeSchem);
                    RemoveException(elem, bpo.Id, includeSchem);
                }
            }
        }


        /// <summary>
        /// Removes one GUID from the "GUIDS" list stored under the given schema on an element, and
        /// deletes the entity once the list becomes empty.
        /// </summary>
        public static void RemoveException(Element elem, System.Guid guid, SchemaDto schem)
        {
            Logger.LogDebug($"{nameof(OptionTools)}.{nameof(RemoveException)}");

            var optElemDao = ElementDaoFactory.Create(elem);

            var excludedOpts = optElemDao.GetEntity(schem);
            if (excludedOpts.IsValid())
            {
                // The loop stops at the first equal GUID, so only one copy is removed if the list
                // holds duplicates.
                var exclusions = excludedOpts.Get<IList<System.Guid>>("GUIDS");
                Guid wantedExclusion = default;
                foreach (var exclusion in exclusions)
                {
                    if (exclusion == guid)
                    {
                        wantedExclusion = exclusion;
                        break;
                    }
                }
                // The default Guid marks the case where no match was found; in that case the
                // element's entity is left unchanged.
                if (wantedExclusion != default)
                {
                    exclusions.Remove(wantedExclusion);
                    // An empty list is not stored: the entity itself is deleted. Otherwise the
                    // shortened list is written back.
                    if (exclusions.Count < 1)
                        optElemDao.DeleteEntity(schem);
                    else
                    {
                        excludedOpts.Set<IList<System.Guid>>("GUIDS", exclusions);
                        optElemDao.SetEntity(excludedOpts);
                    }
                }
            }
        }


        /// <summary>
        /// Groups elements by object option. The first element to give a new option makes that
        /// option the group entry, and later elements whose option FindDuplicate matches are added
        /// to that entry's Elems. For elements A, B and C, where A and C have equal options, the
        /// result is [opt(A, C), opt(B)], in order of first appearance.
        /// </summary>
        public static List<ObjectOpt> GetDistinctObjectOptions(List<Element> _elems)
        {
            Logger.LogDebug($"{nameof(OptionTools)}.{nameof(GetDistinctObjectOptions)}");

            var uddList = new List<ObjectOpt>();
            foreach (var elem in _elems)
            {

                var wantedOpt = GetObjectOption(elem);
                // The option read for a duplicate element is dropped; only the first instance is
                // kept in the result.
                var dupObjOpt = wantedOpt.FindDuplicate(uddList);
                if (dupObjOpt is null)
                {
                    wantedOpt.Elems.Add(elem);
                    uddList.Add(wantedOpt);
                }
                else
                {
                    dupObjOpt.Elems.Add(elem);
                }
            }
            return uddList;
        }
        /// <summary>
        /// Uses the same first-appearance grouping as GetDistinctObjectOptions, applied to property
        /// options read with the flag true.
        /// </summary>
        public static List<PropertyOpt> GetDistinctPropertyOptions(Document doc, List<Element> _elems)
        {
            Logger.LogDebug($"{nameof(OptionTools)}.{nameof(GetDistinctPropertyOptions)}");

            var uddList = new List<PropertyOpt>();
            foreach (var elem in _elems)
            {

                var wantedOpt = GetPropertyOption(doc, elem, true);
                var dupObjOpt = wantedOpt.FindDuplicate(uddList);
                if (dupObjOpt is null)
                {
                    wantedOpt.Elems.Add(elem);
                    uddList.Add(wantedOpt);
                }
                else
                {
                    dupObjOpt.Elems.Add(elem);
                }
            }
            return uddList;
        }

        /// <summary>
        /// Uses the same grouping applied to linked file options read with the flag false, so
        /// elements with equal conditions can be edited and saved together through
        /// SaveLinkedFileOptions.
        /// </summary>
        public static List<LinkedFileOpt> GetDistinctLinkedFileOptions(Document doc, List<Element> _elems)
        {
            Logger.LogDebug($"{nameof(OptionTools)}.{nameof(GetDistinctLinkedFileOptions)}");

            var uddList = new List<LinkedFileOpt>();
            foreach (var elem in _elems)
            {

                var wantedOpt = GetLinkedFileOption(doc, elem, false);
                var dupObjOpt = wantedOpt.FindDuplicate(uddList);
                if (dupObjOpt is null)
                {
                    wantedOpt.Elems.Add(elem);
                    uddList.Add(wantedOpt);
                }
                else
                {
                    dupObjOpt.Elems.Add(elem);
                }
            }
            return uddList;
        }
        /// <summary>
        /// Uses the same grouping for transform options, which feeds the Elems list that
        /// SaveTransformOptions writes to.
        /// </summary>
        public static List<TransformOpt> GetDistinctTransformOptions(Document doc, List<Element> _elems)
        {
            Logger.LogDebug($"{nameof(OptionTools)}.{nameof(GetDistinctTransformOptions)}");

            var uddList = new List<TransformOpt>();
            foreach (var elem in _elems)
            {

                var wantedOpt = GetTransformOption(doc, elem);
                var dupObjOpt = wantedOpt.FindDuplicate(uddList);
                if (dupObjOpt is null)
                {
                    wantedOpt.Elems.Add(elem);
                    uddList.Add(wantedOpt);
                }
                else
                {
                    dupObjOpt.Elems.Add(elem);
                }
            }
            return uddList;
        }

        /// <summary>
        /// Uses the same grouping for the automatic dimension settings that AutoDimTools reads for
        /// each element.
        /// </summary>
        public static List<ExtOpeningAutoDim> GetDistinctExtOpeningAutoDims(Document doc, List<Element> _elems)
        {
            Logger.LogDebug($"{nameof(OptionTools)}.{nameof(GetDistinctExtOpeningAutoDims)}");

            var uddList = new List<ExtOpeningAutoDim>();
            foreach (var elem in _elems)
            {

                var wantedOpt = AutoDimTools.GetExtOpeningAutoDim(doc, elem);
                var dupObjOpt = wantedOpt.FindDuplicate(uddList);
                if (dupObjOpt is null)
                {
                    wantedOpt.Elems.Add(elem);
                    uddList.Add(wantedOpt);
                }
                else
                {
                    dupObjOpt.Elems.Add(elem);
                }
            }
            return uddList;
        }
    }
}
