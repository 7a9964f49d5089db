/*
 * Creates, groups and removes text-note labels in the active Revit view that spell out the option
 * rules and auto-dimension settings stored on elements. Most AddAll methods gather one kind of
 * option from the given elements, keep only options with failing rules when ErrorsOnly is set,
 * merge equal options through FindDuplicate, delete that kind's existing labels in the active
 * view, and pass the groups to the matching Add…Labels method. Those methods build the label text
 * from the option's conditions and mostly hand off to AddInPlaceOptionLabels for placement and
 * leaders. The labels created here carry a schema entity, which is how GetOptionLabelQuery later
 * finds them for deletion. Because they create and delete elements, callers need an open Revit
 * transaction.
 */
using Autodesk.Revit.DB;
using Autodesk.Revit.DB.Architecture;
using GarbeRen.Common;
using GarbeRen.Common.Models;
using GarbeRen.DataIsolation;
using GarbeRen.DataIsolation.DTOs;
using GarbeRen.DataIsolation.Extensions;
using GarbeRen.DataIsolation.Helpers;
using GarbeRen.DataIsolation.Interfaces;
using GarbeRen.Logging;
using GarbeRen.Revit.Models;
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows;

namespace GarbeRen.Revit;

//Option Label Tools routines that use user input, which makes them not good for
//unit testing, or otherwise are not able to be performed by one of the
//ProxyFunctions class objects.

public static class OptionLabelTools
{
    //These are option label tools using user input, which does not work well in Unit Tests,
    //or batch operations.

    public static void DeleteAllOptionLabels(Document doc, View v = null)
    {
        Logger.LogDebug($"{nameof(OptionLabelTools)}.{nameof(DeleteAllOptionLabels)}");

        //Collect All the Options.
        var DelElems = new List<ElementId>();
        // These nine names must match the case labels in GetOptionLabelQuery, because a name with
        // no case yields no elements and nothing is removed for it. Passing the shared DelElems
        // list makes DeleteOptionLabels only collect ids, so every kind found is removed in the
        // single Delete call below.
        string[] nameSchemas = ["ObjectOptionLabel", "PropertyOptionLabel", "TextOptionLabel",
                "TransformOptionLabel", "ScopeBoxOptionLabel", "ExtOpeningAutoDimLabel",
                "IntAutoDimWallOverrideLabel", "IntAutoDimLineLabels", "LinkedFileOptionLabel"];
        foreach (string nameSchema in nameSchemas)
            DeleteOptionLabels(doc, nameSchema, v, DelElems);

        //Then Delete the Options
        if (DelElems.Count > 0)
            doc.Delete(DelElems);
        else
            Logger.LogInfo("No option labels found to delete.");
    }

    /// <summary>
    /// Collects the same nine label kinds as DeleteAllOptionLabels but returns the id list, typed
    /// as object, so callers must cast it back to List&lt;ElementId&gt;. The ids are collected
    /// document-wide when v is null and only from that view otherwise.
    /// </summary>
    public static object DeleteAllOptionLabelsForSolve(Document doc, View? v = null)
    {
        Logger.LogDebug($"{nameof(OptionLabelTools)}.{nameof(DeleteAllOptionLabels)}");

        //Collect All the Options.
        var DelElems = new List<ElementId>();
        string[] nameSchemas = ["ObjectOptionLabel", "PropertyOptionLabel", "TextOptionLabel",
                "TransformOptionLabel", "ScopeBoxOptionLabel", "ExtOpeningAutoDimLabel",
                "IntAutoDimWallOverrideLabel", "IntAutoDimLineLabels", "LinkedFileOptionLabel"];
        foreach (string nameSchema in nameSchemas)
            DeleteOptionLabels(doc, nameSchema, v, DelElems);

        //Then Delete the Options
        if (DelElems.Count > 0)
        {
            // Deletion depends on a view being supplied; with v null the model is left unchanged
            // and the caller gets the ids of every label in the document.
            if (v is not null)
                doc.Delete(DelElems);
        }

        return DelElems;
    }

    /// <summary>
    /// Finds the elements carrying the label entity for nameSchema, excluding element types. When
    /// DelElems is null the matches are deleted at once; when a list is passed the ids are only
    /// appended to it and deleting is left to the caller, which lets DeleteAllOptionLabels batch
    /// several kinds into one Delete.
    /// </summary>
    public static void DeleteOptionLabels(Document doc, string nameSchema, View? v = null,
        List<ElementId>? DelElems = null)
    {
        Logger.LogDebug($"{nameof(OptionLabelTools)}.{nameof(DeleteOptionLabels)}");

        // A collector built with a view id returns only elements visible in that view, so labels
        // in other views survive a view-scoped delete.
        var collector = v == null ? new FilteredElementCollector(doc) : new FilteredElementCollector(doc, v.Id);
        collector.WhereElementIsNotElementType();

        // The query is deferred; the element DAOs are created and tested only when AddRange
        // enumerates it below.
        IEnumerable<Element> query = GetOptionLabelQuery(nameSchema, collector);

        if (DelElems == null)
        {
            DelElems = new List<ElementId>();
            DelElems.AddRange(from elem in query select elem.Id);

            doc.Delete(DelElems);
        }
        else
        {
            DelElems.AddRange(from elem in query select elem.Id);
        }
    }

    /// <summary>
    /// Maps a label kind name to a LINQ query that wraps each collected element in an element DAO
    /// and keeps the element only when the DAO returns a valid entity for that kind's schema. The
    /// nine branches differ only in which SchemaProvider method supplies the schema. The cast to
    /// ElementDao requires the factory to return that concrete type; any other type throws
    /// InvalidCastException while the query is enumerated.
    /// </summary>
    private static IEnumerable<Element> GetOptionLabelQuery(string nameSchema, FilteredElementCollector collector)
    {
        Logger.LogDebug($"{nameof(OptionLabelTools)}.{nameof(GetOptionLabelQuery)}");



        switch (nameSchema)
        {
            case "ObjectOptionLabel":
                {
                    // Example: with "ObjectOptionLabel", an element passes only if GetEntity for
                    // the object option label schema returns an entity whose IsValid is true;
                    // elements without that entity are dropped.
                    var query = from elem in collector select new { elem, elemDao = ElementDaoFactory.Create(elem) } into entry where entry.elemDao.GetEntity(SchemaProvider.ObjectOptionLabelSchema((ElementDao)entry.elemDao)).IsValid() select entry.elem;
                    return query;
                }

            case "PropertyOptionLabel":
                {
                    var query = from elem in collector select new { elem, elemDao = ElementDaoFactory.Create(elem) } into entry where entry.elemDao.GetEntity(SchemaProvider.PropertyOptionLabelSchema((ElementDao)entry.elemDao)).IsValid() select entry.elem;
                    return query;
                }

            case "TextOptionLabel":
                {
                    var query = from elem in collector select new { elem, elemDao = ElementDaoFactory.Create(elem) } into entry where entry.elemDao.GetEntity(SchemaProvider.TextOptionLabelSchema((ElementDao)entry.elemDao)).IsValid() select entry.elem;
                    return query;
                }

            case "TransformOptionLabel":
                {
                    var query = from elem in collector select new { elem, elemDao = ElementDaoFactory.Create(elem) } into entry where entry.elemDao.GetEntity(SchemaProvider.TransformOptionLabelSchema((ElementDao)entry.elemDao)).IsValid() select entry.elem;
                    return query;
                }

            case "ScopeBoxOptionLabel":
                {
                    var query = from elem in collector select new { elem, elemDao = ElementDaoFactory.Create(elem) } into entry where entry.elemDao.GetEntity(SchemaProvider.ScopeBoxOptionLabelSchema((ElementDao)entry.elemDao)).IsValid() select entry.elem;
                    return query;
                }

            case "ExtOpeningAutoDimLabel":
                {
                    var query = from elem in collector select new { elem, elemDao = ElementDaoFactory.Create(elem) } into entry where entry.elemDao.GetEntity(SchemaProvider.ExtOpeningAutoDimLabelSchema((ElementDao)entry.elemDao)).IsValid() select entry.elem;
                    return query;
                }

            case "IntAutoDimWallOverrideLabel":
                {
                    var query = from elem in collector select new { elem, elemDao = ElementDaoFactory.Create(elem) } into entry where entry.elemDao.GetEntity(SchemaProvider.IntAutoDimWallOverrideLabelSchema((ElementDao)entry.elemDao)).IsValid() select entry.elem;
                    return query;
                }


            case "IntAutoDimLineLabels":
                {
                    var query = from elem in collector select new { elem, elemDao = ElementDaoFactory.Create(elem) } into entry where entry.elemDao.GetEntity(SchemaProvider.IntAutoDimLineLabelsSchema((ElementDao)entry.elemDao)).IsValid() select entry.elem;
                    return query;
                }

            case "LinkedFileOptionLabel":
                {
                    var query = from elem in collector select new { elem, elemDao = ElementDaoFactory.Create(elem) } into entry where entry.elemDao.GetEntity(SchemaProvider.LinkedFileOptionLabelSchema((ElementDao)entry.elemDao)).IsValid() select entry.elem;
                    return query;
                }
        }

        // Names that match no case end here, so callers collect and delete nothing for them.
        return [];
    }

