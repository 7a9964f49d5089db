/*
 * Reads and writes option data kept as Extensible Storage entities on Revit elements, turning
 * stored entities into transform, linked-file and property option models and handling view-origin
 * points. Each bulk getter collects candidate elements from the whole document, or from one view,
 * and keeps only those whose DAO holds a valid entity for the matching schema. It then builds one
 * option per element with the matching single-element getter and drops options without conditions.
 * The view-origin methods read or write one XYZ value per section view, and only the save method
 * opens a transaction.
 */
using Autodesk.Revit.DB;
using Autodesk.Revit.DB.ExtensibleStorage;
using GarbeRen.DataIsolation.DTOs;
using GarbeRen.DataIsolation.Interfaces;
using GarbeRen.Revit.Models;
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq;

namespace GarbeRen.Revit
{
    public static partial class OptionTools
    {
        /// <summary>
        /// Builds transform options for every non-type element carrying a valid transform-option
        /// entity. When a view is passed, only elements the view-scoped collector returns are
        /// considered. A null or empty elems list means no restriction; otherwise only elements
        /// whose Id appears in it are kept.
        /// </summary>
        public static List<TransformOpt> GetTransformOptions(Document doc, List<Element> elems, View? v = null)
        {
            Logger.LogDebug($"{nameof(OptionTools)}.{nameof(GetTransformOptions)}");
            var schemaDto = SchemaProvider.TransformOptionSchema();

            var tros = new List<TransformOpt>();

            var collector = v == null ? new FilteredElementCollector(doc) : new FilteredElementCollector(doc, v.Id);

            var elemsWithTransOpts = collector
                .WhereElementIsNotElementType()
                .Select(elem => new { elem, dao = ElementDaoFactory.Create(elem) })
                .Where(a => a.dao.GetEntity(schemaDto).IsValid())
                .Select(a => a.elem);


            foreach (var elem in elemsWithTransOpts)
            {
                // Skips this element only when a non-empty restriction list is given and none of
                // its entries has this Id.
                if (elems != null && elems.Count >= 1 && elems.Where(e => e.Id == elem.Id).ToList().Count <= 0) continue;
                TransformOpt to = GetTransformOption(doc, elem);
                // Elements reaching this point already hold a valid entity, so Conditions was
                // rebuilt from storage; an entity with zero stored conditions yields no option.
                if (to.Conditions.Count > 0) tros.Add(to); // filter call
            }
            return tros;
        }

