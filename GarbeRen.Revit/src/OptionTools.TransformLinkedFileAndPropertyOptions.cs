/*
 * Reads option settings stored as extensible-storage entities on Revit elements and turns them
 * into transform, linked-file and property option models, and reads or writes two points stored on
 * section views. Each list method gathers candidate elements from the whole document or from one
 * view, keeps those that carry a valid entity of the matching schema, and can narrow them to a
 * caller-supplied element list. It then builds each model with its single-element counterpart and
 * keeps only models that have at least one condition. Every method asks SchemaProvider for its
 * schema on each call and reaches storage through ElementDaoFactory. Only
 * SaveAuthoredViewOriginIfAbsent writes to the document, inside its own transaction.
 */
using GarbeRen.Common.Helpers;
using Autodesk.Revit.DB;
using Autodesk.Revit.DB.ExtensibleStorage;
using GarbeRen.DataIsolation.EntityDao;
using GarbeRen.DataIsolation.DTOs;
using GarbeRen.DataIsolation.Interfaces;
using GarbeRen.Revit.Helpers;
using GarbeRen.Revit.Models;
using Microsoft.VisualBasic.CompilerServices;
using System;
using System.Collections.Generic;
using System.Linq;

namespace GarbeRen.Revit;

public static partial class OptionTools
{
    public static List<TransformOpt> GetTransformOptions(Document doc, List<Element> elems = null, View v = null)
    {
        Logger.LogDebug($"{nameof(OptionTools)}.{nameof(GetTransformOptions)}");

        SchemaDto schema = SchemaProvider.TransformOptionSchema();

        List<TransformOpt> optList = new List<TransformOpt>();

        FilteredElementCollector collector;
        // With a view, only elements visible in that view are candidates, so the result depends on
        // the view's visibility settings.
        if (v is null)
            collector = new FilteredElementCollector(doc);
        else
            collector = new FilteredElementCollector(doc, v.Id);

        // Element types are excluded, so transform options stored on types are never found by this
        // method.
        collector.WhereElementIsNotElementType();
        // The query is lazy, so the schema test for each element runs while the foreach below
        // walks the results.
        IEnumerable<Element> elemsInDoc = collector.Select(elem => (elem, ElementDaoFactory.Create(elem)))
                                                   .Where(ed => ed.Item2.GetEntity(schema).IsValid())
                                                   .Select(ted => ted.elem);
        foreach (var elem in elemsInDoc)
        {
            // A null or empty elems list means no narrowing. Otherwise an element is skipped
            // unless some entry in elems has the same Id. The match is by Id, not by reference, so
            // Element objects fetched separately still match.
            if (elems != null && elems.Count >= 1 && (elems.Where(el => el.Id == elem.Id).ToList()).Count <= 0) // filters for elements
                continue;

            TransformOpt topt = GetTransformOption(doc, elem);

            // Elements whose stored entity has an empty Conditions list are left out of the
            // result.
            if (topt.Conditions.Count > 0)
                optList.Add(topt);
        }

        return optList;
    }