    /// <summary>
    /// Finds a related element purely by id arithmetic. For an element in the Revit link category
    /// it returns the link whose id is exactly one greater, so id 500 matches 501. For an element
    /// whose name equals its category name it searches that category for an id exactly ten greater,
    /// so 500 matches 510. Returns null when neither test applies or nothing matches, with the
    /// ElementId boxed as object. elem must have a non-null Category, since both tests read it.
    /// </summary>
    public static object? GetLinkedElementIds2(Document doc, Element elem)
    {
        Logger.LogDebug($"{nameof(OptionLabelTools)}.{nameof(GetLinkedElementIds2)}");

        ElementId? linkedId = null;

        if (elem.Category.BuiltInCategory == BuiltInCategory.OST_RvtLinks)
        {
            var elems = new FilteredElementCollector(doc);
            elems.OfCategory(BuiltInCategory.OST_RvtLinks);

            foreach (var el in elems)
            {
                if (el.Id.Value - 1L == elem.Id.Value)
                {
                    linkedId = el.Id;
                    break;
                }
            }
        }
        else if (elem.Category.Name.ToString() == elem.Name)
        {
            var elems = new FilteredElementCollector(doc);
            elems.OfCategoryId(elem.Category.Id);

            foreach (var el in elems)
            {
                if (el.Id.Value - 10L == elem.Id.Value)
                {
                    linkedId = el.Id;
                    break;
                }
            }
        }
        return linkedId;
    }

    /// <summary>
    /// Decides whether two elements are close enough to share one label by reducing each
    /// active-view bounding box to a reference point and comparing the distance between the points
    /// with ps.GroupLabelsMaxObjectDistance. A missing box in the active view throws
    /// InvalidOperationException with Source set to this method's name, so catch blocks can tell it
    /// apart from other failures.
    /// </summary>
    public static bool GroupInPlaceOptionLabels(Document doc, ProjectSettings ps, Element e1, Element e2)
    {
        Logger.LogDebug($"{nameof(OptionLabelTools)}.{nameof(GroupInPlaceOptionLabels)}");

        string invalidMsg = "Unable to create option labels in the current view. The element may not be visible or the view configuration may be incompatible with this operation.";

        var box1 = e1.get_BoundingBox(doc.ActiveView);
        var box2 = e2.get_BoundingBox(doc.ActiveView);

        if (box1 == null || box2 == null)
        {
            var ex = new InvalidOperationException(invalidMsg);
            ex.Source = $"{nameof(OptionLabelTools)}.{nameof(GroupInPlaceOptionLabels)}";
            throw ex;
        }

        XYZ cen1, cen2;

        // In plan views Z is set to zero so only horizontal distance counts, and an element whose
        // box diagonal reaches CenterLabelMaxObjectExtents is represented by its max corner
        // instead of its center. Example: a box from (0,0) to (4,3) has diagonal 5; with a limit
        // of 10 it gives (2,1.5,0), with a limit of 4 it gives (4,3,0).
        if (doc.ActiveView is ViewPlan)
        {
            if (box1.Min.DistanceTo(box1.Max) < ps.CenterLabelMaxObjectExtents)
                cen1 = new XYZ((box1.Min.X + box1.Max.X) / 2.0, (box1.Min.Y + box1.Max.Y) / 2.0, 0.0);
            else
            {
                cen1 = new XYZ(box1.Max.X, box1.Max.Y, 0.0);
            }

            if (box2.Min.DistanceTo(box2.Max) < ps.CenterLabelMaxObjectExtents)
                cen2 = new XYZ((box2.Min.X + box2.Max.X) / 2.0, (box2.Min.Y + box2.Max.Y) / 2.0, 0.0);
            else
            {
                cen2 = new XYZ(box2.Max.X, box2.Max.Y, 0.0);
            }
        }
        else
        {
            // Outside plan views full 3D box centers are used whatever the element size.
            cen1 = new XYZ((box1.Min.X + box1.Max.X) / 2.0, (box1.Min.Y + box1.Max.Y) / 2.0,
                (box1.Min.Z + box1.Max.Z) / 2.0);

            cen2 = new XYZ((box2.Min.X + box2.Max.X) / 2.0, (box2.Min.Y + box2.Max.Y) / 2.0,
                (box2.Min.Z + box2.Max.Z) / 2.0);
        }

        // The test is strict, so points exactly GroupLabelsMaxObjectDistance apart are not
        // grouped.
        if (cen1.DistanceTo(cen2) < ps.GroupLabelsMaxObjectDistance)
            return true;

        return false;
    }

    //These are the option tools, but for "add all" option label tools.

    public static void AddAllOptionLabels(Document doc, List<Element> elems, bool ErrorsOnly = false)
    {
        // Each call deletes and re-creates only its own kind of label in the active view. Scope
        // box labels are handled only when the active view is a plan view, so elsewhere existing
        // scope box labels are neither removed nor redrawn.
        Logger.LogDebug($"{nameof(OptionLabelTools)}.{nameof(AddAllOptionLabels)}");

        AddAllObjectOptionLabels(doc, elems, ErrorsOnly);
        AddAllPropertyOptionLabels(doc, elems, ErrorsOnly);
        AddAllTextOptionLabels(doc, elems, ErrorsOnly);
        AddAllTransformOptionLabels(doc, elems, ErrorsOnly);
        AddAllExtOpeningAutoDimLabels(doc, elems, ErrorsOnly);
        AddAllIntAutoDimWallOverrideLabels(doc, elems, ErrorsOnly);
        AddAllIntAutoDimLineLabels(doc, elems, ErrorsOnly);
        AddAllLinkedFileOptionLabels(doc, elems, ErrorsOnly);

        if (doc.ActiveView is ViewPlan)
            AddAllScopeBoxOptionLabels(doc, elems, ErrorsOnly);
    }

    /// <summary>
    /// Labels object options of the given elements in the active view. Options that FindDuplicate
    /// considers equal under the project settings are merged, so one label with one leader per
    /// element serves the whole group. With ErrorsOnly only options whose single Rule fails
    /// validation are labeled.
    /// </summary>
    public static void AddAllObjectOptionLabels(Document doc, List<Element> elems, bool ErrorsOnly = false)
    {
        Logger.LogDebug($"{nameof(OptionLabelTools)}.{nameof(AddAllObjectOptionLabels)}");


        // Project settings are parsed from the XML stored in the document; ps supplies the
        // comparison limits used by FindDuplicate.
        string GarbeRenXML = GarbeRenDefaults.GetGarbeRenXML(doc);
        ProjectSettings ps = GarbeRen.Common.GarbeRenXml.GetProjectSettings(GarbeRenXML);

        var ObjectOpts = new List<ObjectOpt>();

        foreach (var v in OptionTools.GetObjectOptions(doc, elems, doc.ActiveView))
        {
            Element elem = v.Elem;
            // Each iteration builds its own ObjectOpt from the element; its Elems list collects
            // every element that will share this option's label.
            ObjectOpt o2 = OptionTools.GetObjectOption(elem);

            if (ErrorsOnly)
            {
                // A null result from ValidRule counts as no error, so in errors-only mode a valid
                // rule skips the element entirely.
                var optRule = new Common.Models.OptRule(GarbeRenXML, o2.Rule);
                var errorResult = optRule.ValidRule(GarbeRenXML);
                if (errorResult is null)
                {
                    continue;

                }
            }

            // FindDuplicate searches only the options kept so far; the first element of a new
            // group goes into its own option, and later matches are appended to the existing one.
            // Example: three doors with the same rule give one ObjectOpt whose Elems has three
            // entries, producing one label with three leaders.
            ObjectOpt? result = o2.FindDuplicate(ObjectOpts, doc, ps);
            if (result == null)
            {
                o2.Elems.Add(elem);
                ObjectOpts.Add(o2);
            }
            else
            {
                result.Elems.Add(elem);
            }
        }

        // Old labels are removed only after all options are gathered, and only in the active view.
        DeleteOptionLabels(doc, "ObjectOptionLabel", doc.ActiveView);

        AddObjectOptionLabels(doc, ObjectOpts);
    }