        /// <summary>
        /// Maps the stored transform entity of one element into a TransformOpt, one
        /// TransformOptCond per sub-entity in the "Conditions" list. Without a valid entity the
        /// option is returned with only Doc and Elem set.
        /// </summary>
        public static TransformOpt GetTransformOption(Document doc, Element elem)
        {
            Logger.LogDebug($"{nameof(OptionTools)}.{nameof(GetTransformOption)}");
            var schemaDto = SchemaProvider.TransformOptionSchema();

            var dao = ElementDaoFactory.Create(elem);

            TransformOpt to = new TransformOpt(doc);
            to.Elem = elem;

            if (dao.GetEntity(schemaDto).IsValid())
            {
                var entityDao = dao.GetEntity(schemaDto);
                to.Conditions = new ObservableCollection<TransformOptCond>();
                foreach (var entity in entityDao.Get<IList<Entity>>("Conditions"))
                {
                    TransformOptCond toc = new TransformOptCond(to, doc, "");
                    toc.Rule = entity.Get<string>("Rule");
                    toc.Translate = entity.Get<bool>("Translate");
                    // Offsets are read only for translating conditions, so X, Y and Z keep their
                    // constructor values otherwise.
                    if (toc.Translate)
                    {
                        // Values are read as inches and rounded to six decimals before conversion,
                        // so storage noise below 0.000001 in does not reach the display value.
                        toc.X.UserInputTypeDouble = Math.Round(entity.Get<double>("X", UnitTypeId.Inches), 6); // this is in internal inches
                        toc.Y.UserInputTypeDouble = Math.Round(entity.Get<double>("Y", UnitTypeId.Inches), 6); // this is in internal inches
                        toc.Z.UserInputTypeDouble = Math.Round(entity.Get<double>("Z", UnitTypeId.Inches), 6); // this is in internal inches

                        // Each offset is overwritten in place with its display value, derived from
                        // the document's display unit system with millimetres passed as the unit
                        // argument.
                        toc.X.UserInputTypeDouble = Helpers.ConverterUnit.FromInchesToDisplayDouble(toc.X.UserInputTypeDouble, doc.DisplayUnitSystem, UnitTypeId.Millimeters);
                        toc.Y.UserInputTypeDouble = Helpers.ConverterUnit.FromInchesToDisplayDouble(toc.Y.UserInputTypeDouble, doc.DisplayUnitSystem, UnitTypeId.Millimeters);
                        toc.Z.UserInputTypeDouble = Helpers.ConverterUnit.FromInchesToDisplayDouble(toc.Z.UserInputTypeDouble, doc.DisplayUnitSystem, UnitTypeId.Millimeters);
                    }
                    toc.Rotate = entity.Get<bool>("Rotate");
                    // Rotation needs both reference planes. If either stored id is invalid, Rotate
                    // is switched off and the angle is not read, so a condition never claims
                    // rotation without planes.
                    if (toc.Rotate)
                    {
                        ElementId rp1 = entity.Get<ElementId>("RotatePlane1");
                        ElementId rp2 = entity.Get<ElementId>("RotatePlane2");
                        if (rp1 != ElementId.InvalidElementId && rp2 != ElementId.InvalidElementId)
                        {
                            // The `as` casts give null when an id resolves to a missing element or
                            // to something other than a reference plane, yet RotatePlanesSet is
                            // still set.
                            toc.RotatePlane1 = doc.GetElement(rp1) as ReferencePlane;
                            toc.RotatePlane2 = doc.GetElement(rp2) as ReferencePlane;
                            toc.RotatePlanesSet = true;
                            toc.RotateAngle = entity.Get<double>("RotateAngle", UnitTypeId.Degrees);
                        }
                        else
                        {
                            toc.Rotate = false;
                        }
                    }
                    toc.Mirror = entity.Get<bool>("Mirror");
                    // Mirroring follows the same rule as rotation: an invalid plane id turns
                    // Mirror back to false.
                    if (toc.Mirror)
                    {
                        ElementId mp = entity.Get<ElementId>("MirrorPlane");
                        if (mp != ElementId.InvalidElementId)
                        {
                            toc.MirrorPlane = doc.GetElement(mp) as ReferencePlane;
                            toc.MirrorPlaneSet = true;
                        }
                        else
                        {
                            toc.Mirror = false;
                        }
                    }
                    toc.Copy = entity.Get<bool>("Copy");
                    to.Conditions.Add(toc);
                }
            }

            return to;
        }