    public static TransformOpt GetTransformOption(Document doc, Element elem)
    {
        Logger.LogDebug($"{nameof(OptionTools)}.{nameof(GetTransformOption)}");

        SchemaDto schema = SchemaProvider.TransformOptionSchema();

        var dao = ElementDaoFactory.Create(elem);

        // The model is returned even when the element has no valid entity; in that case the
        // conditions are not rebuilt here.
        var topt = new TransformOpt(doc);
        topt.Elem = elem;
        var rootEntity = dao.GetEntity(schema);
        if (rootEntity.IsValid())
        {
            // The entity is fetched a second time and the copy from the validity check is not
            // reused; both come from the same schema.
            var entityDao = dao.GetEntity(schema);
            topt.Conditions = new System.Collections.ObjectModel.ObservableCollection<TransformOptCond>();
            // Each stored condition is a sub-entity in the Conditions array. They are read in
            // stored order, so the conditions on the model keep that order.
            var entities = entityDao.Get<IList<Entity>>("Conditions");
            foreach (var ent in entities)
            {
                var topt_c = new TransformOptCond(topt, doc, "");
                topt_c.Rule = ent.Get<string>("Rule");
                topt_c.Translate = ent.Get<bool>("Translate");

                if (topt_c.Translate)
                {
                    // Offsets are read as inches and rounded to 6 decimals before conversion, so
                    // 1.23456789 becomes 1.234568. The next three lines overwrite each value with
                    // its display-unit form, based on the document's display unit system, with
                    // millimetres as the metric unit.
                    topt_c.X.UserInputTypeDouble = Math.Round(ent.Get<double>("X", UnitTypeId.Inches), 6);
                    topt_c.Y.UserInputTypeDouble = Math.Round(ent.Get<double>("Y", UnitTypeId.Inches), 6);
                    topt_c.Z.UserInputTypeDouble = Math.Round(ent.Get<double>("Z", UnitTypeId.Inches), 6);
                    topt_c.X.UserInputTypeDouble = ConverterUnit.FromInchesToDisplayDouble(topt_c.X.UserInputTypeDouble, doc.DisplayUnitSystem, UnitTypeId.Millimeters);
                    topt_c.Y.UserInputTypeDouble = ConverterUnit.FromInchesToDisplayDouble(topt_c.Y.UserInputTypeDouble, doc.DisplayUnitSystem, UnitTypeId.Millimeters);
                    topt_c.Z.UserInputTypeDouble = ConverterUnit.FromInchesToDisplayDouble(topt_c.Z.UserInputTypeDouble, doc.DisplayUnitSystem, UnitTypeId.Millimeters);
                }

                topt_c.Rotate = ent.Get<bool>("Rotate");

                if (topt_c.Rotate)
                {
                    ElementId rp1 = ent.Get<ElementId>("RotatePlane1");
                    ElementId rp2 = ent.Get<ElementId>("RotatePlane2");
                    // Rotation is kept only when both reference plane ids are valid. If either id
                    // is invalid, Rotate is reset to false and the angle is not read, so a
                    // condition never claims a rotation without its two planes.
                    if (rp1 != ElementId.InvalidElementId && rp2 != ElementId.InvalidElementId)
                    {
                        // The explicit cast throws InvalidCastException if the id resolves to an
                        // element that is not a ReferencePlane. A null element passes through as
                        // null.
                        topt_c.RotatePlane1 = (ReferencePlane)doc.GetElement(rp1);
                        topt_c.RotatePlane2 = (ReferencePlane)doc.GetElement(rp2);
                        topt_c.RotatePlanesSet = true;
                        // The angle is read in degrees, the unit it was stored in.
                        topt_c.RotateAngle = ent.Get<double>("RotateAngle", UnitTypeId.Degrees);
                    }
                    else
                    {
                        topt_c.Rotate = false;
                    }
                }

                topt_c.Mirror = ent.Get<bool>("Mirror");

                if (topt_c.Mirror)
                {
                    ElementId mp = ent.Get<ElementId>("MirrorPlane");
                    // Like rotation, mirroring is turned off when no valid plane id was stored.
                    if (mp != ElementId.InvalidElementId)
                    {
                        topt_c.MirrorPlane = (ReferencePlane)doc.GetElement(mp);
                        topt_c.MirrorPlaneSet = true;
                    }
                    else
                    {
                        topt_c.Mirror = false;
                    }
                }

                // Copy is read whether or not a transform was kept, so a condition can carry only
                // the copy flag.
                topt_c.Copy = ent.Get<bool>("Copy");

                topt.Conditions.Add(topt_c);
            }
        }

        return topt;
    }