    /// <summary>
    /// Builds a single linked-file option for the active view from the project's Revit and CAD
    /// linked-file settings, copies link types, rules and paths from those settings onto its
    /// conditions, and replaces the view's linked-file labels with one label describing it.
    /// </summary>
    public static void AddAllLinkedFileOptionLabels(Document doc, List<Element> elems, bool ErrorsOnly = false)
    {
        Logger.LogDebug($"{nameof(OptionLabelTools)}.{nameof(AddAllLinkedFileOptionLabels)}");

        string GarbeRenXML = GarbeRenDefaults.GetGarbeRenXML(doc);
        ProjectSettings ps = GarbeRen.Common.GarbeRenXml.GetProjectSettings(GarbeRenXML);

        var LinkedFileOpts = new List<LinkedFileOpt>();

        foreach (var v in OptionTools.GetLinkedFileOptions(doc, elems, doc.ActiveView))
        {
            Element elem = v.Elem;
            LinkedFileOpt opt = OptionTools.GetLinkedFileOption(doc, elem);

            LinkedFileOpt? result = opt.FindDuplicate(LinkedFileOpts);
            if (result == null)
            {
                opt.Elems.Add(elem);
                LinkedFileOpts.Add(opt);
            }
            else
            {
                result.Elems.Add(elem);
            }
        }

        // The settings come back as object and are walked through the non-generic IEnumerable;
        // NewFilePath and Rules are read by late binding, so these members are looked up by name
        // at run time and a missing member fails only then. rs and cs come from the same calls and
        // are indexed directly further down.
        object revitLinkedFiles = SettingTools.GetRevitLinkedFiles(doc);
        LinkedFileOpt o2 = OptionTools.GetLinkedFileOption(doc, doc.ActiveView, true);

        // The view itself becomes the option's element, so AddInPlaceOptionLabels places the label
        // from the view's own bounding box in the active view.
        o2.Elems.Add(doc.ActiveView);

        o2.PrepareForEdit(doc);

        var rs = SettingTools.GetRevitLinkedFiles(doc);
        var cs = SettingTools.GetCADLinkedFiles(doc);
        foreach (var f in (System.Collections.IEnumerable)revitLinkedFiles)
        {
            var oc = new LinkedFileOptCond();
            oc.NewFilePath = Microsoft.VisualBasic.CompilerServices.Conversions.ToString(Microsoft.VisualBasic.CompilerServices.NewLateBinding.LateGet(f, null, "NewFilePath", Array.Empty<object>(), null, null, null));
            oc.Rule = Microsoft.VisualBasic.CompilerServices.Conversions.ToString(Microsoft.VisualBasic.CompilerServices.NewLateBinding.LateGet(f, null, "Rules", Array.Empty<object>(), null, null, null));
            o2.Conditions.Add(oc);
        }

        // The first condition is dropped after the Revit files are appended; Conditions must not
        // be empty here, otherwise RemoveAt(0) throws ArgumentOutOfRangeException.
        o2.Conditions.RemoveAt(0);

        var cadLinkedFiles = SettingTools.GetCADLinkedFiles(doc);
        foreach (var c in (System.Collections.IEnumerable)cadLinkedFiles)
        {
            var oc = new LinkedFileOptCond();
            oc.NewFilePath = Microsoft.VisualBasic.CompilerServices.Conversions.ToString(Microsoft.VisualBasic.CompilerServices.NewLateBinding.LateGet(c, null, "NewFilePath", Array.Empty<object>(), null, null, null));
            oc.Rule = Microsoft.VisualBasic.CompilerServices.Conversions.ToString(Microsoft.VisualBasic.CompilerServices.NewLateBinding.LateGet(c, null, "Rules", Array.Empty<object>(), null, null, null));
            o2.Conditions.Add(oc);
        }


        // i walks o2's conditions alongside the Revit settings in rs, while c2 counts only .dwg
        // conditions to index the CAD settings in cs. o3 refers to the same object as o2, so
        // removals through o3 change o2.Conditions; the loop enumerates a ToList snapshot so those
        // removals don't break the enumeration.
        int i = 0;
        int c2 = 0;
        var o3 = o2;
        foreach (var condition in o2.Conditions.ToList())
        {
            bool hasErrors = false;
            // In errors-only mode a condition whose rule fails validation is kept and one that
            // validates is removed; both paths continue, so the link-type and path copying below
            // runs only when ErrorsOnly is false.
            if (ErrorsOnly)
            {
                hasErrors = false;
                var optRule = new Common.Models.OptRule(GarbeRenXML, condition.Rule);
                var errorResult = optRule.ValidRule(GarbeRenXML);
                if (errorResult is not null)
                {
                    hasErrors = true;
                    continue;
                }
                else
                {
                    o3.Conditions.Remove(condition);
                    if (!hasErrors)
                        continue;
                }
            }

            // A condition whose new path names an .rvt file takes the link type, rule and both
            // paths from the Revit setting at the same index i. Contains is case-sensitive, so
            // only the two spellings tested here match.
            if (o2.Conditions[i].NewFilePath.Contains(".rvt") || o2.Conditions[i].NewFilePath.Contains(".ifc.RVT"))
            {
                o2.RevitLinkModel3.RevitLinkType = rs[i].RevitLinkModel2.RevitLinkType;
                o2.Conditions[i].Rule = rs[i].Rules;
                o2.Conditions[i].CurrentFilePath = rs[i].OriginalFilePath;
                o2.Conditions[i].NewFilePath = rs[i].NewFilePath;
            }

            // Everything visible in the active view, used to check whether a CAD file's category
            // name shows up in it.
            var elems2 = new FilteredElementCollector(doc, doc.ActiveView.Id);

            // A .dwg condition takes the CAD setting at c2 only if some visible element's category
            // name occurs in that setting's original path. c2 advances for every .dwg condition,
            // whether or not a match was found.
            if (o2.Conditions[i].NewFilePath.Contains(".dwg"))
            {
                bool found = false;
                foreach (var e in elems2)
                {
                    found = false;
                    if (e.Category is not null)
                        if (cs[c2].OriginalFilePath.Contains(e.Category.Name))
                        {
                            found = true;
                            break;
                        }
                }

                if (found)
                    {
                        o2.CADLinkModel3.CADLinkType = cs[c2].CADLinkType;
                        o2.Conditions[i].Rule = cs[c2].Rules;
                        o2.Conditions[i].CurrentFilePath = cs[c2].OriginalFilePath;
                        o2.Conditions[i].NewFilePath = cs[c2].NewFilePath;
                    }
                c2++;
            }
            i++;
        }

        // The list holds the one view-level option; o3 and o2 are the same object, whose
        // conditions were already trimmed in errors-only mode.
        var optSrcs = new List<LinkedFileOpt>();
        if (ErrorsOnly)
            optSrcs.Add(o3);
        else
            optSrcs.Add(o2);

        DeleteOptionLabels(doc, "LinkedFileOptionLabel", doc.ActiveView);

        AddLinkedFileOptionLabels(doc, optSrcs);
    }

    /// <summary>
    /// Labels property options of the given elements, merged through FindDuplicate. With ErrorsOnly
    /// an option is labeled only when some condition has a failing rule, no ParameterId, a
    /// parameter the element lacks, or an ElementId-stored parameter with no target id; checking
    /// stops at the first such problem.
    /// </summary>
    public static void AddAllPropertyOptionLabels(Document doc, List<Element> elems, bool ErrorsOnly = false)
    {
        Logger.LogDebug($"{nameof(OptionLabelTools)}.{nameof(AddAllPropertyOptionLabels)}");

        string GarbeRenXML = GarbeRenDefaults.GetGarbeRenXML(doc);
        ProjectSettings ps = GarbeRen.Common.GarbeRenXml.GetProjectSettings(GarbeRenXML);

        var PropertyOpts = new List<PropertyOpt>();

        foreach (var v in OptionTools.GetPropertyOptions(doc, PropertyOptionCollectMode.All, elems, doc.ActiveView))
        {
            Element elem = v.Elem;
            PropertyOpt o3 = OptionTools.GetPropertyOption(doc, elem);

            if (ErrorsOnly)
            {
                bool hasErrors = false;
                foreach (var o2 in o3.Conditions)
                {
                    var optRule = new Common.Models.OptRule(GarbeRenXML, o2.Rule);
                    var errorResult = optRule.ValidRule(GarbeRenXML);
                    if (errorResult is not null || o2.ParameterId is null)
                    {
                        hasErrors = true;
                        break;  // eject if error found.
                    }

                    // ParameterId's value is used as a BuiltInParameter, so the lookup goes
                    // through the built-in parameter enumeration on the option's element.
                    var parm = o3.Elem.get_Parameter((BuiltInParameter)o2.ParameterId.Value);
                    if (parm is null)
                    {
                        hasErrors = true;
                        break;
                    }

                    // Only parameters that store an ElementId need a target id; other storage
                    // types pass this check.
                    if (parm.StorageType == StorageType.ElementId)
                        if (o2.ElementId == null || o2.ElementId == ElementId.InvalidElementId)
                        {
                            hasErrors = true;
                            break;
                        }
                }
                if (!hasErrors)
                    continue;
            }

            var result = o3.FindDuplicate(PropertyOpts, doc, ps);
            if (result == null)
            {
                o3.Elems.Add(elem);
                PropertyOpts.Add(o3);
            }
            else
            {
                result.Elems.Add(elem);
            }
        }

        DeleteOptionLabels(doc, "PropertyOptionLabel", doc.ActiveView);

        AddPropertyOptionLabels(doc, PropertyOpts);
    }