        /// <summary>
        /// Builds linked-file options from Revit link types and CAD link types that carry a valid
        /// linked-file entity. All Revit link options come before all CAD link options in the
        /// result. The elems restriction works as in GetTransformOptions.
        /// </summary>
        public static List<LinkedFileOpt> GetLinkedFileOptions(Document doc, List<Element> elems, View? v = null)
        {
            Logger.LogDebug($"{nameof(OptionTools)}.{nameof(GetLinkedFileOptions)}");
            var schemaDto = SchemaProvider.LinkedFileOptionSchema();

            var lfos = new List<LinkedFileOpt>();

            // With a view, both kinds are limited to types that have an instance in the view.
            var viewTypeIds = v == null ? null : new HashSet<ElementId>(new FilteredElementCollector(doc, v.Id).WhereElementIsNotElementType().Select(e => e.GetTypeId()));
            // Link types are type elements, so a view cannot filter them directly; the set of
            // instance type ids built above is matched against each link type's own Id instead.
            var collectorR = new FilteredElementCollector(doc);
            collectorR.OfCategory(BuiltInCategory.OST_RvtLinks).OfClass(typeof(RevitLinkType));

            var collectorC = new FilteredElementCollector(doc);
            collectorC.OfClass(typeof(CADLinkType));

            // Both queries are deferred; the entity checks run while the loops below enumerate
            // them.
            var elemsLoadedR = collectorR
                .Select(elem => new { elem, dao = ElementDaoFactory.Create(elem) })
                .Where(a => (viewTypeIds == null || viewTypeIds.Contains(a.elem.Id)) && a.dao.GetEntity(schemaDto).IsValid())
                .Select(a => a.elem);

            var elemsLoadedC = collectorC
                .Select(elem => new { elem, dao = ElementDaoFactory.Create(elem) })
                .Where(a => (viewTypeIds == null || viewTypeIds.Contains(a.elem.Id)) && a.dao.GetEntity(schemaDto).IsValid())
                .Select(a => a.elem);


            foreach (var elem in elemsLoadedR)
            {
                if (elems != null && elems.Count >= 1 && elems.Where(e => e.Id == elem.Id).ToList().Count <= 0) continue;
                LinkedFileOpt lfo = GetLinkedFileOption(doc, elem);
                if (lfo.Conditions.Count > 0) lfos.Add(lfo); // filter call
            }

            foreach (var elem in elemsLoadedC)
            {
                if (elems != null && elems.Count >= 1 && elems.Where(e => e.Id == elem.Id).ToList().Count <= 0) continue;
                LinkedFileOpt lfo = GetLinkedFileOption(doc, elem);
                if (lfo.Conditions.Count > 0) lfos.Add(lfo); // filter call
            }

            return lfos;
        }

        /// <summary>
        /// Maps the stored linked-file entity of one element into a LinkedFileOpt. The option is
        /// built with a null argument and gets only Elem, not the document. Each condition takes
        /// its rule and current and new file paths from storage.
        /// </summary>
        public static LinkedFileOpt GetLinkedFileOption(Document doc, Element elem, bool GetLoadingData = false)
        {
            Logger.LogDebug($"{nameof(OptionTools)}.{nameof(GetLinkedFileOption)}");
            var schemaDto = SchemaProvider.LinkedFileOptionSchema();

            var dao = ElementDaoFactory.Create(elem); // passed elem used to determine dao type & get id

            LinkedFileOpt lfo = new LinkedFileOpt(null);
            lfo.Elem = elem;


            if (dao.GetEntity(schemaDto).IsValid())
            {
                var entityDao = dao.GetEntity(schemaDto);
                lfo.Conditions = new ObservableCollection<LinkedFileOptCond>();
                foreach (var entity in entityDao.Get<IList<Entity>>("Conditions"))
                {
                    LinkedFileOptCond lfoc = new LinkedFileOptCond(lfo, "");
                    lfoc.Rule = entity.Get<string>("Rule");
                    lfoc.CurrentFilePath = entity.Get<string>("FileAddress");
                    lfoc.NewFilePath = entity.Get<string>("NewFileAddress");

                    // An invalid parameter id is cleared to null. Otherwise, when GetLoadingData
                    // is true, the id is cast to a built-in parameter and that parameter is
                    // captured from the element.
                    if (lfoc.ParameterId == ElementId.InvalidElementId) lfoc.ParameterId = (ElementId?)null;
                    else
                    {
                        if (GetLoadingData) lfoc.InitialParameter = elem.get_Parameter((BuiltInParameter)lfoc.ParameterId.Value);
                    }

                    // With no initial value yet, the condition starts from its current OptValue so
                    // later comparisons have a baseline.
                    if (string.IsNullOrEmpty(lfoc.InitialOptValue)) lfoc.InitialOptValue = lfoc.OptValue;

                    // Kept only when the stored current path contains the element name as an
                    // ordinal substring. For example, a link named "Site" matches any stored path
                    // containing "Site", while a condition stored for a different file is dropped.
                    if (lfoc.CurrentFilePath.Contains(elem.Name)) lfo.Conditions.Add(lfoc); // only add entities with current links on sheet
                }
            }

            return lfo;
        }

