/*
 * Finds, removes and recreates the text-note labels that describe option, auto-dimension and
 * linked-file settings for elements in the active Revit view. Each label kind is marked by a
 * stored entity of its own SchemaProvider schema on the note, so GetOptionLabelQuery can recognise
 * labels and DeleteOptionLabels can remove them; creation and deletion must therefore use the same
 * schema. The AddAll* methods collect options for the given elements, optionally filter them with
 * ErrorsOnly, merge most matches through FindDuplicate, delete the kind's old labels in the active
 * view and then call the matching Add* method. The Add* methods build label text from conditions
 * and place notes through AddInPlaceOptionLabels, CreateOptionLabelTextNote or TextNote.Create.
 * These calls change the document, so Revit requires an open transaction around them.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using System.Windows;
using Autodesk.Revit.DB;
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;
using GarbeRen.Revit.Models;
using GarbeRen.DataIsolation;
using GarbeRen.DataIsolation.DTOs;
using GarbeRen.DataIsolation.Interfaces;
using GarbeRen.Common.Models;

namespace GarbeRen.Revit;

public static class OptionLabelTools
{
    /// <summary>
    /// Removes every label kind in one pass. With a view, only labels owned by that view are
    /// collected; with null, the whole document is searched. Ids are gathered across all nine
    /// schema names first and deleted with a single doc.Delete call.
    /// </summary>
    public static void DeleteAllOptionLabels(Document doc, View v = null)
    {
        Logger.LogDebug($"{nameof(OptionLabelTools)}.{nameof(DeleteAllOptionLabels)}");
        ICollection<ElementId> DelElems = new List<ElementId>();
        var sNames = new[]
        {
            "ObjectOptionLabel", "PropertyOptionLabel", "TextOptionLabel", "TransformOptionLabel", "ScopeBoxOptionLabel",
            "ExtOpeningAutoDimLabel", "IntAutoDimWallOverrideLabel", "IntAutoDimLineLabels", "LinkedFileOptionLabel"
        };
        // Passing the shared list makes DeleteOptionLabels only collect ids instead of deleting.
        // The cast holds because DelElems was created as a List.
        foreach (var sName in sNames)
            DeleteOptionLabels(doc, sName, v, (List<ElementId>)DelElems);
        if (DelElems.Count > 0)
            doc.Delete(DelElems);
        else
            Logger.LogInfo("No option labels found to delete.");
    }

    /// <summary>
    /// Collects the same nine label kinds as DeleteAllOptionLabels and returns the collected ids,
    /// boxed as object. Deletion happens only when a view is given; with a null view the ids are
    /// just returned for the caller to use.
    /// </summary>
    public static object DeleteAllOptionLabelsForSolve(Document doc, View v = null)
    {
        Logger.LogDebug($"{nameof(OptionLabelTools)}.{nameof(DeleteAllOptionLabels)}");
        ICollection<ElementId> DelElems = new List<ElementId>();
        var sNames = new[]
        {
            "ObjectOptionLabel", "PropertyOptionLabel", "TextOptionLabel", "TransformOptionLabel", "ScopeBoxOptionLabel",
            "ExtOpeningAutoDimLabel", "IntAutoDimWallOverrideLabel", "IntAutoDimLineLabels", "LinkedFileOptionLabel"
        };
        foreach (var sName in sNames)
            DeleteOptionLabels(doc, sName, v, (List<ElementId>)DelElems);
        if (DelElems.Count > 0 && v is not null)
            doc.Delete(DelElems);
        return DelElems;
    }

    /// <summary>
    /// Finds labels of one kind by schema name. When DelElems is null the matches are deleted at
    /// once; when a list is passed, ids are only appended so the caller can delete several kinds
    /// with one call. An unknown or null name matches nothing, so an empty list is deleted or
    /// nothing is appended.
    /// </summary>
    public static void DeleteOptionLabels(Document doc, string nameSchema, View v = null,
        List<ElementId> DelElems = null)
    {
        Logger.LogDebug($"{nameof(OptionLabelTools)}.{nameof(DeleteOptionLabels)}");
        var collector = v is null ? new FilteredElementCollector(doc) : new FilteredElementCollector(doc, v.Id);
        // Labels are TextNote instances, so element types are excluded before the per-element
        // schema test.
        collector.WhereElementIsNotElementType();
        // The query is lazy; the collector is walked and each element wrapped only when AddRange
        // enumerates it.
        var q = GetOptionLabelQuery(nameSchema, collector);
        if (DelElems is null)
        {
            DelElems = new List<ElementId>();
            DelElems.AddRange(q.Select(elem => elem.Id));
            doc.Delete(DelElems);
        }
        else
        {
            DelElems.AddRange(q.Select(elem => elem.Id));
        }
    }

    /// <summary>
    /// Maps a label kind name to a filter that keeps elements carrying a valid entity of that
    /// kind's schema. Null is treated as an empty name, which falls through the switch to an empty
    /// sequence.
    /// </summary>
    private static IEnumerable<Element> GetOptionLabelQuery(string nameSchema, FilteredElementCollector collector)
    {
        Logger.LogDebug($"{nameof(OptionLabelTools)}.{nameof(GetOptionLabelQuery)}");
        switch (nameSchema ?? "")
        {
            case "ObjectOptionLabel":
                // Each element is wrapped once in a DAO so the schema lookup and entity read use
                // the same wrapper; the original element is then returned.
                return collector.Select(elem => new { elem, elemDao = ElementDaoFactory.Create(elem) })
                    .Where(a => a.elemDao.GetEntity(SchemaProvider.ObjectOptionLabelSchema(a.elemDao)).IsValid())
                    .Select(a => a.elem);
            case "PropertyOptionLabel":
                return collector.Select(elem => new { elem, elemDao = ElementDaoFactory.Create(elem) })
                    .Where(a => a.elemDao.GetEntity(SchemaProvider.PropertyOptionLabelSchema(a.elemDao)).IsValid())
                    .Select(a => a.elem);
            case "TextOptionLabel":
                return collector.Select(elem => new { elem, elemDao = ElementDaoFactory.Create(elem) })
                    .Where(a => a.elemDao.GetEntity(SchemaProvider.TextOptionLabelSchema(a.elemDao)).IsValid())
                    .Select(a => a.elem);
            case "TransformOptionLabel":
                return collector.Select(elem => new { elem, elemDao = ElementDaoFactory.Create(elem) })
                    .Where(a => a.elemDao.GetEntity(SchemaProvider.TransformOptionLabelSchema(a.elemDao)).IsValid())
                    .Select(a => a.elem);
            case "ScopeBoxOptionLabel":
                return collector.Select(elem => new { elem, elemDao = ElementDaoFactory.Create(elem) })
                    .Where(a => a.elemDao.GetEntity(SchemaProvider.ScopeBoxOptionLabelSchema(a.elemDao)).IsValid())
                    .Select(a => a.elem);
            case "ExtOpeningAutoDimLabel":
                return collector.Select(elem => new { elem, elemDao = ElementDaoFactory.Create(elem) })
                    .Where(a => a.elemDao.GetEntity(SchemaProvider.ExtOpeningAutoDimLabelSchema(a.elemDao)).IsValid())
                    .Select(a => a.elem);
            case "IntAutoDimWallOverrideLabel":
                return collector.Select(elem => new { elem, elemDao = ElementDaoFactory.Create(elem) })
                    .Where(a => a.elemDao.GetEntity(SchemaProvider.IntAutoDimWallOverrideLabelSchema(a.elemDao))
                        .IsValid())
                    .Select(a => a.elem);
            case "IntAutoDimLineLabels":
                return collector.Select(elem => new { elem, elemDao = ElementDaoFactory.Create(elem) })
                    .Where(a => a.elemDao.GetEntity(SchemaProvider.IntAutoDimLineLabelsSchema(a.elemDao)).IsValid())
                    .Select(a => a.elem);
            case "LinkedFileOptionLabel":
                return collector.Select(elem => new { elem, elemDao = ElementDaoFactory.Create(elem) })
                    .Where(a => a.elemDao.GetEntity(SchemaProvider.LinkedFileOptionLabelSchema(a.elemDao)).IsValid())
                    .Select(a => a.elem);
        }

        return Enumerable.Empty<Element>();
    }

    /// <summary>
    /// Looks for a partner element by a fixed id offset and returns its ElementId boxed as object,
    /// or null when none is found. For a Revit link element with id 500, another link element with
    /// id 501 is returned. For other categories the search runs only when the category name equals
    /// the element name, and then an element of that category with id 510 would match id 500.
    /// </summary>
    public static object GetLinkedElementIds2(Document doc, Element elem)
    {
        Logger.LogDebug($"{nameof(OptionLabelTools)}.{nameof(GetLinkedElementIds2)}");
        ElementId linkedElemId = null;
        if (elem.Category.BuiltInCategory == BuiltInCategory.OST_RvtLinks)
        {
            var collector = new FilteredElementCollector(doc);
            collector.OfCategory(BuiltInCategory.OST_RvtLinks);
            foreach (var e in collector)
                if (e.Id.Value - 1L == elem.Id.Value)
                {
                    linkedElemId = e.Id;
                    break;
                }
        }
        else
        {
            // The comparison is ordinal and case-sensitive; any difference in name returns null
            // without searching.
            if (Operators.CompareString(elem.Category.Name.ToString(), elem.Name, false) != 0)
                return linkedElemId;
            {
                var collector = new FilteredElementCollector(doc);
                collector.OfCategoryId(elem.Category.Id);
                foreach (var e in collector)
                    if (e.Id.Value - 10L == elem.Id.Value)
                    {
                        linkedElemId = e.Id;
                        break;
                    }
            }
        }

        return linkedElemId;
    }

    /// <summary>
    /// Decides whether two elements sit close enough to share one label. Each element gets an
    /// anchor point, and the result is true when the anchors lie closer than
    /// GroupLabelsMaxObjectDistance. Throws an InvalidOperationException tagged with this method's
    /// name when either element has no bounding box in the active view.
    /// </summary>
    public static bool GroupInPlaceOptionLabels(Document doc, ProjectSettings ps, Element e1, Element e2)
    {
        Logger.LogDebug($"{nameof(OptionLabelTools)}.{nameof(GroupInPlaceOptionLabels)}");
        var errorMsg = "Unable to create option labels in the current view. The element may not be visible or the view configuration may be incompatible with this operation.";
        var b1 = e1.get_BoundingBox(doc.ActiveView);
        var b2 = e2.get_BoundingBox(doc.ActiveView);
        if (b1 is null || b2 is null)
            throw new InvalidOperationException(errorMsg) { Source = $"{nameof(OptionLabelTools)}.{nameof(GroupInPlaceOptionLabels)}" };
        XYZ p11;
        XYZ p21;
        // In plan views Z is flattened to 0 so only plan distance counts. A small element uses its
        // box centre and a large one uses its max corner; with CenterLabelMaxObjectExtents 5, a
        // box from (0,0,0) to (2,2,0) has diagonal 2.83 and anchors at (1,1,0).
        if (doc.ActiveView is ViewPlan)
        {
            if (b1.Min.DistanceTo(b1.Max) < ps.CenterLabelMaxObjectExtents)
                p11 = new XYZ((b1.Min.X + b1.Max.X) / 2.0, (b1.Min.Y + b1.Max.Y) / 2.0, 0.0);
            else
                p11 = new XYZ(b1.Max.X, b1.Max.Y, 0.0);

            if (b2.Min.DistanceTo(b2.Max) < ps.CenterLabelMaxObjectExtents)
                p21 = new XYZ((b2.Min.X + b2.Max.X) / 2.0, (b2.Min.Y + b2.Max.Y) / 2.0, 0.0);
            else
                p21 = new XYZ(b2.Max.X, b2.Max.Y, 0.0);
        }
        else
        {
            // Outside plan views both anchors are always the full 3D box centres, whatever the
            // element size.
            p11 = new XYZ((b1.Min.X + b1.Max.X) / 2.0, (b1.Min.Y + b1.Max.Y) / 2.0, (b1.Min.Z + b1.Max.Z) / 2.0);
            p21 = new XYZ((b2.Min.X + b2.Max.X) / 2.0, (b2.Min.Y + b2.Max.Y) / 2.0, (b2.Min.Z + b2.Max.Z) / 2.0);
        }

        return p11.DistanceTo(p21) < ps.GroupLabelsMaxObjectDistance;
    }

    /// <summary>
    /// Rebuilds every label kind for the active view in a fixed order. Each callee reads the
    /// settings XML itself and clears its own kind before adding. Scope box labels are produced
    /// only in plan views.
    /// </summary>
    public static void AddAllOptionLabels(Document doc, List<Element> elems, bool ErrorsOnly = false)
    {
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
    /// Builds object option labels. Options are grouped so that one label covers all elements whose
    /// options FindDuplicate treats as equal under the project settings.
    /// </summary>
    public static void AddAllObjectOptionLabels(Document doc, List<Element> elems, bool ErrorsOnly = false)
    {
        Logger.LogDebug($"{nameof(OptionLabelTools)}.{nameof(AddAllObjectOptionLabels)}");
        var sXml = GarbeRenDefaults.GetGarbeRenXML(doc);
        var ps = GarbeRen.Common.GarbeRenXml.GetProjectSettings(sXml);
        var ocs = new List<ObjectOpt>();
        foreach (var o in OptionTools.GetObjectOptions(doc, elems, doc.ActiveView))
        {
            var elem = o.Elem;
            var oc = OptionTools.GetObjectOption(elem);
            // In ErrorsOnly mode an element is kept only when ValidRule returns a non-null result
            // for its rule; otherwise it gets no label.
            if (ErrorsOnly)
            {
                var opt = new GarbeRen.Common.Models.OptRule(sXml, oc.Rule);
                var rp = opt.ValidRule(sXml);
                if (rp is null)
                    continue;
            }

            // A new group owns its first element; later matches are only added to the existing
            // group's Elems, so each label can draw leaders to every grouped element.
            var dup = oc.FindDuplicate(ocs, doc, ps);
            if (dup is null)
            {
                oc.Elems.Add(elem);
                ocs.Add(oc);
            }
            else
            {
                dup.Elems.Add(elem);
            }
        }

        // Old labels are removed before new ones are created; reversing the order would delete the
        // labels just added.
        DeleteOptionLabels(doc, "ObjectOptionLabel", doc.ActiveView);
        AddObjectOptionLabels(doc, ocs);
    }

    /// <summary>
    /// Builds the linked-file label for the active view. Per-element options are read and grouped
    /// into lfos, then a view-level option is filled with one condition per Revit link followed by
    /// one per CAD link. Each condition is matched back to link data before the single label is
    /// placed.
    /// </summary>
    public static void AddAllLinkedFileOptionLabels(Document doc, List<Element> elems, bool ErrorsOnly = false)
    {
        Logger.LogDebug($"{nameof(OptionLabelTools)}.{nameof(AddAllLinkedFileOptionLabels)}");
        var sXml = GarbeRenDefaults.GetGarbeRenXML(doc);
        var ps = GarbeRen.Common.GarbeRenXml.GetProjectSettings(sXml);
        var lfos = new List<LinkedFileOpt>();
        var fpIds = new List<ElementId>();
        foreach (var o in OptionTools.GetLinkedFileOptions(doc, elems, doc.ActiveView))
        {
            var elem = o.Elem;
            var lfo = OptionTools.GetLinkedFileOption(doc, elem, false);
            var dup = lfo.FindDuplicate(lfos);
            if (dup is null)
            {
                lfo.Elems.Add(elem);
                lfos.Add(lfo);
            }
            else
            {
                dup.Elems.Add(elem);
            }
        }

        var rLfs = SettingTools.GetRevitLinkedFiles(doc);
        // The view itself acts as the labelled element, so the leader and bounding box come from
        // the active view.
        var lfo1 = OptionTools.GetLinkedFileOption(doc, doc.ActiveView, true);
        lfo1.Elems.Add(doc.ActiveView);
        lfo1.PrepareForEdit(doc);
        var rLfs2 = SettingTools.GetRevitLinkedFiles(doc);
        var cLfs = SettingTools.GetCADLinkedFiles(doc);
        foreach (var rLf in rLfs)
        {
            var leftExpr = new GarbeRen.Revit.Models.LinkedFileOptCond();
            leftExpr.NewFilePath = rLf.NewFilePath;
            leftExpr.Rule = rLf.Rules;
            lfo1.Conditions.Add(leftExpr);
        }

        // Drops the entry at index 0 after the Revit-link conditions are appended; the list must
        // not be empty here or RemoveAt throws.
        lfo1.Conditions.RemoveAt(0);
        foreach (var cLf in cLfs)
        {
            var leftExpr1 = new GarbeRen.Revit.Models.LinkedFileOptCond();
            leftExpr1.NewFilePath = cLf.NewFilePath;
            leftExpr1.Rule = cLf.Rules;
            lfo1.Conditions.Add(leftExpr1);
        }

        // iRfl walks lfo1.Conditions and rLfs2 in step; iCf walks cLfs and moves only on DWG
        // conditions.
        var dfLfs = new List<GarbeRen.Revit.Models.LinkedFile>();
        var iRfl = 0;
        var iCf = 0;
        // lfo2 holds the same object as lfo1, so removing from lfo2.Conditions also shrinks
        // lfo1.Conditions.
        var lfo2 = lfo1;
        // A snapshot is iterated so that removing conditions inside the loop does not break the
        // enumeration.
        foreach (var lfoc in lfo1.Conditions.ToList())
        {
            // In ErrorsOnly mode both branches end in continue: conditions whose rule gives a
            // non-null ValidRule result stay, the others are removed. The path-mapping steps below
            // therefore run only when ErrorsOnly is false.
            if (ErrorsOnly)
            {
                var bIsValid = false;
                var opt = new GarbeRen.Common.Models.OptRule(sXml, lfoc.Rule);
                var rp = opt.ValidRule(sXml);
                if (rp is not null)
                {
                    bIsValid = true;
                    continue;
                }
                else
                {
                    lfo2.Conditions.Remove(lfoc);
                    if (!bIsValid)
                        continue;
                }
            }

            // iRfl counts every condition that reaches this point and indexes both lfo1.Conditions
            // and rLfs2. iCf advances with each DWG condition.
            if (lfo1.Conditions[iRfl].NewFilePath.Contains(".rvt") ||
                lfo1.Conditions[iRfl].NewFilePath.Contains(".ifc.RVT"))
            {
                // Copies the link type, rule and both paths from the matching Revit link entry.
                // Contains is case-sensitive, so a path ending in ".RVT" matches only through the
                // second test.
                lfo1.RevitLinkModel3.RevitLinkType = rLfs2[iRfl].RevitLinkModel2.RevitLinkType;
                lfo1.Conditions[iRfl].Rule = rLfs2[iRfl].Rules;
                lfo1.Conditions[iRfl].CurrentFilePath = rLfs2[iRfl].OriginalFilePath;
                lfo1.Conditions[iRfl].NewFilePath = rLfs2[iRfl].NewFilePath;
            }

            var coll = new FilteredElementCollector(doc, doc.ActiveView.Id);
            // A CAD condition is filled in only when some visible element's category name appears
            // in the CAD link's original path. iCf still advances when nothing matches, keeping it
            // aligned with the next DWG condition.
            if (lfo1.Conditions[iRfl].NewFilePath.Contains(".dwg"))
            {
                var bFnd = false;
                foreach (var e in coll)
                {
                    bFnd = false;
                    if (e.Category is not null)
                        if (cLfs[iCf].OriginalFilePath.Contains(e.Category.Name))
                        {
                            bFnd = true;
                            break;
                        }
                }

                if (bFnd)
                {
                    lfo1.CADLinkModel3.CADLinkType = cLfs[iCf].CADLinkType;
                    lfo1.Conditions[iRfl].Rule = cLfs[iCf].Rules;
                    lfo1.Conditions[iRfl].CurrentFilePath = cLfs[iCf].OriginalFilePath;
                    lfo1.Conditions[iRfl].NewFilePath = cLfs[iCf].NewFilePath;
                }
                // checked makes an overflowing counter throw OverflowException rather than wrap.
                iCf = checked(iCf + 1);
            }

            iRfl = checked(iRfl + 1);
        }

        var l = new List<GarbeRen.Revit.Models.LinkedFileOpt>();
        // Both choices hold the same object, so the label reflects the conditions left after any
        // ErrorsOnly removal.
        if (ErrorsOnly)
            l.Add(lfo2);
        else l.Add(lfo1);
        DeleteOptionLabels(doc, "LinkedFileOptionLabel", doc.ActiveView);
        AddLinkedFileOptionLabels(doc, l);
    }

    /// <summary>
    /// Builds property option labels, grouped like object options. In ErrorsOnly mode an element is
    /// kept when any condition has a non-null ValidRule result, has no parameter id, names a
    /// parameter the element lacks, or names an ElementId parameter with no target id.
    /// </summary>
    public static void AddAllPropertyOptionLabels(Document doc, List<Element> elems, bool ErrorsOnly = false)
    {
        Logger.LogDebug($"{nameof(OptionLabelTools)}.{nameof(AddAllPropertyOptionLabels)}");
        var sXml = GarbeRenDefaults.GetGarbeRenXML(doc);
        var ps = GarbeRen.Common.GarbeRenXml.GetProjectSettings(sXml);
        var pcs = new List<PropertyOpt>();
        foreach (var o in OptionTools.GetPropertyOptions(doc, PropertyOptionCollectMode.All, elems,
                     doc.ActiveView))
        {
            var elem = o.Elem;
            var pc = OptionTools.GetPropertyOption(doc, elem, false);
            if (ErrorsOnly)
            {
                var bContinue = false;
                foreach (var cond in pc.Conditions)
                {
                    var opt = new GarbeRen.Common.Models.OptRule(sXml, cond.Rule);
                    var rp = opt.ValidRule(sXml);
                    if (rp is not null || cond.ParameterId is null)
                    {
                    }
                    else
                    {
                        // The stored parameter id is used as a BuiltInParameter value, so only
                        // built-in parameters can be resolved here.
                        var prm = pc.Elem.get_Parameter((BuiltInParameter)cond.ParameterId.Value);
                        if (prm is null)
                        {
                        }
                        else if (prm.StorageType == StorageType.ElementId)
                        {
                            if (cond.ElementId is null || cond.ElementId == ElementId.InvalidElementId)
                            {
                            }
                            else
                            {
                                // An ElementId parameter with a valid target counts as fine, so
                                // the next condition is checked.
                                continue;
                            }
                        }
                        else
                        {
                            // Non-ElementId parameters that exist and have a rule without a
                            // ValidRule result are fine; move on.
                            continue;
                        }
                    }

                    // Reached only through the empty branches above, meaning this condition flags
                    // the element for a label.
                    bContinue = true;
                    break;
                }

                if (!bContinue)
                    continue;
            }

            var dup = pc.FindDuplicate(pcs, doc, ps);
            if (dup is null)
            {
                pc.Elems.Add(elem);
                pcs.Add(pc);
            }
            else
            {
                dup.Elems.Add(elem);
            }
        }

        DeleteOptionLabels(doc, "PropertyOptionLabel", doc.ActiveView);
        AddPropertyOptionLabels(doc, pcs);
    }

    /// <summary>
    /// Builds text option labels, grouped by FindDuplicate. ErrorsOnly keeps an element when at
    /// least one condition's rule gives a non-null ValidRule result; with no conditions the element
    /// is skipped.
    /// </summary>
    public static void AddAllTextOptionLabels(Document doc, List<Element> elems, bool ErrorsOnly = false)
    {
        Logger.LogDebug($"{nameof(OptionLabelTools)}.{nameof(AddAllTextOptionLabels)}");
        var sXml = GarbeRenDefaults.GetGarbeRenXML(doc);
        var ps = GarbeRen.Common.GarbeRenXml.GetProjectSettings(sXml);
        var tcs = new List<TextOpt>();
        foreach (var o in OptionTools.GetTextOptions(doc, elems, doc.ActiveView))
        {
            var elem = o.Elem;
            var tc = OptionTools.GetTextOption(doc, elem);
            if (ErrorsOnly)
            {
                var bContinue = false;
                foreach (var cond in tc.Conditions)
                {
                    var opt = new GarbeRen.Common.Models.OptRule(sXml, cond.Rule);
                    var rp = opt.ValidRule(sXml);
                    if (rp is not null)
                    {
                        bContinue = true;
                        break;
                    }
                }

                if (!bContinue)
                    continue;
            }

            var dup = tc.FindDuplicate(tcs, doc, ps);
            if (dup is null)
            {
                tc.Elems.Add(elem);
                tcs.Add(tc);
            }
            else
            {
                dup.Elems.Add(elem);
            }
        }

        DeleteOptionLabels(doc, "TextOptionLabel", doc.ActiveView);
        AddTextOptionLabels(doc, tcs);
    }

    /// <summary>
    /// Builds transform option labels with the same filter-group-delete-add flow as text labels,
    /// using transform options instead.
    /// </summary>
    public static void AddAllTransformOptionLabels(Document doc, List<Element> elems, bool ErrorsOnly = false)
    {
        Logger.LogDebug($"{nameof(OptionLabelTools)}.{nameof(AddAllTransformOptionLabels)}");
        var sXml = GarbeRenDefaults.GetGarbeRenXML(doc);
        var ps = GarbeRen.Common.GarbeRenXml.GetProjectSettings(sXml);
        var tcs = new List<TransformOpt>();
        foreach (var o in OptionTools.GetTransformOptions(doc, elems, doc.ActiveView))
        {
            var elem = o.Elem;
            var tc = OptionTools.GetTransformOption(doc, elem);
            if (ErrorsOnly)
            {
                var bContinue = false;
                foreach (var cond in tc.Conditions)
                {
                    var opt = new GarbeRen.Common.Models.OptRule(sXml, cond.Rule);
                    var rp = opt.ValidRule(sXml);
                    if (rp is not null)
                    {
                        bContinue = true;
                        break;
                    }
                }

                if (!bContinue)
                    continue;
            }

            var dup = tc.FindDuplicate(tcs, doc, ps);
            if (dup is null)
            {
                tc.Elems.Add(elem);
                tcs.Add(tc);
            }
            else
            {
                dup.Elems.Add(elem);
            }
        }

        DeleteOptionLabels(doc, "TransformOptionLabel", doc.ActiveView);
        AddTransformOptionLabels(doc, tcs);
    }

    /// <summary>
    /// Builds scope box labels without grouping, since each scope box gets its own label.
    /// ErrorsOnly keeps a scope box when any condition has a non-null ValidRule result; otherwise
    /// the full list is used as returned.
    /// </summary>
    public static void AddAllScopeBoxOptionLabels(Document doc, List<Element> elems, bool ErrorsOnly = false)
    {
        Logger.LogDebug($"{nameof(OptionLabelTools)}.{nameof(AddAllScopeBoxOptionLabels)}");
        var sXml = GarbeRenDefaults.GetGarbeRenXML(doc);
        var sbs = OptionTools.GetScopeBoxOptions(doc, elems, doc.ActiveView);
        var sbsL = new List<ScopeBoxOpt>();
        if (ErrorsOnly)
        {
            foreach (var sb in sbs)
            {
                var bContinue = false;
                foreach (var cond in sb.Conditions)
                {
                    var opt = new GarbeRen.Common.Models.OptRule(sXml, cond.Rule);
                    var rp = opt.ValidRule(sXml);
                    if (rp is not null)
                    {
                        bContinue = true;
                        break;
                    }
                }

                if (bContinue)
                    sbsL.Add(sb);
            }
        }
        else
        {
            sbsL = sbs;
        }

        DeleteOptionLabels(doc, "ScopeBoxOptionLabel", doc.ActiveView);
        AddScopeBoxOptionLabels(doc, sbsL);
    }

    /// <summary>
    /// Builds exterior opening auto-dimension labels with the same ErrorsOnly filter and
    /// FindDuplicate grouping as text labels.
    /// </summary>
    public static void AddAllExtOpeningAutoDimLabels(Document doc, List<Element> elems, bool ErrorsOnly = false)
    {
        Logger.LogDebug($"{nameof(OptionLabelTools)}.{nameof(AddAllExtOpeningAutoDimLabels)}");
        var sXml = GarbeRenDefaults.GetGarbeRenXML(doc);
        var ps = GarbeRen.Common.GarbeRenXml.GetProjectSettings(sXml);
        var ads = new List<ExtOpeningAutoDim>();
        foreach (var o in AutoDimTools.GetExtOpeningAutoDims(doc, elems, doc.ActiveView))
        {
            var elem = o.Elem;
            var ad = AutoDimTools.GetExtOpeningAutoDim(doc, elem);
            if (ErrorsOnly)
            {
                var bContinue = false;
                foreach (var cond in ad.Conditions)
                {
                    var opt = new GarbeRen.Common.Models.OptRule(sXml, cond.Rule);
                    var rp = opt.ValidRule(sXml);
                    if (rp is not null)
                    {
                        bContinue = true;
                        break;
                    }
                }

                if (!bContinue)
                    continue;
            }

            var dup = ad.FindDuplicate(ads, doc, ps);
            if (dup is null)
            {
                ad.Elems.Add(elem);
                ads.Add(ad);
            }
            else
            {
                dup.Elems.Add(elem);
            }
        }

        DeleteOptionLabels(doc, "ExtOpeningAutoDimLabel", doc.ActiveView);
        AddExtOpeningAutoDimLabels(doc, ads);
    }

    /// <summary>
    /// Clears wall override labels first. In ErrorsOnly mode nothing is re-added, so the call only
    /// removes this kind from the active view.
    /// </summary>
    public static void AddAllIntAutoDimWallOverrideLabels(Document doc, List<Element> elems, bool ErrorsOnly = false)
    {
        Logger.LogDebug($"{nameof(OptionLabelTools)}.{nameof(AddAllIntAutoDimWallOverrideLabels)}");
        DeleteOptionLabels(doc, "IntAutoDimWallOverrideLabel", doc.ActiveView);
        if (!ErrorsOnly)
        {
            var sXml = GarbeRenDefaults.GetGarbeRenXML(doc);
            var ps = GarbeRen.Common.GarbeRenXml.GetProjectSettings(sXml);
            var fos = new List<IntAutoDimWallOverride>();
            foreach (var o in AutoDimTools.GetIntAutoDimWallOverrides(doc, elems, doc.ActiveView))
            {
                var elem = o.Elem;
                var fo = AutoDimTools.GetIntAutoDimWallOverride(elem);
                var dup = fo.FindDuplicate(fos, doc, ps);
                if (dup is null)
                {
                    fo.Elems.Add(elem);
                    fos.Add(fo);
                }
                else
                {
                    dup.Elems.Add(elem);
                }
            }

            AddIntAutoDimWallOverrideLabels(doc, fos);
        }
    }

    /// <summary>
    /// Clears interior dimension line labels; new ones are added only when ErrorsOnly is false, so
    /// ErrorsOnly leaves none of this kind.
    /// </summary>
    public static void AddAllIntAutoDimLineLabels(Document doc, List<Element> elems, bool ErrorsOnly = false)
    {
        Logger.LogDebug($"{nameof(OptionLabelTools)}.{nameof(AddAllIntAutoDimLineLabels)}");
        DeleteOptionLabels(doc, "IntAutoDimLineLabels", doc.ActiveView);
        if (!ErrorsOnly)
            AddIntAutoDimLineLabels(doc, AutoDimTools.GetIntAutoDimLines(doc, elems, doc.ActiveView));
    }

    /// <summary>
    /// Places one "Keep If &lt;rule&gt;" label per object option group, skipping groups with an
    /// empty rule. The configured label text type is used, falling back to the document's default
    /// text note type.
    /// </summary>
    public static void AddObjectOptionLabels(Document doc, List<ObjectOpt> ObjectOpts)
    {
        Logger.LogDebug($"{nameof(OptionLabelTools)}.{nameof(AddObjectOptionLabels)}");
        var sXml = GarbeRenDefaults.GetGarbeRenXML(doc);
        var ps = GarbeRen.Common.GarbeRenXml.GetProjectSettings(sXml);
        var schem = SchemaProvider.ObjectOptionLabelSchema();
        var v = new XYZ(Math.Cos(0.0), Math.Sin(0.0), 0.0);
        var normalized = v.Normalize();
        var OptLabelTextTypeId = SettingTools.GetElemIdProjectSetting(doc, SchemaProvider.OptionLabelTextTypeSchema());
        if (OptLabelTextTypeId is null)
            OptLabelTextTypeId = doc.GetDefaultElementTypeId(ElementTypeGroup.TextNoteType);
        var MsgBoxDisplayed = false;
        foreach (var opt in ObjectOpts)
        {
            if (string.IsNullOrEmpty(opt.Rule))
                continue;
            var txt = "Keep If " + opt.Rule;
            try
            {
                AddInPlaceOptionLabels(doc, ps, opt, txt, OptLabelTextTypeId, schem);
            }
            catch (InvalidOperationException ex)
            {
                ProjectData.SetProjectError(ex);
                var exc = ex;
                if (Operators.CompareString(exc.Source,
                        $"{nameof(OptionLabelTools)}.{nameof(AddInPlaceOptionLabels)}", false) == 0)
                {
                    Logger.LogWarning(exc);

                    if (!MsgBoxDisplayed)
                    {
                        MessageBox.Show(exc.Message, "GarbeRen", MessageBoxButton.OK, MessageBoxImage.Exclamation);
                        MsgBoxDisplayed = true;
                    }

                    ProjectData.ClearProjectError();
                    continue;
                }

                throw;
            }
        }
    }

    /// <summary>
    /// Builds one label per linked-file option. Each condition with a rule adds "If &lt;rule&gt;
    /// Then", followed by a marker line "Load &lt;path&gt;" when a new path is set. For example,
    /// rule "Phase 2" with path "A.rvt" gives "If Phase 2 Then" and then "&lt;marker&gt; Load
    /// A.rvt".
    /// </summary>
    public static void AddLinkedFileOptionLabels(Document doc, List<GarbeRen.Revit.Models.LinkedFileOpt> LinkedFileOpts)
    {
        Logger.LogDebug($"{nameof(OptionLabelTools)}.{nameof(AddLinkedFileOptionLabels)}");
        var sXml = GarbeRenDefaults.GetGarbeRenXML(doc);
        var ps = GarbeRen.Common.GarbeRenXml.GetProjectSettings(sXml);
        var schem = SchemaProvider.LinkedFileOptionLabelSchema();
        var v = new XYZ(Math.Cos(0.0), Math.Sin(0.0), 0.0);
        var normalized = v.Normalize();
        var OptLabelTextTypeId = SettingTools.GetElemIdProjectSetting(doc, SchemaProvider.OptionLabelTextTypeSchema());
        if (OptLabelTextTypeId is null)
            OptLabelTextTypeId = doc.GetDefaultElementTypeId(ElementTypeGroup.TextNoteType);
        foreach (var opt in LinkedFileOpts)
        {
            string text = "";
            foreach (var optc in opt.Conditions)
            {
                checked
                {
                    var bContinue = false;
                    var bFnd = false;
                    if (string.IsNullOrEmpty(optc.Rule))
                        continue;
                    if (!string.IsNullOrEmpty(text))
                        text += "\r\n";
                    text = text + "If " + optc.Rule + " Then";
                    if (Operators.CompareString(optc.NewFilePath, "", false) != 0)
                    {
                        text = text + "\r\n" + Conversions.ToString(Strings.Chr(149)) + " Load " + optc.NewFilePath;
                        bFnd = true;
                    }
                }
            }

            // An option whose conditions all lack rules gets no label. AddInPlaceOptionLabels is
            // not wrapped in a catch here, so its exceptions reach the caller.
            if (string.IsNullOrEmpty(text))
                continue;
            AddInPlaceOptionLabels(doc, ps, opt, text, OptLabelTextTypeId, schem);
        }
    }

    /// <summary>
    /// Builds one label per transform option with a block per ruled condition: translate offsets
    /// when any axis is non-zero, then rotate, mirror and copy lines. With X=1, Y=0, Z=0, rotation
    /// on at 90, the block is "If &lt;rule&gt; Then", "&lt;marker&gt; Translate 1, 0, 0",
    /// "&lt;marker&gt; Rotate 90&lt;degree sign&gt;".
    /// </summary>
    public static void AddTransformOptionLabels(Document doc, List<TransformOpt> TransformOpts)
    {
        Logger.LogDebug($"{nameof(OptionLabelTools)}.{nameof(AddTransformOptionLabels)}");
        var sXml = GarbeRenDefaults.GetGarbeRenXML(doc);
        var ps = GarbeRen.Common.GarbeRenXml.GetProjectSettings(sXml);
        var schem = SchemaProvider.TransformOptionLabelSchema();
        var v = new XYZ(Math.Cos(0.0), Math.Sin(0.0), 0.0);
        var normalized = v.Normalize();
        var OptLabelTextTypeId = SettingTools.GetElemIdProjectSetting(doc, SchemaProvider.OptionLabelTextTypeSchema());
        if (OptLabelTextTypeId is null)
            OptLabelTextTypeId = doc.GetDefaultElementTypeId(ElementTypeGroup.TextNoteType);
        foreach (var opt in TransformOpts)
        {
            var text = "";
            foreach (var optc in opt.Conditions)
            {
                var bContinue = false;
                var bFnd = false;
                var bRotFnd = false;
                if (string.IsNullOrEmpty(optc.Rule))
                    continue;
                if (!string.IsNullOrEmpty(text))
                    text += "\r\n";
                text = text + "If " + optc.Rule + " Then";
                if (optc.X.UserInputTypeDouble != 0d || optc.Y.UserInputTypeDouble != 0d ||
                    optc.Z.UserInputTypeDouble != 0d)
                {
                    text = text + "\r\n" + Conversions.ToString(Strings.Chr(149)) + " Translate " +
                           Conversions.ToString(optc.X.UserInputTypeDouble) + ", " +
                           Conversions.ToString(optc.Y.UserInputTypeDouble) + ", " +
                           Conversions.ToString(optc.Z.UserInputTypeDouble);
                    bFnd = true;
                }

                // A rotation line needs both the Rotate flag and a non-zero angle; an enabled
                // zero-degree rotation prints nothing.
                if (optc.Rotate && optc.RotateAngle != 0d)
                {
                    text = text + "\r\n" + Conversions.ToString(Strings.Chr(149)) + " Rotate " +
                           Conversions.ToString(optc.RotateAngle) + Conversions.ToString(Strings.Chr(176));
                    bRotFnd = true;
                }

                if (optc.Mirror)
                    text = text + "\r\n" + Conversions.ToString(Strings.Chr(149)) + " Mirror";
                if (optc.Copy)
                    text = text + "\r\n" + Conversions.ToString(Strings.Chr(149)) + " Copy";
            }

            if (string.IsNullOrEmpty(text))
                continue;
            AddInPlaceOptionLabels(doc, ps, opt, text, OptLabelTextTypeId, schem);
        }
    }

    public static void AddPropertyOptionLabels(Document doc, List<PropertyOpt> PropertyOpts)
    {
        Logger.LogDebug($"{nameof(OptionLabelTools)}.{nameof(AddPropertyOptionLabels)}");
        var sXml = GarbeRenDefaults.GetGarbeRenXML(doc);
        var ps = GarbeRen.Common.GarbeRenXml.GetProjectSettings(sXml);
        var schem = SchemaProvider.PropertyOptionLabelSchema();
        var v = new XYZ(Math.Cos(0.0), Math.Sin(0.0), 0.0);
        var normalized = v.Normalize();
        var OptLabelTextTypeId = SettingTools.GetElemIdProjectSetting(doc, SchemaProvider.OptionLabelTextTypeSchema());
        if (OptLabelTextTypeId is null)
            OptLabelTextTypeId = doc.GetDefaultElementTypeId(ElementTypeGroup.TextNoteType);
        foreach (var opt in PropertyOpts)
        {
            var text = "";
            foreach (var optc in opt.Conditions)
            {
                checked
                {
                    if (string.IsNullOrEmpty(optc.Rule))
                        continue;
                    if (!string.IsNullOrEmpty(text))
                        text += "\r\n";
                    text = text + "If " + optc.Rule + " Then";
                    if (optc.ParameterId is not null && optc.ParameterId != ElementId.InvalidElementId)
                    {
                        // The parameter is looked up on opt.Elem, the option's own element, not on
                        // each grouped element.
                        var prm = opt.Elem.get_Parameter((BuiltInParameter)optc.ParameterId.Value);
                        if (prm is not null)
                        {
                            text = text + "\r\n" + prm.Definition.Name + " = ";
                            if (prm.StorageType == StorageType.ElementId)
                            {
                                if (optc.ElementId is not null && optc.ElementId != ElementId.InvalidElementId)
                                {
                                    var elem = doc.GetElement(optc.ElementId);
                                    if (elem is ElementType type)
                                        text = text + type.FamilyName + ": " + type.Name;
                                    else
                                        text += elem.Name;
                                }
                                else
                                {
                                    text += " **MISSING TARGET FAMILY OR TYPE**";
                                }
                            }
                            else
                            {
                                text += optc.OptValue;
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
            }

            if (string.IsNullOrEmpty(text))
                continue;
            AddInPlaceOptionLabels(doc, ps, opt, text, OptLabelTextTypeId, schem);
        }
    }

    /// <summary>
    /// Builds text option labels in which condition blocks are joined by an "OR" line rather than a
    /// plain line break. Each block lists the prefix, replacement text and suffix that the
    /// condition sets; replacement text is shown whenever ReplaceText is on, even when empty.
    /// </summary>
    public static void AddTextOptionLabels(Document doc, List<TextOpt> TextOpts)
    {
        Logger.LogDebug($"{nameof(OptionLabelTools)}.{nameof(AddTextOptionLabels)}");
        var sXml = GarbeRenDefaults.GetGarbeRenXML(doc);
        var ps = GarbeRen.Common.GarbeRenXml.GetProjectSettings(sXml);
        var schem = SchemaProvider.TextOptionLabelSchema();
        var v = new XYZ(Math.Cos(0.0), Math.Sin(0.0), 0.0);
        var normalized = v.Normalize();
        var OptLabelTextTypeId = SettingTools.GetElemIdProjectSetting(doc, SchemaProvider.OptionLabelTextTypeSchema());
        if (OptLabelTextTypeId is null)
            OptLabelTextTypeId = doc.GetDefaultElementTypeId(ElementTypeGroup.TextNoteType);
        foreach (var opt in TextOpts)
        {
            var text = "";
            foreach (var optc in opt.Conditions)
            {
                if (string.IsNullOrEmpty(optc.Rule))
                    continue;
                if (!string.IsNullOrEmpty(text))
                    text += "\r\nOR\r\n";
                text = text + "If " + optc.Rule + " Then";
                if (!string.IsNullOrEmpty(optc.Prefix))
                    text = text + "\r\n" + Conversions.ToString(Strings.Chr(149)) + " Prefix = " + optc.Prefix;
                if (optc.ReplaceText)
                    text = text + "\r\n" + Conversions.ToString(Strings.Chr(149)) + " Text = " + optc.Text;
                if (!string.IsNullOrEmpty(optc.Suffix))
                    text = text + "\r\n" + Conversions.ToString(Strings.Chr(149)) + " Suffix = " + optc.Suffix;
            }

            if (string.IsNullOrEmpty(text))
                continue;
            AddInPlaceOptionLabels(doc, ps, opt, text, OptLabelTextTypeId, schem);
        }
    }

    /// <summary>
    /// Creates one text note covering all of an option's elements and draws a leader to each. It
    /// throws an InvalidOperationException tagged with this method's name when any element has no
    /// bounding box in the active view; AddObjectOptionLabels relies on that tag to skip the
    /// failing group.
    /// </summary>
    public static void AddInPlaceOptionLabels(Document doc, ProjectSettings ps, ObjectOptBase opt, string txt,
        ElementId OptLabelTextTypeId, SchemaDto schem)
    {
        Logger.LogDebug($"{nameof(OptionLabelTools)}.{nameof(AddInPlaceOptionLabels)}");
        var errorMsg = "Unable to create option labels in the current view. The element may not be visible or the view configuration may be incompatible with this operation.";
        // Guarantees at least one element so the first bounding box below exists.
        if (opt.Elems.Count < 1)
            opt.Elems.Add(opt.Elem);
        var bb = opt.Elems[0].get_BoundingBox(doc.ActiveView);
        if (bb is null)
            throw new InvalidOperationException(errorMsg) { Source = $"{nameof(OptionLabelTools)}.{nameof(AddInPlaceOptionLabels)}" };
        var xMin = bb.Min.X;
        var yMin = bb.Min.Y;
        var zMin = bb.Min.Z;
        var xMax = bb.Max.X;
        var yMax = bb.Max.Y;
        var zMax = bb.Max.Z;
        // Widens the first box to the union of all element boxes. The first element is visited
        // again, which leaves the union unchanged.
        foreach (Element elem in opt.Elems)
        {
            var minXyz = elem.get_BoundingBox(doc.ActiveView);
            if (minXyz is null)
                throw new InvalidOperationException(errorMsg) { Source = $"{nameof(OptionLabelTools)}.{nameof(AddInPlaceOptionLabels)}" };
            if (minXyz.Min.X < xMin)
                xMin = minXyz.Min.X;
            if (minXyz.Min.Y < yMin)
                yMin = minXyz.Min.Y;
            if (minXyz.Min.Z < zMin)
                zMin = minXyz.Min.Z;
            if (minXyz.Max.X > xMax)
                xMax = minXyz.Max.X;
            if (minXyz.Max.Y > yMax)
                yMax = minXyz.Max.Y;
            if (minXyz.Max.Z > zMax)
                zMax = minXyz.Max.Z;
        }

        bb.Min = new XYZ(xMin, yMin, zMin);
        bb.Max = new XYZ(xMax, yMax, zMax);
        XYZ p;
        // A single small element gets the note beside its centre; anything else is placed beyond
        // the top-right corner. With one box from (0,0,0) to (2,2,4), diagonal 4.9, and a
        // threshold of 10, the note goes to (4,4,2), offset 3 internal units on X and Y.
        if (opt.Elems.Count == 1 && bb.Min.DistanceTo(bb.Max) < ps.CenterLabelMaxObjectExtents)
            p = new XYZ((bb.Min.X + bb.Max.X) / 2.0 + 3.0, (bb.Min.Y + bb.Max.Y) / 2.0 + 3.0,
                (bb.Min.Z + bb.Max.Z) / 2.0);
        else
            p = new XYZ(bb.Max.X + 3.0, bb.Max.Y + 3.0, (bb.Min.Z + bb.Max.Z) / 2.0);
        var txtNote = TextNote.Create(doc, doc.ActiveView.Id, p, txt, OptLabelTextTypeId);
        var elemDao2 = ElementDaoFactory.Create(txtNote);
        // The schema entity is what later lets GetOptionLabelQuery find and delete this note.
        elemDao2.SetEntity(EntityDao.EntityDaoFactory.CreateFromSchema(schem));
        foreach (Element elem in opt.Elems)
        {
            var minXyz = elem.get_BoundingBox(doc.ActiveView);
            XYZ p2;
            if (minXyz is null)
                throw new InvalidOperationException(errorMsg) { Source = $"{nameof(OptionLabelTools)}.{nameof(AddInPlaceOptionLabels)}" };
            // Each leader ends at the element's centre when the element is small, or at its max
            // X/Y corner at mid height when it is large.
            if (minXyz.Min.DistanceTo(minXyz.Max) < ps.CenterLabelMaxObjectExtents)
                p2 = new XYZ((minXyz.Min.X + minXyz.Max.X) / 2.0, (minXyz.Min.Y + minXyz.Max.Y) / 2.0,
                    (minXyz.Min.Z + minXyz.Max.Z) / 2.0);
            else
                p2 = new XYZ(minXyz.Max.X, minXyz.Max.Y, (minXyz.Min.Z + minXyz.Max.Z) / 2.0);

            // Leaders are added only when the schema's Guid string differs from the fixed value;
            // labels of that one schema carry no leaders.
            if (Operators.CompareString(schem.Guid.ToString(), "236d3ffb-16d3-43e2-becb-3cf1af009ddd", false) != 0)
            {
                var leaderRight = txtNote.AddLeader(TextNoteLeaderTypes.TNLT_STRAIGHT_L);
                leaderRight.End = p2;
            }
        }
    }

    /// <summary>
    /// Places scope box labels. For each condition TryCreateArcAndLabel draws its own arc and
    /// label; rules of conditions where that fails are gathered into one fallback note just below
    /// the scope box. A configured line style is passed along, or null when none is set.
    /// </summary>
    public static void AddScopeBoxOptionLabels(Document doc, List<ScopeBoxOpt> ScopeBoxOpts)
    {
        Logger.LogDebug($"{nameof(OptionLabelTools)}.{nameof(AddScopeBoxOptionLabels)}");
        var schem = SchemaProvider.ScopeBoxOptionLabelSchema();
        var OptLabelTextTypeId = SettingTools.GetElemIdProjectSetting(doc, SchemaProvider.OptionLabelTextTypeSchema());
        if (OptLabelTextTypeId is null)
            OptLabelTextTypeId = doc.GetDefaultElementTypeId(ElementTypeGroup.TextNoteType);
        GraphicsStyle OptLabelLineStyle = null;
        var lineStyleId = SettingTools.GetElemIdProjectSetting(doc, SchemaProvider.OptionLabelLineStyleSchema());
        if (lineStyleId is not null)
            OptLabelLineStyle = (GraphicsStyle)doc.GetElement(lineStyleId);
        var view = doc.ActiveView;
        foreach (var opt in ScopeBoxOpts)
        {
            var bb = opt.ScopeBox.get_BoundingBox(view);
            var txt = "";
            foreach (var optc in opt.Conditions)
            {
                var bSuccess = optc.TryCreateArcAndLabel(doc, view, bb, OptLabelTextTypeId, OptLabelLineStyle, schem);
                if (bSuccess)
                    continue;
                if (!string.IsNullOrEmpty(txt))
                    txt += "\r\n";
                txt += optc.Rule;
            }

            // The fallback note sits 0.5 units below the box's minimum corner, left- and
            // top-aligned. When every condition succeeded the text is empty and no note is
            // created.
            var p = new XYZ(bb.Min.X, bb.Min.Y - 0.5, bb.Min.Z);
            CreateOptionLabelTextNote(doc, p, txt, OptLabelTextTypeId, HorizontalTextAlignment.Left, TextAlignFlags.TEF_ALIGN_TOP,
                0.0, schem);
        }
    }

    /// <summary>
    /// Creates a text note in the active view with the given alignment, optional rotation and
    /// optional schema entity. Empty or null text creates nothing.
    /// </summary>
    public static void CreateOptionLabelTextNote(Document doc, XYZ location, string text, ElementId textTypeId,
        HorizontalTextAlignment horizontalAlignment, TextAlignFlags verticalAlignment, double rotation = 0.0,
        SchemaDto schema = null)
    {
        Logger.LogDebug($"{nameof(OptionLabelTools)}.{nameof(CreateOptionLabelTextNote)}");
        if (string.IsNullOrEmpty(text))
            return;
        var t = new TextNoteOptions();
        t.HorizontalAlignment = horizontalAlignment;
        t.TypeId = textTypeId;
        // Rotation is assigned only when non-zero, so the default option value stands otherwise.
        if (rotation != 0.0)
            t.Rotation = rotation;
        var txtNote = TextNote.Create(doc, doc.ActiveView.Id, location, text, t);
        // Writes the vertical alignment flags as an integer into the parameter with this numeric
        // id.
        txtNote.get_Parameter((BuiltInParameter)(-1006309)).Set((int)verticalAlignment);
        var elemDao = ElementDaoFactory.Create(txtNote);
        if (schema is not null)
            elemDao.SetEntity(EntityDao.EntityDaoFactory.CreateFromSchema(schema));
    }

    public static void AddExtOpeningAutoDimLabels(Document doc, List<ExtOpeningAutoDim> ExtOpeningAutoDims)
    {
        Logger.LogDebug($"{nameof(OptionLabelTools)}.{nameof(AddExtOpeningAutoDimLabels)}");
        var sXml = GarbeRenDefaults.GetGarbeRenXML(doc);
        var ps = GarbeRen.Common.GarbeRenXml.GetProjectSettings(sXml);
        var schem = SchemaProvider.ExtOpeningAutoDimLabelSchema();
        var v = new XYZ(Math.Cos(0.0), Math.Sin(0.0), 0.0);
        var normalized = v.Normalize();
        var OptLabelTextTypeId = SettingTools.GetElemIdProjectSetting(doc, SchemaProvider.OptionLabelTextTypeSchema());
        if (OptLabelTextTypeId is null)
            OptLabelTextTypeId = doc.GetDefaultElementTypeId(ElementTypeGroup.TextNoteType);
        foreach (var opt in ExtOpeningAutoDims)
        {
            var text = "";
            foreach (var optc in opt.Conditions)
            {
                // Conditions without a view id are skipped entirely, since the line ends with the
                // view's name.
                if (optc.ViewId is null)
                    continue;
                var v1 = (View)doc.GetElement(optc.ViewId);

                if (!string.IsNullOrEmpty(text))
                    text += "\r\n";
                text += "Dimension To ";
                if (optc.DimLeft)
                    text += "LEFT";
                if (optc.DimRight)
                {
                    if (optc.DimLeft)
                        text += "/";
                    text += "RIGHT";
                }

                if (optc.DimCenter)
                {
                    if (optc.DimLeft || optc.DimRight)
                        text += "/";
                    text += "CENTER";
                }

                text += " @";
                if (optc.IsFront)
                    text += "FRONT";
                if (optc.IsBack)
                {
                    if (optc.IsFront)
                        text += "/";
                    text += "BACK";
                }

                if (optc.IsLeft)
                {
                    if (optc.IsFront || optc.IsBack)
                        text += "/";
                    text += "LEFT";
                }

                // A slash is written only when an earlier side is present, so a lone IsRight
                // yields "@RIGHT".
                if (optc.IsRight)
                {
                    if (!optc.IsFront && !optc.IsBack && !optc.IsLeft)
                    {
                    }
                    else
                    {
                        text += "/";
                    }

                    text += "RIGHT";
                }

                text = text + " In " + v1.Name;
                // A condition without a rule still keeps its dimension text; only the " If" part
                // is omitted.
                if (string.IsNullOrEmpty(optc.Rule))
                    continue;
                text = text + " If " + optc.Rule;
            }

            if (string.IsNullOrEmpty(text))
                continue;
            AddInPlaceOptionLabels(doc, ps, opt, text, OptLabelTextTypeId, schem);
        }
    }

    /// <summary>
    /// Uses each override's Description as the label text unchanged, skipping overrides without
    /// one.
    /// </summary>
    public static void AddIntAutoDimWallOverrideLabels(Document doc, List<IntAutoDimWallOverride> Opts)
    {
        Logger.LogDebug($"{nameof(OptionLabelTools)}.{nameof(AddIntAutoDimWallOverrideLabels)}");
        var sXml = GarbeRenDefaults.GetGarbeRenXML(doc);
        var ps = GarbeRen.Common.GarbeRenXml.GetProjectSettings(sXml);
        var schem = SchemaProvider.IntAutoDimWallOverrideLabelSchema();
        var v = new XYZ(Math.Cos(0.0), Math.Sin(0.0), 0.0);
        var normalized = v.Normalize();
        var OptLabelTextTypeId = SettingTools.GetElemIdProjectSetting(doc, SchemaProvider.OptionLabelTextTypeSchema());
        if (OptLabelTextTypeId is null)
            OptLabelTextTypeId = doc.GetDefaultElementTypeId(ElementTypeGroup.TextNoteType);
        foreach (var opt in Opts)
        {
            if (string.IsNullOrEmpty(opt.Description))
                continue;
            AddInPlaceOptionLabels(doc, ps, opt, opt.Description, OptLabelTextTypeId, schem);
        }
    }

    /// <summary>
    /// Labels each interior dimension line with a note whose box spans the dimension line and, when
    /// set, its offset line. Leaders run to the dimension line centre and to the offset line
    /// centre.
    /// </summary>
    public static void AddIntAutoDimLineLabels(Document doc, List<IntAutoDimLine> IntAutoDimLines)
    {
        Logger.LogDebug($"{nameof(OptionLabelTools)}.{nameof(AddIntAutoDimLineLabels)}");
        var sXml = GarbeRenDefaults.GetGarbeRenXML(doc);
        var ps = GarbeRen.Common.GarbeRenXml.GetProjectSettings(sXml);
        var schem = SchemaProvider.IntAutoDimLineLabelsSchema();
        var typeId = SettingTools.GetElemIdProjectSetting(doc, SchemaProvider.OptionLabelTextTypeSchema());
        if (typeId is null)
            typeId = doc.GetDefaultElementTypeId(ElementTypeGroup.TextNoteType);
        GraphicsStyle lineStyle = null;
        var lineStyleId = SettingTools.GetElemIdProjectSetting(doc, SchemaProvider.OptionLabelLineStyleSchema());
        if (lineStyleId is not null)
            lineStyle = (GraphicsStyle)doc.GetElement(lineStyleId);
        var view = doc.ActiveView;
        foreach (var opt in IntAutoDimLines)
        {
            // Assumes the dimension line id resolves to an element with a bounding box in the
            // active view; a null result here would throw.
            var de = doc.GetElement(opt.DimensionLineId);
            var dbb = de.get_BoundingBox(doc.ActiveView);
            Element ole = null;
            BoundingBoxXYZ obb = null;
            if (opt.OffsetLineId is not null && opt.OffsetLineId != ElementId.InvalidElementId)
            {
                ole = doc.GetElement(opt.OffsetLineId);
                obb = ole.get_BoundingBox(doc.ActiveView);
            }

            var xMin = dbb.Min.X;
            var yMin = dbb.Min.Y;
            var zMin = dbb.Min.Z;
            var xMax = dbb.Max.X;
            var yMax = dbb.Max.Y;
            var zMax = dbb.Max.Z;
            if (obb is not null)
            {
                if (obb.Min.X < xMin)
                    xMin = obb.Min.X;
                if (obb.Min.Y < yMin)
                    yMin = obb.Min.Y;
                if (obb.Min.Z < zMin)
                    zMin = obb.Min.Z;
                if (obb.Max.X > xMax)
                    xMax = obb.Max.X;
                if (obb.Max.Y > yMax)
                    yMax = obb.Max.Y;
                if (obb.Max.Z > zMax)
                    zMax = obb.Max.Z;
            }

            var bb = new BoundingBoxXYZ();
            bb.Min = new XYZ(xMin, yMin, zMin);
            bb.Max = new XYZ(xMax, yMax, zMax);

            var description = "Interior Auto Dimension";
            // An offset line takes priority; the exterior orientation is shown only when there is
            // no offset line and the value is non-zero.
            if (opt.OffsetLineId is not null && opt.OffsetLineId != ElementId.InvalidElementId)
                description += "\r\nw/Offset Line";
            else if (opt.ExteriorOrientation != 0)
                description = description + "\r\n@Exterior " + opt.ExteriorOrientation;
            XYZ p;
            // Without an offset line the note goes 3 units beyond the centre on X and Y; with one
            // it goes 3 units beyond the combined top-right corner.
            if (obb is null)
                p = new XYZ((bb.Min.X + bb.Max.X) / 2.0 + 3.0, (bb.Min.Y + bb.Max.Y) / 2.0 + 3.0,
                    (bb.Min.Z + bb.Max.Z) / 2.0);
            else
                p = new XYZ(bb.Max.X + 3.0, bb.Max.Y + 3.0, (bb.Min.Z + bb.Max.Z) / 2.0);
            var txtNote = TextNote.Create(doc, doc.ActiveView.Id, p, description, typeId);
            var elemDao = ElementDaoFactory.Create(txtNote);
            elemDao.SetEntity(EntityDao.EntityDaoFactory.CreateFromSchema(schem));
            var p1 = new XYZ((dbb.Min.X + dbb.Max.X) / 2.0, (dbb.Min.Y + dbb.Max.Y) / 2.0,
                (dbb.Min.Z + dbb.Max.Z) / 2.0);
            var leaderLeft = txtNote.AddLeader(TextNoteLeaderTypes.TNLT_STRAIGHT_L);
            leaderLeft.End = p1;
            if (obb is not null)
            {
                p1 = new XYZ((obb.Min.X + obb.Max.X) / 2.0, (obb.Min.Y + obb.Max.Y) / 2.0, (obb.Min.Z + obb.Max.Z) / 2.0);
                var leaderRight = txtNote.AddLeader(TextNoteLeaderTypes.TNLT_STRAIGHT_L);
                leaderRight.End = p1;
            }
        }
    }

    /// <summary>
    /// Applies the same id-offset search as GetLinkedElementIds2: a link element id one greater for
    /// Revit links, or an id ten greater within the category when the category name equals the
    /// element name. The match is returned boxed as object, or null when none is found.
    /// </summary>
    public static object GetLinkedElementIds(Document doc, Element elem)
    {
        Logger.LogDebug($"{nameof(OptionLabelTools)}.{nameof(GetLinkedElementIds)}");
        ElementId linkedElemId = null;
        if (elem.Category.BuiltInCategory == BuiltInCategory.OST_RvtLinks)
        {
            var collector = new FilteredElementCollector(doc);
            collector.OfCategory(BuiltInCategory.OST_RvtLinks);
            foreach (var e in collector)
                if (e.Id.Value - 1L == elem.Id.Value)
                {
                    linkedElemId = e.Id;
                    break;
                }
        }
        else
        {
            if (Operators.CompareString(elem.Category.Name.ToString(), elem.Name, false) != 0) return linkedElemId;
            {
                var collector = new FilteredElementCollector(doc);
                collector.OfCategoryId(elem.Category.Id);
                foreach (var e in collector)
                    if (e.Id.Value - 10L == elem.Id.Value)
                    {
                        linkedElemId = e.Id;
                        break;
                    }
            }
        }

        return linkedElemId;
    }
}