    /// <summary>
    /// Labels text options of the given elements, merged through FindDuplicate. With ErrorsOnly an
    /// option is kept when at least one of its conditions has a rule that fails validation; options
    /// whose rules all validate are skipped.
    /// </summary>
    public static void AddAllTextOptionLabels(Document doc, List<Element> elems, bool ErrorsOnly = false)
    {
        Logger.LogDebug($"{nameof(OptionLabelTools)}.{nameof(AddAllTextOptionLabels)}");

        string GarbeRenXML = GarbeRenDefaults.GetGarbeRenXML(doc);
        ProjectSettings ps = GarbeRen.Common.GarbeRenXml.GetProjectSettings(GarbeRenXML);

        var TextOpts = new List<TextOpt>();

        foreach (var v in OptionTools.GetTextOptions(doc, elems, doc.ActiveView))
        {
            Element elem = v.Elem;
            TextOpt o3 = OptionTools.GetTextOption(doc, elem);

            if (ErrorsOnly)
            {
                bool hasErrors = false;
                foreach (var o2 in o3.Conditions)
                {
                    var optRule = new Common.Models.OptRule(GarbeRenXML, o2.Rule);
                    var errorResult = optRule.ValidRule(GarbeRenXML);
                    if (errorResult is not null)
                    {
                        hasErrors = true;
                        break;  // eject if error found.
                    }
                }
                if (!hasErrors)
                    continue;
            }

            TextOpt? result = o3.FindDuplicate(TextOpts, doc, ps);
            if (result == null)
            {
                o3.Elems.Add(elem);
                TextOpts.Add(o3);
            }
            else
            {
                result.Elems.Add(elem);
            }
        }

        DeleteOptionLabels(doc, "TextOptionLabel", doc.ActiveView);

        AddTextOptionLabels(doc, TextOpts);
    }

    /// <summary>
    /// Labels transform options of the given elements using the same gather, validate, merge and
    /// replace sequence as the text options; with ErrorsOnly only options with a failing rule are
    /// labeled.
    /// </summary>
    public static void AddAllTransformOptionLabels(Document doc, List<Element> elems, bool ErrorsOnly = false)
    {
        Logger.LogDebug($"{nameof(OptionLabelTools)}.{nameof(AddAllTransformOptionLabels)}");

        string GarbeRenXML = GarbeRenDefaults.GetGarbeRenXML(doc);
        ProjectSettings ps = GarbeRen.Common.GarbeRenXml.GetProjectSettings(GarbeRenXML);

        var TransformOpts = new List<TransformOpt>();

        foreach (var v in OptionTools.GetTransformOptions(doc, elems, doc.ActiveView))
        {
            Element elem = v.Elem;
            TransformOpt o3 = OptionTools.GetTransformOption(doc, elem);

            if (ErrorsOnly)
            {
                bool hasErrors = false;
                foreach (var o2 in o3.Conditions)
                {
                    var optRule = new Common.Models.OptRule(GarbeRenXML, o2.Rule);
                    var errorResult = optRule.ValidRule(GarbeRenXML);
                    if (errorResult is not null)
                    {
                        hasErrors = true;
                        break;  // eject if error found.
                    }
                }
                if (!hasErrors)
                    continue;
            }

            TransformOpt? result = o3.FindDuplicate(TransformOpts, doc, ps);
            if (result == null)
            {
                o3.Elems.Add(elem);
                TransformOpts.Add(o3);
            }
            else
            {
                result.Elems.Add(elem);
            }
        }

        DeleteOptionLabels(doc, "TransformOptionLabel", doc.ActiveView);

        AddTransformOptionLabels(doc, TransformOpts);
    }

    /// <summary>
    /// Scope box options are not merged through FindDuplicate; GetScopeBoxOptions supplies them
    /// ready to label. With ErrorsOnly a new list receives only options with at least one failing
    /// condition; otherwise the original list is passed on unchanged.
    /// </summary>
    public static void AddAllScopeBoxOptionLabels(Document doc, List<Element> elems, bool ErrorsOnly = false)
    {
        Logger.LogDebug($"{nameof(OptionLabelTools)}.{nameof(AddAllScopeBoxOptionLabels)}");

        string GarbeRenXML = GarbeRenDefaults.GetGarbeRenXML(doc);

        List<ScopeBoxOpt>? ScopeBoxOpts = OptionTools.GetScopeBoxOptions(doc, elems, doc.ActiveView, null, false, false);
        var ScopeBoxOpts2 = new List<ScopeBoxOpt>();

        if (ErrorsOnly)
        {
            foreach (var so in ScopeBoxOpts)
            {
                bool hasErrors = false;
                foreach (var c in so.Conditions)
                {
                    var optRule = new Common.Models.OptRule(GarbeRenXML, c.Rule);
                    var errorResult = optRule.ValidRule(GarbeRenXML);
                    if (errorResult is not null)
                    {
                        hasErrors = true;
                        break;  // eject if error found.
                    }
                }
                if (hasErrors)
                    ScopeBoxOpts2.Add(so);
            }
        }
        else
        {
            ScopeBoxOpts2 = ScopeBoxOpts;
        }

        DeleteOptionLabels(doc, "ScopeBoxOptionLabel", doc.ActiveView);

        AddScopeBoxOptionLabels(doc, ScopeBoxOpts2);
    }

    /// <summary>
    /// Labels exterior opening auto-dimension settings of the given elements, merged through
    /// FindDuplicate; with ErrorsOnly only settings with at least one failing rule are labeled.
    /// </summary>
    public static void AddAllExtOpeningAutoDimLabels(Document doc, List<Element> elems, bool ErrorsOnly = false)
    {
        Logger.LogDebug($"{nameof(OptionLabelTools)}.{nameof(AddAllExtOpeningAutoDimLabels)}");

        string GarbeRenXML = GarbeRenDefaults.GetGarbeRenXML(doc);
        ProjectSettings ps = GarbeRen.Common.GarbeRenXml.GetProjectSettings(GarbeRenXML);

        var ExtOpeningAutoDims = new List<ExtOpeningAutoDim>();

        foreach (var v in AutoDimTools.GetExtOpeningAutoDims(doc, elems, doc.ActiveView))
        {
            Element elem = v.Elem;
            ExtOpeningAutoDim o3 = AutoDimTools.GetExtOpeningAutoDim(doc, elem);

            if (ErrorsOnly)
            {
                bool hasErrors = false;
                foreach (var o2 in o3.Conditions)
                {
                    var optRule = new Common.Models.OptRule(GarbeRenXML, o2.Rule);
                    var errorResult = optRule.ValidRule(GarbeRenXML);
                    if (errorResult is not null)
                    {
                        hasErrors = true;
                        break;  // eject if error found.
                    }
                }
                if (!hasErrors)
                    continue;
            }

            ExtOpeningAutoDim? result = o3.FindDuplicate(ExtOpeningAutoDims, doc, ps);
            if (result == null)
            {
                o3.Elems.Add(elem);
                ExtOpeningAutoDims.Add(o3);
            }
            else
            {
                result.Elems.Add(elem);
            }
        }

        DeleteOptionLabels(doc, "ExtOpeningAutoDimLabel", doc.ActiveView);

        AddExtOpeningAutoDimLabels(doc, ExtOpeningAutoDims);
    }