        /// <summary>
        /// Returns the section-marker point stored on a section view, read in the custom unit
        /// through the mapped ForgeTypeId. Returns null when no valid entity exists.
        /// </summary>
        public static XYZ GetViewSectionMarker(Document doc, ViewSection vs)
        {
            Logger.LogDebug($"{nameof(OptionTools)}.{nameof(GetViewSectionMarker)}");
            var schemaDto = SchemaProvider.ViewSectionMarkerSchema();

            var dao = ElementDaoFactory.Create(vs); // passed elem used to determine dao type & get id

            if (dao.GetEntity(schemaDto).IsValid())
            {
                var entityDao = dao.GetEntity(schemaDto);
                var ftuId = MapperFactory.GetForgeTypeIdMapper().MapToDto(UnitTypeId.Custom);
                return entityDao.Get<XYZ>("Value", ftuId);
            }

            return null;
        }

        /// <summary>
        /// Retrieves the stored authored-flip origin for a (re)symbolized view, or null if the view has none.
        /// Non-corrupting: only reads the "AuthoredViewOrigin" entity; never writes.
        /// </summary>
        public static XYZ GetAuthoredViewOrigin(Document doc, ViewSection vs)
        {
            // Same read path as GetViewSectionMarker, but against the authored-view-origin schema.
            Logger.LogDebug($"{nameof(OptionTools)}.{nameof(GetAuthoredViewOrigin)}");
            var schemaDto = SchemaProvider.AuthoredViewOriginSchema();

            var dao = ElementDaoFactory.Create(vs);

            if (dao.GetEntity(schemaDto).IsValid())
            {
                var entityDao = dao.GetEntity(schemaDto);
                var ftuId = MapperFactory.GetForgeTypeIdMapper().MapToDto(UnitTypeId.Custom);
                return entityDao.Get<XYZ>("Value", ftuId);
            }

            return null;
        }

        /// <summary>
        /// Writes the authored view-origin entity only if the view does not already carry one.
        /// Never overwrites an existing (possibly older, foreign-model) entity. Wraps its own
        /// transaction, so it must be called OUTSIDE any open transaction (no nesting).
        /// </summary>
        public static void SaveAuthoredViewOriginIfAbsent(Document doc, ViewSection vs, XYZ origin)
        {
            Logger.LogDebug($"{nameof(OptionTools)}.{nameof(SaveAuthoredViewOriginIfAbsent)}");
            // A null view or origin is ignored silently, with no transaction started.
            if (vs == null || origin == null) return;

            // Any exception, including one from starting a transaction while another is open, is
            // logged as a warning and not rethrown, so callers get no signal that nothing was
            // stored.
            try
            {
                var schemaDto = SchemaProvider.AuthoredViewOriginSchema();
                var dao = ElementDaoFactory.Create(vs);

                // First-write-wins: never overwrite an existing (possibly older, foreign-model) entity.
                if (dao.GetEntity(schemaDto).IsValid()) return;

                using (var tx = new Transaction(doc, "Set Authored View Origin"))
                {
                    tx.Start();

                    // A fresh entity is built from the schema and holds only "Value"; SetEntity
                    // attaches it to the view inside the open transaction.
                    IEntityDao entityDao = EntityDao.EntityDaoFactory.CreateFromSchema(schemaDto);
                    var ftuId = MapperFactory.GetForgeTypeIdMapper().MapToDto(UnitTypeId.Custom);
                    entityDao.Set("Value", origin, ftuId);
                    dao.SetEntity(entityDao);

                    Logger.LogInfo($"{nameof(OptionTools)}.{nameof(SaveAuthoredViewOriginIfAbsent)}: " +
                                   $"captured authored origin for view {vs.Id} at ({origin.X:F3}, {origin.Y:F3}, {origin.Z:F3})");

                    // Commit is the last step, so an exception before it leaves the using block
                    // without committing the entity.
                    tx.Commit();
                }
            }
            catch (Exception ex)
            {
                Logger.LogWarning(ex);
            }
        }

