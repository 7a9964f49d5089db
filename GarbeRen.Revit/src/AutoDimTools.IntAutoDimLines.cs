/*
 * Reads and writes an extended-storage entity that pairs a detail line (the dimension line) with
 * an optional offset line and an exterior orientation. SaveIntAutoDimLine rewrites or deletes that
 * entity inside one transaction and restyles the lines to match. GetIntAutoDimLine rebuilds the
 * model from either line of a pair by scanning the same view for the entity that points at it.
 * GetIntAutoDimLines repeats that for the lines that carry the entity in one view or across all
 * solve views.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows;
using Autodesk.Revit.DB;
using Microsoft.VisualBasic.CompilerServices;
using GarbeRen.DataIsolation;
using GarbeRen.DataIsolation.Interfaces;
using Schema = GarbeRen.DataIsolation.DTOs.SchemaDto;
using GarbeRen.Revit.Models;

namespace GarbeRen.Revit;

public sealed partial class AutoDimTools
{
    /// <summary>
    /// Writes the pairing onto the dimension line, or deletes it when Remove is true, and sets the
    /// configured line styles. iadlOriginal is the pair as it was before editing; it lets a
    /// replaced offset line fall back to thin lines.
    /// </summary>
    public static void SaveIntAutoDimLine(
        Document doc,
        Models.IntAutoDimLine iadl,
        Models.IntAutoDimLine? iadlOriginal = null,
        bool Remove = false)
    {
        Logger.LogDebug($"{nameof(AutoDimTools)}.{nameof(SaveIntAutoDimLine)}");
        // Without a dimension line there is no element to hold the entity, so nothing is written
        // and no transaction is opened.
        if (iadl.DimensionLineId is null)
            return;
        // A style whose project setting is missing stays null, and the restyle step that uses it
        // is then skipped.
        global::Autodesk.Revit.DB.GraphicsStyle? gsRef = null;
        ElementId? referenceLineStyleId = SettingTools.GetElemIdProjectSetting(doc, SchemaProvider.IntAutoDimReferenceLineStyleSchema());
        if (referenceLineStyleId is not null)
            gsRef = (GraphicsStyle)doc.GetElement(referenceLineStyleId);
        GraphicsStyle? gsOffset = null;
        ElementId? offsetLineStyleId = SettingTools.GetElemIdProjectSetting(doc, SchemaProvider.IntAutoDimOffsetLineStyleSchema());
        if (offsetLineStyleId is not null)
            gsOffset = (GraphicsStyle)doc.GetElement(offsetLineStyleId);
        Element? gsThin = null;
        foreach (Element lineStyle in ProjectTools.GetLineStyles(doc))
        {
            // The match is exact and case-sensitive, and the first match wins; if no style is
            // named this way, no line is ever set to thin lines.
            if (Operators.CompareString(lineStyle.Name, "<Thin Lines>", TextCompare: false) == 0)
            {
                gsThin = lineStyle;
                break;
            }
        }
        Element elem = doc.GetElement(iadl.DimensionLineId);
        IElementDao elementDao = ElementDaoFactory.Create(elem);
        using Transaction transaction = new Transaction(doc, "Save Interior Auto Dimension Line");
        transaction.Start();
        // Any existing entity is deleted first, so the set below replaces it rather than merging;
        // in Remove mode this deletion is the whole removal of the pairing.
        Schema autoDimSchema = SchemaProvider.InteriorAutoDimLineSchema();
        if (elementDao.GetEntity(autoDimSchema).IsValid())
            elementDao.DeleteEntity(autoDimSchema);
        CurveElement crvTmp = (CurveElement)elem;
        CurveElement? element = null;
        // An OffsetLineId of InvalidElementId, as GetIntAutoDimLine sets by default, makes
        // GetElement return null, so no offset style is applied.
        if (iadl.OffsetLineId is not null)
            element = (CurveElement)doc.GetElement(iadl.OffsetLineId);
        if (!Remove)
        {
            IEntityDao entityDao = EntityDao.EntityDaoFactory.CreateFromSchema(autoDimSchema);
            if (iadl.OffsetLineId is not null)
                entityDao.Set("OffsetLineId", iadl.OffsetLineId);
            // The orientation is stored as an int; GetIntAutoDimLine casts it back to Orientation.
            entityDao.Set("ExteriorOrientation", (int)iadl.ExteriorOrientation);
            elementDao.SetEntity(entityDao);
            if (crvTmp is not null && gsRef is not null)
                crvTmp.LineStyle = gsRef;
            if (element is not null && gsOffset is not null)
                element.LineStyle = gsOffset;
            // This runs only when the edit swapped in a different, valid offset line than the one
            // saved before.
            if (iadlOriginal is not null && iadlOriginal.OffsetLineId is not null
                && !(iadlOriginal.OffsetLineId == ElementId.InvalidElementId) && iadlOriginal.OffsetLineId != iadl.OffsetLineId)
            {
                CurveElement crvTmp2 = (CurveElement)doc.GetElement(iadlOriginal.OffsetLineId);
                bool isOriginalSavedInEntity = false;
                // Every line in the dimension line's view that carries the entity is checked,
                // including this one with its new entity, so an offset line shared with another
                // pair keeps its style.
                FilteredElementCollector elems = new FilteredElementCollector(doc, elem.OwnerViewId);
                elems.OfCategory(BuiltInCategory.OST_Lines)
                    .OfType<CurveElement>();
                foreach (Element item in elems.Select((Element crvTmp) => (CurveElement)crvTmp)
                    .Select((CurveElement crvTmp) => new
                    {
                        crvTmp,
                        crvTmpDao = ElementDaoFactory.Create(crvTmp)
                    })
                    .Where(_ => _.crvTmpDao.GetEntity(autoDimSchema).IsValid())
                    .Select(_ => _.crvTmp).ToList())
                {
                    IElementDao elementDao2 = ElementDaoFactory.Create(item);
                    if (elementDao2.GetEntity(autoDimSchema).Get<ElementId>("OffsetLineId").Equals(iadlOriginal.OffsetLineId))
                    {
                        isOriginalSavedInEntity = true;
                        break;
                    }
                }
                // Only an old offset line that no entity references any more is reset to thin
                // lines.
                if (!isOriginalSavedInEntity && gsThin is not null)
                    crvTmp2.LineStyle = gsThin;
            }
        }
        else
        {
            // In Remove mode all restyling depends on the thin style, but the entity has already
            // been deleted either way.
            if (gsThin is not null)
            {
                crvTmp.LineStyle = gsThin;
                if (element is not null)
                {
                    // Because this line's entity was deleted above, only other pairs in the view
                    // can still reference the offset line.
                    bool isStillSavedOnView = false;
                    FilteredElementCollector elems2 = new FilteredElementCollector(doc, elem.OwnerViewId);
                    elems2.OfCategory(BuiltInCategory.OST_Lines)
                        .OfType<CurveElement>();
                    foreach (CurveElement item2 in elems2.Select((Element crvTmp) => (CurveElement)crvTmp)
                        .Select((CurveElement crvTmp) => new
                        {
                            crvTmp,
                            crvTmpDao = ElementDaoFactory.Create(crvTmp)
                        })
                        .Where(_ => _.crvTmpDao.GetEntity(autoDimSchema).IsValid())
                        .Select(_ => _.crvTmp).ToList())
                    {
                        IElementDao elementDao3 = ElementDaoFactory.Create(item2);
                        if (elementDao3.GetEntity(autoDimSchema).Get<ElementId>("OffsetLineId").Equals(element.Id))
                        {
                            isStillSavedOnView = true;
                            break;
                        }
                    }
                    if (!isStillSavedOnView)
                        element.LineStyle = gsThin;
                }
            }
        }
        // Nothing is committed if a cast or lookup above throws; the using block disposes the
        // transaction.
        transaction.Commit();
    }

    /// <summary>
    /// Accepts either the dimension line or the offset line of a pair and always returns a model.
    /// An unpaired line gives DimensionLineId equal to its own Id and OffsetLineId equal to
    /// InvalidElementId.
    /// </summary>
    public static Models.IntAutoDimLine GetIntAutoDimLine(Element elem, bool CreateNew = false)
    {
        Logger.LogDebug($"{nameof(AutoDimTools)}.{nameof(GetIntAutoDimLine)}");
        Schema schema = SchemaProvider.InteriorAutoDimLineSchema();
        Document doc = elem.Document;
        Models.IntAutoDimLine result = new();
        result.DimensionLineId = elem.Id;
        result.OffsetLineId = ElementId.InvalidElementId;
        if (elem is DetailNurbSpline)
            result.IsSpline = true;
        IElementDao elementDao = ElementDaoFactory.Create(elem);
        IEntityDao entityDao = elementDao.GetEntity(schema);
        if (entityDao.IsValid())
        {
            result.OffsetLineId = entityDao.Get<ElementId>("OffsetLineId");
            result.ExteriorOrientation = (Orientation)entityDao.Get<int>("ExteriorOrientation");
        }
        else
        {
            // The element holds no entity itself, so it may be the offset line of some pair; the
            // view is searched for an entity whose OffsetLineId equals this element's Id.
            bool isPairFound = false;
            FilteredElementCollector elems = new FilteredElementCollector(doc, elem.OwnerViewId);
            elems.OfCategory(BuiltInCategory.OST_Lines)
                .OfType<CurveElement>();
            foreach (CurveElement item in elems.Select((Element crvTmp) => (CurveElement)crvTmp)
                .Select((CurveElement crvTmp) => new
                {
                    crvTmp,
                    crvTmpDao = ElementDaoFactory.Create(crvTmp)
                })
                .Where(_ => _.crvTmpDao.GetEntity(schema).IsValid())
                .Select(_ => _.crvTmp).ToList())
            {
                IElementDao elementDao2 = ElementDaoFactory.Create(item);
                entityDao = elementDao2.GetEntity(schema);
                if (entityDao.IsValid() &&
                    entityDao.Get<ElementId>("OffsetLineId").Equals(elem.Id))
                {
                    // When a pair is found the roles swap: the line holding the entity becomes the
                    // dimension line and the given element becomes the offset line.
                    result.DimensionLineId = item.Id;
                    result.OffsetLineId = elem.Id;
                    result.ExteriorOrientation = (Orientation)entityDao.Get<int>("ExteriorOrientation");
                    if (item is DetailNurbSpline)
                        result.IsSpline = true;
                    isPairFound = true;
                    break;
                }
            }
            // With CreateNew, an unpaired line is saved as a dimension line with no offset line
            // and the model's default orientation; SaveIntAutoDimLine opens its own transaction
            // for this.
            if (CreateNew && !isPairFound)
                AutoDimTools.SaveIntAutoDimLine(doc, result);
        }
        return result;
    }

    /// <summary>
    /// Only lines that carry the entity are returned, so offset lines appear only inside their
    /// pair's model. Each call to GetIntAutoDimLine here takes its entity branch and never creates
    /// anything.
    /// </summary>
    public static List<Models.IntAutoDimLine> GetIntAutoDimLines(Document doc,
        List<Element>? elems, View? v = null)
    {
        Logger.LogDebug($"{nameof(AutoDimTools)}.{nameof(GetIntAutoDimLines)}");
        Schema schema = SchemaProvider.InteriorAutoDimLineSchema();
        List<Models.IntAutoDimLine> result = new List<Models.IntAutoDimLine>();
        if (v is null)
        {
            // With no view given, every view from GetSolveViews is scanned and the results are
            // added in view order.
            foreach (Models.ViewModel vm in SettingTools.GetSolveViews(doc, false))
            {
                FilteredElementCollector elems2 = new (doc, vm.View.Id);
                elems2.OfCategory(BuiltInCategory.OST_Lines)
                    .OfType<CurveElement>();
                foreach (Element item in elems2.Select((Element crvTmp) => (CurveElement)crvTmp)
                    .Select((CurveElement crvTmp) => new
                    {
                        crvTmp,
                        crvTmpDao = ElementDaoFactory.Create(crvTmp)
                    })
                    .Where(_ => _.crvTmpDao.GetEntity(schema).IsValid())
                    .Select(_ => _.crvTmp).ToList())
                {
                    IElementDao elementDao2 = ElementDaoFactory.Create(item);
                    if (elementDao2.GetEntity(schema).IsValid())
                        result.Add(AutoDimTools.GetIntAutoDimLine(item));
                }
            }
        }
        else
        {
            FilteredElementCollector elems3 = new FilteredElementCollector(doc, v.Id);
            elems3.OfCategory(BuiltInCategory.OST_Lines)
                .OfType<CurveElement>();
            foreach (Models.IntAutoDimLine item2 in elems3.Select((Element crvTmp) => (CurveElement)crvTmp)
                .Select((CurveElement crvTmp) => new
                {
                    crvTmp,
                    crvTmpDao = ElementDaoFactory.Create(crvTmp)
                })
                .Where(_ => _.crvTmpDao.GetEntity(schema)
                              .IsValid())
                .Select(_ => _.crvTmp).ToList()
                .Where(
                crvTmp =>
                    elems is null || elems.Count < 1 ||
                    elems.Where(elem => elem.Id == crvTmp.Id).ToList().Count > 0)
                .Select(_ => GetIntAutoDimLine(_)))
                result.Add(item2);
        }
        return result;
    }
}