    /// <summary>
    /// Revit link types come first in the result, then CAD link types. With a view, both kinds
    /// are limited to types that have an instance in the view.
    /// </summary>
    public static List<LinkedFileOpt> GetLinkedFileOptions(Document doc, List<Element> elems = null, View v = null)
    {
        Logger.LogDebug($"{nameof(OptionTools)}.{nameof(GetLinkedFileOptions)}");

        SchemaDto schema = SchemaProvider.LinkedFileOptionSchema();

        List<LinkedFileOpt> optList = new List<LinkedFileOpt>();

        FilteredElementCollector rCollector, cCollector;
        HashSet<ElementId> viewTypeIds = null;
        if (v is null)
        {
            rCollector = new FilteredElementCollector(doc);
            cCollector = new FilteredElementCollector(doc);
        }
        else
        {
            rCollector = new FilteredElementCollector(doc);
            cCollector = new FilteredElementCollector(doc);
            // For a view, the set holds the type ids of every non-type element in the view. A link
            // type passes the filters below only if one of its instances appears there. Both
            // collectors still search the whole document.
            viewTypeIds = new HashSet<ElementId>(new FilteredElementCollector(doc, v.Id).WhereElementIsNotElementType().Select(e => e.GetTypeId()));
        }

        // Revit links are filtered by category and class. CAD links are filtered by class only, so
        // every CADLinkType, including imports, is a candidate.
        rCollector.OfCategory(BuiltInCategory.OST_RvtLinks).OfClass(typeof(RevitLinkType));
        cCollector.OfClass(typeof(CADLinkType));

        IEnumerable<Element> elemsInDocR = rCollector.Select(elem => (elem, ElementDaoFactory.Create(elem)))
                                                     .Where(ed => (viewTypeIds == null || viewTypeIds.Contains(ed.elem.Id)) && ed.Item2.GetEntity(schema).IsValid())
                                                     .Select(ted => ted.elem);
        IEnumerable<Element> elemsInDocC = cCollector.Select(elem => (elem, ElementDaoFactory.Create(elem)))
                                                     .Where(ed => (viewTypeIds == null || viewTypeIds.Contains(ed.elem.Id)) && ed.Item2.GetEntity(schema).IsValid())
                                                     .Select(ted => ted.elem);

        // Revit link options are added before CAD link options, which gives the order described in
        // the summary.
        foreach (var felem in elemsInDocR)
        {
            if (elems != null && elems.Count >= 1 && (elems.Where(el => el.Id == felem.Id).ToList()).Count <= 0) // filters for elements
                continue;

            LinkedFileOpt fopt = GetLinkedFileOption(doc, felem);

            if (fopt.Conditions.Count > 0)
                optList.Add(fopt);
        }

        foreach (var felem in elemsInDocC)
        {
            if (elems != null && elems.Count >= 1 && (elems.Where(el => el.Id == felem.Id).ToList()).Count <= 0) // filters for elements
                continue;

            LinkedFileOpt fopt = GetLinkedFileOption(doc, felem);

            if (fopt.Conditions.Count > 0)
                optList.Add(fopt);
        }

        return optList;
    }

    public static LinkedFileOpt GetLinkedFileOption(Document doc, Element elem, bool GetLoadingData = false)
    {
        Logger.LogDebug($"{nameof(OptionTools)}.{nameof(GetLinkedFileOption)}");

        SchemaDto schema = SchemaProvider.LinkedFileOptionSchema();

        var dao = ElementDaoFactory.Create(elem);

        // No owner is passed to the linked-file model; only the element is attached.
        var fopt = new LinkedFileOpt(null);
        fopt.Elem = elem;
        var rootEntity = dao.GetEntity(schema);
        if (rootEntity.IsValid())
        {
            var entityDao = dao.GetEntity(schema);
            fopt.Conditions = new System.Collections.ObjectModel.ObservableCollection<LinkedFileOptCond>();
            // Each stored condition supplies a rule plus the current and new file paths, read from
            // the FileAddress and NewFileAddress fields.
            var entities = entityDao.Get<IList<Entity>>("Conditions");
            foreach (var ent in entities)
            {
                var fopt_c = new LinkedFileOptCond(fopt, "");
                fopt_c.Rule = ent.Get<string>("Rule");
                fopt_c.CurrentFilePath = ent.Get<string>("FileAddress");
                fopt_c.NewFilePath = ent.Get<string>("NewFileAddress");

                // An invalid parameter id is stored as null. Otherwise, and only when
                // GetLoadingData is true, the parameter is looked up on the element by treating
                // the id's integer value as a BuiltInParameter.
                if (fopt_c.ParameterId == ElementId.InvalidElementId)
                    fopt_c.ParameterId = null;
                else
                {
                    if (GetLoadingData)
                        fopt_c.InitialParameter = elem.get_Parameter((BuiltInParameter)fopt_c.ParameterId.Value);
                }

                // When nothing set an initial value, it falls back to the current option value, so
                // the two start equal.
                if (string.IsNullOrEmpty(fopt_c.InitialOptValue))
                    fopt_c.InitialOptValue = fopt_c.OptValue;

                // A condition is kept only when its stored current path contains the element's
                // name, a case-sensitive substring test. For example, a type named Site.rvt
                // matches a stored path ending in Site.rvt. Conditions whose path names another
                // link are dropped.
                if (fopt_c.CurrentFilePath.Contains(elem.Name))
                    fopt.Conditions.Add(fopt_c);
            }
        }

        return fopt;
    }