        /// <summary>
        /// Builds property options for non-type elements with a valid property-option entity,
        /// optionally scoped to a view. PropOptMode filters by group membership first, then the
        /// elems restriction applies as in the other bulk getters.
        /// </summary>
        public static List<PropertyOpt> GetPropertyOptions(Document doc, PropertyOptionCollectMode PropOptMode, List<Element> elems, View? v = null)
        {
            Logger.LogDebug($"{nameof(OptionTools)}.{nameof(GetPropertyOptions)}");
            var schemaDto = SchemaProvider.PropertyOptionSchema();

            var pos = new List<PropertyOpt>();

            var collector = v == null ? new FilteredElementCollector(doc) : new FilteredElementCollector(doc, v.Id);

            var elemsWithProOpts = collector
                .WhereElementIsNotElementType()
                .Select(elem => new { elem, dao = ElementDaoFactory.Create(elem) })
                .Where(a => a.dao.GetEntity(schemaDto).IsValid())
                .Select(a => a.elem);


            foreach (var elem in elemsWithProOpts)
            {


                // All keeps every element. ExcludeGroups drops Group instances and GroupsOnly
                // drops everything else. Any other mode value passes through both tests
                // unfiltered.
                if (PropOptMode != PropertyOptionCollectMode.All)
                {
                    if (PropOptMode == PropertyOptionCollectMode.ExcludeGroups && elem is Group)
                    {
                        continue;
                    }

                    if (PropOptMode == PropertyOptionCollectMode.GroupsOnly && (elem as Group) == null)
                    {
                        continue;
                    }
                }

                if (elems != null && elems.Count >= 1 && elems.Where(e => e.Id == elem.Id).ToList().Count <= 0) continue;
                PropertyOpt po = GetPropertyOption(doc, elem);
                if (po.Conditions.Count > 0) pos.Add(po); // use schema
            }

            return pos;
        }

        /// <summary>
        /// Maps the stored property entity of one element into a PropertyOpt. Each condition
        /// carries a rule, an optional parameter id, an optional element id and a string value.
        /// GetLoadingData also captures current parameter and type information for comparison.
        /// </summary>
        public static PropertyOpt GetPropertyOption(Document doc, Element elem, bool GetLoadingData = false)
        {
            Logger.LogDebug($"{nameof(OptionTools)}.{nameof(GetPropertyOption)}");
            var schemaDto = SchemaProvider.PropertyOptionSchema();

            var po = new PropertyOpt(elem);

            var dao = ElementDaoFactory.Create(elem);

            if (dao.GetEntity(schemaDto).IsValid())
            {
                var entityDao = dao.GetEntity(schemaDto);
                po.Conditions = new ObservableCollection<PropertyOptCond>();
                foreach (var entity in entityDao.Get<IList<Entity>>("Conditions"))
                {
                    PropertyOptCond poc = new PropertyOptCond(po, "");
                    poc.Rule = entity.Get<string>("Rule");
                    poc.ParameterId = entity.Get<ElementId>("ParameterId");
                    // InvalidElementId becomes null, so callers test for a missing parameter with
                    // a null check.
                    if (poc.ParameterId == ElementId.InvalidElementId) poc.ParameterId = (ElementId?)null;
                    else
                    {
                        if (GetLoadingData) poc.InitialParameter = elem.get_Parameter((BuiltInParameter)poc.ParameterId.Value);
                    }

                    poc.ElementId = entity.Get<ElementId>("AsElementId");
                    if (poc.ElementId == ElementId.InvalidElementId) poc.ElementId = (ElementId?)null;
                    else
                    {
                        if (GetLoadingData)
                        {
                            // A stored element id that no longer resolves gives a null
                            // InitialOptValue here, which the fallback below replaces with the
                            // stored string.
                            var getType = doc.GetElement(poc.ElementId);
                            if (getType is ElementType eType)
                            {
                                // Type elements are shown as "Family: Type", for example "Door:
                                // 900 x 2100". Other elements show only their Name.
                                poc.InitialOptValue = $"{eType.FamilyName}: {eType.Name}";
                            }
                            else
                            {
                                poc.InitialOptValue = getType?.Name;
                            }
                        }
                    }
                    poc.OptValue = entity.Get<string>("AsString");

                    // Without loading data, or when the lookup produced nothing, the initial value
                    // equals the stored AsString value.
                    if (string.IsNullOrEmpty(poc.InitialOptValue)) poc.InitialOptValue = poc.OptValue;

                    po.Conditions.Add(poc);
                }
            }

            return po;
        }
    }
}