    public static void AddAllIntAutoDimWallOverrideLabels(Document doc, List<Element> elems, bool ErrorsOnly = false)
    {
        Logger.LogDebug($"{nameof(OptionLabelTools)}.{nameof(AddAllIntAutoDimWallOverrideLabels)}");

        // Deletion runs first and unconditionally, so with ErrorsOnly the view's wall override
        // labels are cleared and none are re-created; no rule check is done for this kind.
        DeleteOptionLabels(doc, "IntAutoDimWallOverrideLabel", doc.ActiveView);

        if (!ErrorsOnly)
        {
            string GarbeRenXML = GarbeRenDefaults.GetGarbeRenXML(doc);
            ProjectSettings ps = GarbeRen.Common.GarbeRenXml.GetProjectSettings(GarbeRenXML);

            var IntAutoDimWallOverrides = new List<IntAutoDimWallOverride>();

            foreach (var v in AutoDimTools.GetIntAutoDimWallOverrides(doc, elems, doc.ActiveView))
            {
                Element elem = v.Elem;
                IntAutoDimWallOverride o3 = AutoDimTools.GetIntAutoDimWallOverride(elem);

                IntAutoDimWallOverride? result = o3.FindDuplicate(IntAutoDimWallOverrides, doc, ps);
                if (result == null)
                {
                    o3.Elems.Add(elem);
                    IntAutoDimWallOverrides.Add(o3);
                }
                else
                {
                    result.Elems.Add(elem);
                }
            }


            AddIntAutoDimWallOverrideLabels(doc, IntAutoDimWallOverrides);
        }
    }

    /// <summary>
    /// Same delete-first rule as the wall overrides; when labels are drawn, the dimension lines go
    /// straight from GetIntAutoDimLines to AddIntAutoDimLineLabels without merging.
    /// </summary>
    public static void AddAllIntAutoDimLineLabels(Document doc, List<Element> elems, bool ErrorsOnly = false)
    {
        Logger.LogDebug($"{nameof(OptionLabelTools)}.{nameof(AddAllIntAutoDimLineLabels)}");

        DeleteOptionLabels(doc, "IntAutoDimLineLabels", doc.ActiveView);

        if (!ErrorsOnly)
            AddIntAutoDimLineLabels(doc, AutoDimTools.GetIntAutoDimLines(doc, elems, doc.ActiveView));
    }

    //Thes are the option labeling routines.

    public static void AddObjectOptionLabels(Document doc, List<ObjectOpt> ObjectOpts)
    {
        // The label text is "Keep If " followed by the rule, and options with an empty rule get no
        // label. Bounding-box failures from AddInPlaceOptionLabels are logged and the first is
        // shown to the user, while the remaining options still get labels. Only this method
        // catches that failure; the other label methods let it propagate.
        Logger.LogDebug($"{nameof(OptionLabelTools)}.{nameof(AddObjectOptionLabels)}");

        string GarbeRenXML = GarbeRenDefaults.GetGarbeRenXML(doc);
        ProjectSettings ps = GarbeRen.Common.GarbeRenXml.GetProjectSettings(GarbeRenXML);

        // The same schema that GetOptionLabelQuery tests for is attached to each new label, which
        // is how DeleteOptionLabels finds these labels later.
        var schem = SchemaProvider.ObjectOptionLabelSchema(null);


        // Without a stored label text type the document's default text note type is used.
        ElementId? OptLabelTextTypeId = SettingTools.GetElemIdProjectSetting(doc, SchemaProvider.OptionLabelTextTypeSchema());
        if (OptLabelTextTypeId is null)
            OptLabelTextTypeId = doc.GetDefaultElementTypeId(ElementTypeGroup.TextNoteType);

        // alerted limits the warning to one message box per call, however many options fail.
        bool alerted = false;

        foreach (var v in ObjectOpts)
        {
            if (string.IsNullOrEmpty(v.Rule))  // skip misconfigured options.
                continue;

            string text = "Keep If " + v.Rule;

            try
            {
                AddInPlaceOptionLabels(doc, ps, v, text, OptLabelTextTypeId, schem);
            }
            catch (System.InvalidOperationException ex)
            {
                {
                    var withBlock2 = (System.InvalidOperationException)ex;
                    // Matching Source separates the missing-bounding-box failures raised by
                    // AddInPlaceOptionLabels from other InvalidOperationExceptions, which are
                    // rethrown. The false argument makes CompareString a binary, case-sensitive
                    // comparison.
                    if (Operators.CompareString(withBlock2.Source, $"{nameof(OptionLabelTools)}.{nameof(AddInPlaceOptionLabels)}", false) == 0)
                    {
                        Logger.LogWarning((Exception)withBlock2);
                        if (!alerted)
                        {
                            MessageBox.Show(withBlock2.Message, "GarbeRen", MessageBoxButton.OK,
                                MessageBoxImage.Warning);
                            alerted = true;
                        }
                    }
                    else
                    {
                        throw;
                    }
                }
            }
        }
    }

    public static void AddLinkedFileOptionLabels(Document doc, List<LinkedFileOpt> LinkedFileOpts)
    {
        Logger.LogDebug($"{nameof(OptionLabelTools)}.{nameof(AddLinkedFileOptionLabels)}");

        string GarbeRenXML = GarbeRenDefaults.GetGarbeRenXML(doc);
        ProjectSettings ps = GarbeRen.Common.GarbeRenXml.GetProjectSettings(GarbeRenXML);

        var schem = SchemaProvider.LinkedFileOptionLabelSchema(null);

        ElementId? OptLabelTextTypeId = SettingTools.GetElemIdProjectSetting(doc, SchemaProvider.OptionLabelTextTypeSchema());
        if (OptLabelTextTypeId is null)
            OptLabelTextTypeId = doc.GetDefaultElementTypeId(ElementTypeGroup.TextNoteType);

        // Each condition with a rule adds "If <rule> Then" and, when it has a new file path, a
        // marker line " Load <path>"; conditions are separated by line breaks. Example: rule A
        // with x.rvt and rule B without a path give "If A Then", "<marker> Load x.rvt", "If B
        // Then". Options with no rule in any condition get no label.
        foreach (var v in LinkedFileOpts)
        {
            string text = "";
            foreach (var condition in v.Conditions)
            {
                if (string.IsNullOrEmpty(condition.Rule))  // skip misconfigured options.
                    continue;

                if (!string.IsNullOrEmpty(text))
                    text += "\r\n";
                text += "If " + condition.Rule + " Then";

                if (Operators.CompareString(condition.NewFilePath, "", false) != 0)
                {
                    text += "\r\n" + Conversions.ToString(Strings.Chr(149)) + " Load " + condition.NewFilePath;
                }
            }

            if (string.IsNullOrEmpty(text))   // skip misconfigured options.
                continue;
            AddInPlaceOptionLabels(doc, ps, v, text, OptLabelTextTypeId, schem);
        }
    }

    public static void AddTransformOptionLabels(Document doc, List<TransformOpt> TransformOpts)
    {
        Logger.LogDebug($"{nameof(OptionLabelTools)}.{nameof(AddTransformOptionLabels)}");

        string GarbeRenXML = GarbeRenDefaults.GetGarbeRenXML(doc);
        ProjectSettings ps = GarbeRen.Common.GarbeRenXml.GetProjectSettings(GarbeRenXML);

        var schem = SchemaProvider.TransformOptionLabelSchema(null);

        ElementId? OptLabelTextTypeId = SettingTools.GetElemIdProjectSetting(doc, SchemaProvider.OptionLabelTextTypeSchema());
        if (OptLabelTextTypeId is null)
            OptLabelTextTypeId = doc.GetDefaultElementTypeId(ElementTypeGroup.TextNoteType);

        // Per condition the label shows "If <rule> Then" plus one marker line for each action
        // present: Translate when any of X, Y or Z is non-zero, Rotate when Rotate is set and the
        // angle is non-zero, then Mirror and Copy. Example: X=2, Y=0, Z=0 with Rotate set at 90
        // gives lines for "Translate 2, 0, 0" and "Rotate 90" followed by a symbol character.
        foreach (var v in TransformOpts)
        {
            string text = "";
            foreach (var condition in v.Conditions)
            {
                if (string.IsNullOrEmpty(condition.Rule))   // skip misconfigured options.
                    continue;

                if (!string.IsNullOrEmpty(text))
                    text += "\r\n";

                text += "If " + condition.Rule + " Then";

                // The translate line is left out only when all three offsets are exactly 0.0.
                if (condition.X.UserInputTypeDouble != 0.0 || condition.Y.UserInputTypeDouble != 0.0 || condition.Z.UserInputTypeDouble != 0.0)
                {
                    text += "\r\n" + Conversions.ToString(Strings.Chr(149)) + " Translate " + Conversions.ToString(condition.X.UserInputTypeDouble) + ", " + Conversions.ToString(condition.Y.UserInputTypeDouble) + ", " + Conversions.ToString(condition.Z.UserInputTypeDouble);
                }

                if (condition.Rotate && !(condition.RotateAngle == 0.0))
                {
                    text += "\r\n" + Conversions.ToString(Strings.Chr(149)) + " Rotate " + Conversions.ToString(condition.RotateAngle) + Conversions.ToString(Strings.Chr(176));
                }

                if (condition.Mirror)
                {
                    text += "\r\n" + Conversions.ToString(Strings.Chr(149)) + " Mirror";
                }

                if (condition.Copy)
                {
                    text += "\r\n" + Conversions.ToString(Strings.Chr(149)) + " Copy";
                }

            }

            if (string.IsNullOrEmpty(text))   // skip misconfigured options
                continue;
            AddInPlaceOptionLabels(doc, ps, v, text, OptLabelTextTypeId, schem);
        }
    }