    public static XYZ GetViewSectionMarker(Document doc, ViewSection vs)
    {
        Logger.LogDebug($"{nameof(OptionTools)}.{nameof(GetViewSectionMarker)}");

        SchemaDto schema = SchemaProvider.ViewSectionMarkerSchema();

        var dao = ElementDaoFactory.Create(vs);
        // Returns null when the section view has no valid marker entity, so callers must handle a
        // missing marker.
        if (dao.GetEntity(schema).IsValid())
        {
            var entityDao = dao.GetEntity(schema);
            // The point is read with the Custom unit mapping, the same mapping used when the
            // authored origin is saved below.
            ForgeTypeIdDto forgeTypeIdDto = MapperFactory.GetForgeTypeIdMapper().MapToDto(UnitTypeId.Custom);
            return entityDao.Get<XYZ>("Value", forgeTypeIdDto);
        }

        return null;
    }

    public static XYZ GetAuthoredViewOrigin(Document doc, ViewSection vs)
    {
        Logger.LogDebug($"{nameof(OptionTools)}.{nameof(GetAuthoredViewOrigin)}");

        SchemaDto schema = SchemaProvider.AuthoredViewOriginSchema();

        var dao = ElementDaoFactory.Create(vs);
        // Mirrors GetViewSectionMarker but reads the authored-origin schema, and likewise returns
        // null when nothing is stored.
        if (dao.GetEntity(schema).IsValid())
        {
            var entityDao = dao.GetEntity(schema);
            ForgeTypeIdDto forgeTypeIdDto = MapperFactory.GetForgeTypeIdMapper().MapToDto(UnitTypeId.Custom);
            return entityDao.Get<XYZ>("Value", forgeTypeIdDto);
        }

        return null;
    }

    public static void SaveAuthoredViewOriginIfAbsent(Document doc, ViewSection vs, XYZ origin)
    {
        Logger.LogDebug($"{nameof(OptionTools)}.{nameof(SaveAuthoredViewOriginIfAbsent)}");

        // Null inputs are ignored without logging a warning or opening a transaction.
        if (vs is null || origin is null)
            return;

        try
        {
            SchemaDto schema = SchemaProvider.AuthoredViewOriginSchema();
            var dao = ElementDaoFactory.Create(vs);
            // An origin is written only once. If an entity already exists the method returns, so
            // the first captured origin is kept and later calls never replace it.
            if (dao.GetEntity(schema).IsValid())
                return;

            // The method opens its own transaction. If anything throws before Commit, disposing
            // the uncommitted transaction rolls it back.
            using var transaction = new Transaction(doc, "Set Authored View Origin");
            transaction.Start();

            IEntityDao entityDao = EntityDaoFactory.CreateFromSchema(schema);
            ForgeTypeIdDto forgeTypeIdDto = MapperFactory.GetForgeTypeIdMapper().MapToDto(UnitTypeId.Custom);
            // The origin is stored under Value with the Custom unit mapping, matching how
            // GetAuthoredViewOrigin reads it.
            entityDao.Set("Value", origin, forgeTypeIdDto);

            dao.SetEntity(entityDao);

            Logger.LogInfo($"{nameof(OptionTools)}.{nameof(SaveAuthoredViewOriginIfAbsent)}: captured authored origin for view {vs.Id} at ({origin.X:F3}, {origin.Y:F3}, {origin.Z:F3})");

            transaction.Commit();
        }
        catch (Exception ex)
        {
            // Every exception, including a failed transaction start, is only logged as a warning,
            // so the caller cannot tell whether the origin was saved. The Visual Basic runtime
            // error state is set before logging and cleared after it.
            ProjectData.SetProjectError(ex);
            Logger.LogWarning(ex);
            ProjectData.ClearProjectError();
        }
    }