    public static void AddPropertyOptionLabels(Document doc, List<PropertyOpt> PropertyOpts)
    {
        Logger.LogDebug($"{nameof(OptionLabelTools)}.{nameof(AddPropertyOptionLabels)}");

        string GarbeRenXML = GarbeRenDefaults.GetGarbeRenXML(doc);
        ProjectSettings ps = GarbeRen.Common.GarbeRenXml.GetProjectSettings(GarbeRenXML);

        var schem = SchemaProvider.PropertyOptionLabelSchema(null);


        ElementId? OptLabelTextTypeId = SettingTools.GetElemIdProjectSetting(doc, SchemaProvider.OptionLabelTextTypeSchema());
        if (OptLabelTextTypeId is null)
            OptLabelTextTypeId = doc.GetDefaultElementTypeId(ElementTypeGroup.TextNoteType);

        foreach (var v in PropertyOpts)
        {
            string text = "";
            foreach (var condition in v.Conditions)
            {
                if (string.IsNullOrEmpty(condition.Rule))  // skip missconfigured options.
                    continue;

                if (!string.IsNullOrEmpty(text))
                    text += "\r\n";
                text += "If " + condition.Rule + " Then";

                if (condition.ParameterId is not null && condition.ParameterId != ElementId.InvalidElementId)
                {
                    Parameter? parm = v.Elem.get_Parameter((BuiltInParameter)condition.ParameterId.Value);

                    if (parm is not null)
                    {
                        text += "\r\n" + parm.Definition.Name + " = ";

                        if (parm.StorageType == StorageType.ElementId)
                            if (condition.ElementId is not null && condition.ElementId != ElementId.InvalidElementId)
                            {
                                var el = doc.GetElement(condition.ElementId);
                                if (el is ElementType ft)
                                    text += ft.FamilyName + ": " + ft.Name;
                                else
                                {
                                    text += el.Name;
                                }
                            }
                            else
                            {
                                text += " **MISSING TARGET FAMILY OR TYPE**";
                            }
                        else
                        {
                            // Parameters that don't store an ElementId show the condition's stored
                            // OptValue as the value text.
                            text += condition.OptValue;
                        }
                    }
                    else
                    {
                        text += " **MISSING TARGET PROPERTY**";
                    }
                }
                else
                {
                    text += " **MISSING TARGET PROPERTY**";
                }
            }

            if (string.IsNullOrEmpty(text))   // skip missconfigured options.
                continue;
            AddInPlaceOptionLabels(doc, ps, v, text, OptLabelTextTypeId, schem);
        }
    }

    public static void AddTextOptionLabels(Document doc, List<TextOpt> TextOpts)
    {
        Logger.LogDebug($"{nameof(OptionLabelTools)}.{nameof(AddTextOptionLabels)}");

        string GarbeRenXML = GarbeRenDefaults.GetGarbeRenXML(doc);
        ProjectSettings ps = GarbeRen.Common.GarbeRenXml.GetProjectSettings(GarbeRenXML);

        var schem = SchemaProvider.TextOptionLabelSchema(null);


        ElementId? OptLabelTextTypeId = SettingTools.GetElemIdProjectSetting(doc, SchemaProvider.OptionLabelTextTypeSchema());
        if (OptLabelTextTypeId is null)
            OptLabelTextTypeId = doc.GetDefaultElementTypeId(ElementTypeGroup.TextNoteType);

        // Conditions are joined by a separate OR line rather than a plain line break. Prefix and
        // Suffix lines appear only when non-empty, while the Text line appears whenever
        // ReplaceText is set, even for empty text. Example: two rules R1 and R2, each with only a
        // prefix "P", give "If R1 Then", "<marker> Prefix = P", "OR", "If R2 Then", "<marker>
        // Prefix = P".
        foreach (var v in TextOpts)
        {

            string text = "";
            foreach (var condition in v.Conditions)
            {
                if (string.IsNullOrEmpty(condition.Rule))   // skip misconfigured options
                    continue;

                if (!string.IsNullOrEmpty(text))
                    text += "\r\nOR\r\n";
                text += "If " + condition.Rule + " Then";

                if (!string.IsNullOrEmpty(condition.Prefix))
                {
                    text += "\r\n" + Conversions.ToString(Strings.Chr(149)) + " Prefix = " + condition.Prefix;
                }

                if (condition.ReplaceText)
                {
                    text += "\r\n" + Conversions.ToString(Strings.Chr(149)) + " Text = " + condition.Text;
                }

                if (!string.IsNullOrEmpty(condition.Suffix))
                {
                    text += "\r\n" + Conversions.ToString(Strings.Chr(149)) + " Suffix = " + condition.Suffix;
                }
            }

            if (string.IsNullOrEmpty(text))   // skip missconfigured options.
                continue;
            AddInPlaceOptionLabels(doc, ps, v, text, OptLabelTextTypeId, schem);
        }
    }