    public static List<PropertyOpt> GetPropertyOptions(Document doc, PropertyOptionCollectMode PropOptMode = PropertyOptionCollectMode.All, List<Element> elems = null, View v = null)
    {
        Logger.LogDebug($"{nameof(OptionTools)}.{nameof(GetPropertyOptions)}");

        SchemaDto schema = SchemaProvider.PropertyOptionSchema();

        List<PropertyOpt> optList = new List<PropertyOpt>();

        FilteredElementCollector collector;
        if (v is null)
            collector = new FilteredElementCollector(doc);
        else
        {
            collector = new FilteredElementCollector(doc, v.Id);
        }

        collector.WhereElementIsNotElementType();
        IEnumerable<Element> elemsInDoc = collector.Select(elem => (elem, ElementDaoFactory.Create(elem)))
                                                   .Where(ed => ed.Item2.GetEntity(schema).IsValid())
                                                   .Select(ted => ted.elem);
        foreach (var elem in elemsInDoc)
        {
            // ExcludeGroups skips Group elements, GroupsOnly skips everything else, and All
            // applies no group filter. This check runs before the element-list narrowing.
            if (PropOptMode == PropertyOptionCollectMode.ExcludeGroups && elem is Group)
                continue;
            else if (PropOptMode == PropertyOptionCollectMode.GroupsOnly && elem as Group == null)
                continue;

            if (elems != null && elems.Count >= 1 && (elems.Where(el => el.Id == elem.Id).ToList()).Count <= 0)
                continue;

            PropertyOpt popt = GetPropertyOption(doc, elem);

            if (popt.Conditions.Count > 0)
                optList.Add(popt);
        }

        return optList;
    }

    public static PropertyOpt GetPropertyOption(Document doc, Element elem, bool GetLoadingData = false)
    {
        Logger.LogDebug($"{nameof(OptionTools)}.{nameof(GetPropertyOption)}");

        SchemaDto schema = SchemaProvider.PropertyOptionSchema();

        var popt = new PropertyOpt(elem);
        var dao = ElementDaoFactory.Create(elem);
        if (dao.GetEntity(schema).IsValid())
        {
            var entityDao = dao.GetEntity(schema);
            popt.Conditions = new System.Collections.ObjectModel.ObservableCollection<PropertyOptCond>();
            var entities = entityDao.Get<IList<Entity>>("Conditions");
            foreach (var ent in entities)
            {
                var popt_c = new PropertyOptCond(popt, "");
                popt_c.Rule = ent.Get<string>("Rule");
                // An invalid parameter id becomes null. A valid one is resolved, only when loading
                // data, by casting its integer value to BuiltInParameter.
                popt_c.ParameterId = ent.Get<ElementId>("ParameterId");
                if (popt_c.ParameterId == ElementId.InvalidElementId)
                    popt_c.ParameterId = null;
                else
                {
                    if (GetLoadingData)
                        popt_c.InitialParameter = elem.get_Parameter((BuiltInParameter)popt_c.ParameterId.Value);
                }
                // AsElementId holds an element value for the condition. An invalid id becomes
                // null, so null means the condition has no element value.
                popt_c.ElementId = ent.Get<ElementId>("AsElementId");
                if (popt_c.ElementId == ElementId.InvalidElementId)
                    popt_c.ElementId = null;
                else
                {
                    if (GetLoadingData)
                    {
                        var mel = doc.GetElement(popt_c.ElementId);
                        // Element types are shown as family name, a colon, then type name. Other
                        // elements are shown by name. A deleted or missing element leaves the
                        // value null, and the fallback below then fills it.
                        if (mel is ElementType met)
                            popt_c.InitialOptValue = $"{met.FamilyName}: {met.Name}";
                        else
                        {
                            popt_c.InitialOptValue = mel?.Name;
                        }
                    }
                }
                // OptValue always comes from the stored string, even when an element id was also
                // stored.
                popt_c.OptValue = ent.Get<string>("AsString");
                // If no display value was produced from the element id, the initial value falls
                // back to the stored string.
                if (string.IsNullOrEmpty(popt_c.InitialOptValue))
                    popt_c.InitialOptValue = popt_c.OptValue;
                popt.Conditions.Add(popt_c);
            }
        }

        return popt;
    }
}