    /// <summary>
    /// Places one text note for an option group and draws leaders to its elements. The bounding
    /// boxes of all grouped elements in the active view are merged into one box; the note goes at
    /// its center shifted 3.0 in X and Y when the group is a single element smaller than
    /// CenterLabelMaxObjectExtents, and at its max corner shifted 3.0 in X and Y otherwise, at mid
    /// height. Example: boxes (0,0,0)-(2,2,1) and (10,4,0)-(12,6,1) merge to (0,0,0)-(12,6,1), so
    /// the origin is (15,9,0.5).
    /// </summary>
    public static void AddInPlaceOptionLabels(Document doc, ProjectSettings ps, ObjectOptBase opt, string txt,
        ElementId? OptLabelTextTypeId, SchemaDto schem)
    {
        Logger.LogDebug($"{nameof(OptionLabelTools)}.{nameof(AddInPlaceOptionLabels)}");

        string invalidMsg = "Unable to create option labels in the current view. The element may not be visible or the view configuration may be incompatible with this operation.";

        //If the option holds no grouped elements, use its own element for the bbox work.
        if (opt.Elems.Count < 1)
            opt.Elems.Add(opt.Elem);

        // The first element's box seeds the bounds; the loop below visits it again, which leaves
        // the bounds unchanged.
        Autodesk.Revit.DB.BoundingBoxXYZ box = opt.Elems[0].get_BoundingBox(doc.ActiveView);
        if (box == null)
        {
            var ex = new InvalidOperationException(invalidMsg);
            ex.Source = $"{nameof(OptionLabelTools)}.{nameof(AddInPlaceOptionLabels)}";
            throw ex;
        }

        double xMin = box.Min.X, yMin = box.Min.Y, zMin = box.Min.Z;
        double xMax = box.Max.X, yMax = box.Max.Y, zMax = box.Max.Z;

        foreach (var elem in opt.Elems)
        {
            Autodesk.Revit.DB.BoundingBoxXYZ bbox = elem.get_BoundingBox(doc.ActiveView);
            if (bbox == null)
            {
                var ex = new InvalidOperationException(invalidMsg);
                ex.Source = $"{nameof(OptionLabelTools)}.{nameof(AddInPlaceOptionLabels)}";
                throw ex;
            }
            if (bbox.Min.X < xMin)
                xMin = bbox.Min.X;
            if (bbox.Min.Y < yMin)
                yMin = bbox.Min.Y;
            if (bbox.Min.Z < zMin)
                zMin = bbox.Min.Z;

            if (bbox.Max.X > xMax)
                xMax = bbox.Max.X;
            if (bbox.Max.Y > yMax)
                yMax = bbox.Max.Y;
            if (bbox.Max.Z > zMax)
                zMax = bbox.Max.Z;
        }

        // box now spans every grouped element and is used only to place the label.
        box.Min = new XYZ(xMin, yMin, zMin);
        box.Max = new XYZ(xMax, yMax, zMax);

        XYZ labelOrigin;
        if ((opt.Elems.Count == 1) && (box.Min.DistanceTo(box.Max) < ps.CenterLabelMaxObjectExtents))
            labelOrigin = new XYZ((box.Min.X + box.Max.X) / 2.0 + 3.0, (box.Min.Y + box.Max.Y) / 2.0 + 3.0, (box.Min.Z + box.Max.Z) / 2.0);
        else
        {
            labelOrigin = new XYZ(box.Max.X + 3.0, box.Max.Y + 3.0, (box.Min.Z + box.Max.Z) / 2.0);
        }

        // The note goes into the active view with the given text type; if any later step throws,
        // the note already exists in the document.
        TextNote label = TextNote.Create(doc, doc.ActiveView.Id, labelOrigin, txt, OptLabelTextTypeId);
        var labelDao = ElementDaoFactory.Create(label);
        // Tagging with the schema entity lets DeleteOptionLabels find this note by its kind.
        labelDao.SetEntity(EntityDao.EntityDaoFactory.CreateFromSchema(schem));

        foreach (var elem in opt.Elems)
        {
            Autodesk.Revit.DB.BoundingBoxXYZ box2 = elem.get_BoundingBox(doc.ActiveView);

            if (box2 == null)
            {
                var ex = new InvalidOperationException(invalidMsg);
                ex.Source = $"{nameof(OptionLabelTools)}.{nameof(AddInPlaceOptionLabels)}";
                throw ex;
            }

            XYZ cen2;
            // Each leader ends at the element's box center when the element is smaller than
            // CenterLabelMaxObjectExtents, otherwise at its max X and Y corner at mid height,
            // matching the reference points GroupInPlaceOptionLabels uses.
            if (box2.Min.DistanceTo(box2.Max) < ps.CenterLabelMaxObjectExtents)
                cen2 = new XYZ((box2.Min.X + box2.Max.X) / 2.0, (box2.Min.Y + box2.Max.Y) / 2.0, (box2.Min.Z + box2.Max.Z) / 2.0);
            else
            {
                cen2 = new XYZ(box2.Max.X, box2.Max.Y, (box2.Min.Z + box2.Max.Z) / 2.0);
            }

            // Leaders are added for every schema except the one with this GUID; labels of that
            // schema are placed without leaders.
            if (schem.Guid.ToString() != "236d3ffb-16d3-43e2-becb-3cf1af009ddd")
            {
                Leader leader2 = label.AddLeader(TextNoteLeaderTypes.TNLT_STRAIGHT_R);
                leader2.End = cen2;
            }
        }
    }

    public static void AddScopeBoxOptionLabels(Document doc, List<ScopeBoxOpt> ScopeBoxOpts)
    {
        Logger.LogDebug($"{nameof(OptionLabelTools)}.{nameof(AddScopeBoxOptionLabels)}");

        // The same schema that GetOptionLabelQuery tests for is passed to every label created
        // here, so DeleteOptionLabels can remove them by kind.
        var SchemaDto = SchemaProvider.ScopeBoxOptionLabelSchema(null);

        ElementId? OptLabelTextTypeId = SettingTools.GetElemIdProjectSetting(doc, SchemaProvider.OptionLabelTextTypeSchema());
        if (OptLabelTextTypeId is null)
            OptLabelTextTypeId = doc.GetDefaultElementTypeId(ElementTypeGroup.TextNoteType);

        GraphicsStyle? gstyle = null;
        // The line style setting is optional; without it gstyle stays null and is passed on as
        // null.
        ElementId? gstyleId = SettingTools.GetElemIdProjectSetting(doc, SchemaProvider.OptionLabelLineStyleSchema());
        if (gstyleId is not null)
            gstyle = (GraphicsStyle)doc.GetElement(gstyleId);

        var v = doc.ActiveView;
        foreach (var sbo in ScopeBoxOpts)
        {
            var box = sbo.ScopeBox.get_BoundingBox(v);
            string invalidRules = "";

            // Each condition tries to draw its own arc and label; the rules of conditions that
            // fail are collected one per line into invalidRules.
            foreach (var c in sbo.Conditions)
            {
                if (!c.TryCreateArcAndLabel(doc, v, box, OptLabelTextTypeId, gstyle, SchemaDto))
                {
                    if (!string.IsNullOrEmpty(invalidRules))
                        invalidRules += "\r\n";
                    invalidRules += c.Rule;
                }
            }

            // The failure note hangs 0.5 below the scope box's min corner; it is left- and
            // top-aligned, so it grows downward and away from the box. If every condition
            // succeeded, invalidRules is empty and CreateOptionLabelTextNote creates nothing.
            var labelOrigin = new XYZ(box.Min.X, box.Min.Y - 0.5, box.Min.Z);

            CreateOptionLabelTextNote(doc, labelOrigin, invalidRules, OptLabelTextTypeId, HorizontalTextAlignment.Left, verticalAlignment: Autodesk.Revit.DB.TextAlignFlags.TEF_ALIGN_TOP, schema: SchemaDto);
        }
    }

    public static void CreateOptionLabelTextNote(Document doc, XYZ location, string text, ElementId textTypeId,
        HorizontalTextAlignment horizontalAlignment, TextAlignFlags verticalAlignment, double rotation = 0.0, SchemaDto? schema = null)
    {
        Logger.LogDebug($"{nameof(OptionLabelTools)}.{nameof(CreateOptionLabelTextNote)}");

        // Empty text creates no note at all, so callers can pass an empty string without checking
        // it.
        if (string.IsNullOrEmpty(text))
            return;

        var opts2 = new TextNoteOptions();
        opts2.HorizontalAlignment = horizontalAlignment;
        opts2.TypeId = textTypeId;

        // Rotation is set only when non-zero, so notes keep the options' default orientation
        // otherwise.
        if (rotation != 0.0)
            opts2.Rotation = rotation;

        TextNote textNote = TextNote.Create(doc, doc.ActiveView.Id, location, text, opts2);

        // Vertical alignment is written through the TEXT_ALIGN_VERT parameter as the integer value
        // of TextAlignFlags after the note exists.
        textNote.get_Parameter(BuiltInParameter.TEXT_ALIGN_VERT).Set((int)verticalAlignment);


        IElementDao elemDao = ElementDaoFactory.Create(textNote);
        // Without a schema the note carries no entity, and GetOptionLabelQuery will not find it
        // for deletion.
        if (schema is not null)
            elemDao.SetEntity(EntityDao.EntityDaoFactory.CreateFromSchema(schema));
    }

    public static void AddExtOpeningAutoDimLabels(Document doc, List<ExtOpeningAutoDim> ExtOpeningAutoDims)
    {
        Logger.LogDebug($"{nameof(OptionLabelTools)}.{nameof(AddExtOpeningAutoDimLabels)}");

        string GarbeRenXML = GarbeRenDefaults.GetGarbeRenXML(doc);
        ProjectSettings ps = GarbeRen.Common.GarbeRenXml.GetProjectSettings(GarbeRenXML);

        var schem = SchemaProvider.ExtOpeningAutoDimLabelSchema(null);


        ElementId? OptLabelTextTypeId = SettingTools.GetElemIdProjectSetting(doc, SchemaProvider.OptionLabelTextTypeSchema());
        if (OptLabelTextTypeId is null)
            OptLabelTextTypeId = doc.GetDefaultElementTypeId(ElementTypeGroup.TextNoteType);

        foreach (var v in ExtOpeningAutoDims)
        {
            string text = "";
            // Per condition the text reads "Dimension To <sides> @<faces> In <view name>", plus "
            // If <rule>" when a rule is set, with slashes only between the selected items.
            // Example: DimLeft and DimCenter, IsBack, view "Level 1" and rule R give "Dimension To
            // LEFT/CENTER @BACK In Level 1 If R". Conditions without a ViewId are skipped, and
            // unlike the other kinds a condition without a rule still produces text.
            foreach (var condition in v.Conditions)
            {
                if (condition.ViewId is null)  // skip misconfigured view for option.
                    continue;

                View targetView = (View)doc.GetElement(condition.ViewId);

                if (!string.IsNullOrEmpty(text))
                    text += "\r\n";

                text += "Dimension To ";
                if (condition.DimLeft) text += "LEFT";
                if (condition.DimRight)
                {
                    if (condition.DimLeft) text += "/";
                    text += "RIGHT";
                }
                if (condition.DimCenter)
                {
                    if (condition.DimLeft || condition.DimRight)
                        text += "/";
                    text += "CENTER";
                }
                text += " @";
                if (condition.IsFront) text += "FRONT";
                if (condition.IsBack)
                {
                    if (condition.IsFront) text += "/";
                    text += "BACK";
                }
                if (condition.IsLeft)
                {
                    if (condition.IsFront || condition.IsBack) text += "/";
                    text += "LEFT";
                }
                if (condition.IsRight)
                {
                    if (condition.IsFront || condition.IsBack || condition.IsLeft) text += "/";
                    text += "RIGHT";
                }
                text += " In " + targetView.Name;
                if (!string.IsNullOrEmpty(condition.Rule))
                    text += " If " + condition.Rule;
            }

            if (string.IsNullOrEmpty(text))   // skip misconfigured options.
                continue;
            AddInPlaceOptionLabels(doc, ps, v, text, OptLabelTextTypeId, schem);
        }
    }

    public static void AddIntAutoDimWallOverrideLabels(Document doc, List<IntAutoDimWallOverride> Opts)
    {
        Logger.LogDebug($"{nameof(OptionLabelTools)}.{nameof(AddIntAutoDimWallOverrideLabels)}");

        string GarbeRenXML = GarbeRenDefaults.GetGarbeRenXML(doc);
        ProjectSettings ps = GarbeRen.Common.GarbeRenXml.GetProjectSettings(GarbeRenXML);

        var schem = SchemaProvider.IntAutoDimWallOverrideLabelSchema(null);


        ElementId? OptLabelTextTypeId = SettingTools.GetElemIdProjectSetting(doc, SchemaProvider.OptionLabelTextTypeSchema());
        if (OptLabelTextTypeId is null)
            OptLabelTextTypeId = doc.GetDefaultElementTypeId(ElementTypeGroup.TextNoteType);

        foreach (var v in Opts)
        {

            // The label text is the option's Description; options with an empty description get no
            // label.
            string text = v.Description;
            if (string.IsNullOrEmpty(text))   // skip misconfigured option.
                continue;
            AddInPlaceOptionLabels(doc, ps, v, text, OptLabelTextTypeId, schem);
        }
    }

    public static void AddIntAutoDimLineLabels(Document doc, List<IntAutoDimLine> IntAutoDimLines)
    {
        Logger.LogDebug($"{nameof(OptionLabelTools)}.{nameof(AddIntAutoDimLineLabels)}");

        string GarbeRenXML = GarbeRenDefaults.GetGarbeRenXML(doc);
        ProjectSettings ps = GarbeRen.Common.GarbeRenXml.GetProjectSettings(GarbeRenXML);

        var schem = SchemaProvider.IntAutoDimLineLabelsSchema(null);

        ElementId? OptLabelTextTypeId = SettingTools.GetElemIdProjectSetting(doc, SchemaProvider.OptionLabelTextTypeSchema());
        if (OptLabelTextTypeId is null)
            OptLabelTextTypeId = doc.GetDefaultElementTypeId(ElementTypeGroup.TextNoteType);

        GraphicsStyle? CurrentLineStyle = null;
        ElementId? OptLabelLineStyleId = SettingTools.GetElemIdProjectSetting(doc, SchemaProvider.OptionLabelLineStyleSchema());
        if (OptLabelLineStyleId is not null)
            CurrentLineStyle = (GraphicsStyle)doc.GetElement(OptLabelLineStyleId);

        foreach (var v2 in IntAutoDimLines)
        {
            Element e3 = doc.GetElement(v2.DimensionLineId);
            var box3 = e3.get_BoundingBox(doc.ActiveView);

            Element? e4 = null;
            Autodesk.Revit.DB.BoundingBoxXYZ? box4 = null;
            if (v2.OffsetLineId is not null && v2.OffsetLineId != ElementId.InvalidElementId)
            {
                e4 = doc.GetElement(v2.OffsetLineId);
                box4 = e4.get_BoundingBox(doc.ActiveView);
            }

            double xMin = box3.Min.X, yMin = box3.Min.Y, zMin = box3.Min.Z;
            double xMax = box3.Max.X, yMax = box3.Max.Y, zMax = box3.Max.Z;

            if (box4 != null)
            {
                if (box4.Min.X < xMin)
                    xMin = box4.Min.X;
                if (box4.Min.Y < yMin)
                    yMin = box4.Min.Y;
                if (box4.Min.Z < zMin)
                    zMin = box4.Min.Z;


                if (box4.Max.X > xMax)
                    xMax = box4.Max.X;
                if (box4.Max.Y > yMax)
                    yMax = box4.Max.Y;
                if (box4.Max.Z > zMax)
                    zMax = box4.Max.Z;
            }


            // A new box is built from the merged bounds, so neither element's own box object is
            // changed.
            var box = new Autodesk.Revit.DB.BoundingBoxXYZ();
            box.Min = new XYZ(xMin, yMin, zMin);
            box.Max = new XYZ(xMax, yMax, zMax);


            string text = "Interior Auto Dimension";
            if (v2.OffsetLineId is not null && v2.OffsetLineId != ElementId.InvalidElementId)
                text += "\r\nw/Offset Line";
            else if (v2.ExteriorOrientation != ExtLabelOrient.NoLabel)
                text += "\r\n@Exterior " + v2.ExteriorOrientation.ToString();

            XYZ labelOrigin;
            // Without an offset line the note sits at the dimension line's box center shifted 3.0
            // in X and Y; with one it sits at the merged box's max corner shifted 3.0 in X and Y,
            // at mid height in both cases.
            if (box4 == null)
                labelOrigin = new XYZ((box.Min.X + box.Max.X) / 2.0 + 3.0, (box.Min.Y + box.Max.Y) / 2.0 + 3.0, (box.Min.Z + box.Max.Z) / 2.0);
            else
            {
                labelOrigin = new XYZ(box.Max.X + 3.0, box.Max.Y + 3.0, (box.Min.Z + box.Max.Z) / 2.0);
            }

            TextNote label = TextNote.Create(doc, doc.ActiveView.Id, labelOrigin, text, OptLabelTextTypeId);
            IElementDao labelDao = ElementDaoFactory.Create(label);
            labelDao.SetEntity(EntityDao.EntityDaoFactory.CreateFromSchema(schem));

            XYZ cen2 = new XYZ((box3.Min.X + box3.Max.X) / 2.0, (box3.Min.Y + box3.Max.Y) / 2.0, (box3.Min.Z + box3.Max.Z) / 2.0);

            Leader leader = label.AddLeader(TextNoteLeaderTypes.TNLT_STRAIGHT_R);
            leader.End = cen2;

            if (box4 != null)
            {
                cen2 = new XYZ((box4.Min.X + box4.Max.X) / 2.0, (box4.Min.Y + box4.Max.Y) / 2.0, (box4.Min.Z + box4.Max.Z) / 2.0);

                leader = label.AddLeader(TextNoteLeaderTypes.TNLT_STRAIGHT_R);
                leader.End = cen2;
            }
        }

    }

    /// <summary>
    /// Performs the same id-arithmetic lookup as GetLinkedElementIds2: the link whose id is one
    /// greater for Revit link elements, or the element ten ids higher in the same category when the
    /// element's name equals its category name. Returns null otherwise; elem must have a non-null
    /// Category.
    /// </summary>
    public static object? GetLinkedElementIds(Document doc, Element elem)
    {
        Logger.LogDebug($"{nameof(OptionLabelTools)}.{nameof(GetLinkedElementIds)}");

        ElementId? linkedId = null;

        if (elem.Category.BuiltInCategory == BuiltInCategory.OST_RvtLinks)
        {
            var elems = new FilteredElementCollector(doc);
            elems.OfCategory(BuiltInCategory.OST_RvtLinks);

            foreach (var el in elems)
            {
                if (el.Id.Value - 1L == elem.Id.Value)
                {
                    linkedId = el.Id;
                    break;
                }
            }
        }
        else if (elem.Category.Name.ToString() == elem.Name)
        {
            var elems = new FilteredElementCollector(doc);
            elems.OfCategoryId(elem.Category.Id);

            foreach (var el in elems)
            {
                if (el.Id.Value - 10L == elem.Id.Value)
                {
                    linkedId = el.Id;
                    break;
                }
            }
        }
        return linkedId;
    }
}
