/*
 * Reads and writes an interior auto-dimension link, stored on a detail line as an
 * extensible-storage entity under InteriorAutoDimLineSchema. The entity holds the id of a paired
 * offset line and an exterior orientation. SaveIntAutoDimLine writes or deletes that entity in its
 * own transaction and restyles both lines. GetIntAutoDimLine resolves either line of a pair to the
 * same IntAutoDimLine model, and GetIntAutoDimLines collects models from one view or from every
 * solve view. The only shared state is the entities on document elements: a line is a dimension
 * line exactly when it has a valid entity under this schema.
 */
using System.Linq;
using GarbeRen.Common.Extensions;
using Autodesk.Revit.DB;
using GarbeRen.DataIsolation;
using GarbeRen.Revit.Models;

// ReSharper disable once CheckNamespace
namespace GarbeRen.Revit
{
    public static partial class AutoDimTools
    {
        /// <summary>
        /// Writes the entity onto the dimension line, or deletes it when Remove is set. It starts
        /// and commits its own Transaction, so doc must have no transaction open when this is
        /// called. iadlOriginal lets it release the previous offset line when the pairing has
        /// changed.
        /// </summary>
        public static void SaveIntAutoDimLine(Document doc, IntAutoDimLine iadl, IntAutoDimLine iadlOriginal = null, bool Remove = false)
        {
            Logger.LogDebug($"{nameof(AutoDimTools)}.{nameof(SaveIntAutoDimLine)}");
            // Without a dimension line there is no element to hold the entity, so nothing is
            // written or restyled.
            if (iadl.DimensionLineId is null) return;
            // get styles
            GraphicsStyle modelPerimeterLineStyle = null;
            // Both styles come from project settings and stay null when unset; a null style leaves
            // that line's style untouched below.
            var elemIdModelPerimeterStyle = SettingTools.GetElemIdProjectSetting(doc, SchemaProvider.IntAutoDimReferenceLineStyleSchema());
            if (elemIdModelPerimeterStyle is not null) modelPerimeterLineStyle = (GraphicsStyle)doc.GetElement(elemIdModelPerimeterStyle);
            GraphicsStyle modelOffsetLineStyle = null;
            var elemIdOffsetStyle = SettingTools.GetElemIdProjectSetting(doc, SchemaProvider.IntAutoDimOffsetLineStyleSchema());
            if (elemIdOffsetStyle is not null) modelOffsetLineStyle = (GraphicsStyle)doc.GetElement(elemIdOffsetStyle);
            // The fallback style is matched by name among the document's line styles. If none
            // matches, no line is ever reset, not even on removal.
            Element modelThinLines = null;
            var lstyles = ProjectTools.GetLineStyles(doc);
            foreach (var lstyle in lstyles)
            {
                if (lstyle.Name == "<Thin Lines>")
                {
                    modelThinLines = lstyle;
                    break;
                }
            }

            var elem = doc.GetElement(iadl.DimensionLineId);
            var ed = ElementDaoFactory.Create(elem);
            // The using disposes the transaction if an exception leaves it uncommitted, so a
            // failure does not leave it open.
            using var t = new Transaction(doc, "Save Interior Auto Dimension Line");
            t.Start();
            var schema = SchemaProvider.InteriorAutoDimLineSchema();
            // The old entity is always deleted first, so a save replaces rather than merges. The
            // usage scans below then no longer see this line's previous offset id.
            if (ed.GetEntity(schema).IsValid()) ed.DeleteEntity(schema);
            var modelPerimeterLine = (CurveElement)elem;
            CurveElement modelOffsetLine = null;
            if (iadl.OffsetLineId is not null) modelOffsetLine = (CurveElement)doc.GetElement(iadl.OffsetLineId);
            if (!Remove)
            {
                // OffsetLineId is written only when not null. GetIntAutoDimLine supplies
                // InvalidElementId for an unpaired line, and that value is stored as is.
                var em = EntityDao.EntityDaoFactory.CreateFromSchema(schema);
                if (iadl.OffsetLineId is not null) em.Set("OffsetLineId", iadl.OffsetLineId);
                em.Set("ExteriorOrientation", (int)iadl.ExteriorOrientation);
                ed.SetEntity(em);
                if (modelPerimeterLine is not null && modelPerimeterLineStyle is not null) modelPerimeterLine.LineStyle = modelPerimeterLineStyle;
                if (modelOffsetLine is not null && modelOffsetLineStyle is not null) modelOffsetLine.LineStyle = modelOffsetLineStyle;
                if (iadlOriginal is not null)
                {
                    if (iadlOriginal.OffsetLineId is not null && iadlOriginal.OffsetLineId != ElementId.InvalidElementId && iadlOriginal.OffsetLineId != iadl.OffsetLineId)
                    {
                        var oldOffsetLine = (CurveElement)doc.GetElement(iadlOriginal.OffsetLineId);
                        var OffsetLineUsedElsewhere = false;
                        // Gathers lines in the dimension line's own view that carry the entity.
                        // This line was just rewritten with its new offset id, so only other
                        // dimension lines can still claim the old one.
                        var elems = new FilteredElementCollector(doc, elem.OwnerViewId).OfCategory(BuiltInCategory.OST_Lines).Cast<CurveElement>().Select(crvTmp => new { crvTmp, EntityDao = ElementDaoFactory.Create(crvTmp) }).Where(a => a.EntityDao.GetEntity(schema).IsValid()).Select(a => a.crvTmp).ToList();
                        foreach (var elem2 in elems)
                        {
                            var ed2 = ElementDaoFactory.Create(elem2);
                            if (ed2.GetEntity(schema).Get<ElementId>("OffsetLineId").Equals(iadlOriginal.OffsetLineId))
                            {
                                OffsetLineUsedElsewhere = true;
                                break;
                            }
                        }
                        // The old offset line returns to thin lines only if no other dimension
                        // line in the view still points to it.
                        if (!OffsetLineUsedElsewhere && modelThinLines is not null) oldOffsetLine.LineStyle = (Element)modelThinLines;
                    }
                }
            }
            else
            {
                // On removal both lines fall back to thin lines, but only when that style was
                // found.
                if (modelThinLines is not null)
                {
                    modelPerimeterLine.LineStyle = (Element)modelThinLines;
                    if (modelOffsetLine is not null)
                    {
                        var OffsetLineUsedElsewhere = false;
                        // Same scan as on save; this line's entity was deleted above, so a match
                        // means a different dimension line shares the offset line.
                        var elems = new FilteredElementCollector(doc, elem.OwnerViewId).OfCategory(BuiltInCategory.OST_Lines).Cast<CurveElement>().Select(crvTmp => new { crvTmp, EntityDao = ElementDaoFactory.Create(crvTmp) }).Where(a => a.EntityDao.GetEntity(schema).IsValid()).Select(a => a.crvTmp).ToList();
                        foreach (var elem2 in elems)
                        {
                            var ed2 = ElementDaoFactory.Create(elem2);
                            if (ed2.GetEntity(schema).Get<ElementId>("OffsetLineId").Equals(((Element)modelOffsetLine).Id))
                            {
                                OffsetLineUsedElsewhere = true;
                                break;
                            }
                        }
                        if (!OffsetLineUsedElsewhere) modelOffsetLine.LineStyle = modelThinLines;
                    }
                }
            }
            t.Commit();
        }

        /// <summary>
        /// Accepts either a dimension line or an offset line and returns the model seen from the
        /// dimension line. With CreateNew, a line with no link is saved as a new dimension line.
        /// </summary>
        public static IntAutoDimLine GetIntAutoDimLine(Element elem, bool CreateNew = false)
        {
            Logger.LogDebug($"{nameof(AutoDimTools)}.{nameof(GetIntAutoDimLine)}");
            var schema = SchemaProvider.InteriorAutoDimLineSchema();
            var doc = elem.Document;
            var IntAutoDimLine = new IntAutoDimLine();
            IntAutoDimLine.DimensionLineId = elem.Id;
            // InvalidElementId rather than null marks a model without an offset line.
            IntAutoDimLine.OffsetLineId = ElementId.InvalidElementId;
            if (elem is DetailNurbSpline) IntAutoDimLine.IsSpline = true;
            var ed = ElementDaoFactory.Create(elem);
            var entity = ed.GetEntity(schema);
            // A valid entity means elem itself is the dimension line.
            if (entity.IsValid())
            {
                IntAutoDimLine.OffsetLineId = entity.Get<ElementId>("OffsetLineId");
                IntAutoDimLine.ExteriorOrientation = (Orientation)entity.Get<int>("ExteriorOrientation");
            }
            else
            {
                bool entityFound = false;
                // Otherwise elem may be an offset line, so its view is searched for a dimension
                // line whose stored OffsetLineId equals elem's id; the first match wins.
                var elems = new FilteredElementCollector(doc, elem.OwnerViewId).OfCategory(BuiltInCategory.OST_Lines).Cast<CurveElement>().Select(crvTmp => new { crvTmp, EntityDao = ElementDaoFactory.Create(crvTmp) }).Where(a => a.EntityDao.GetEntity(schema).IsValid()).Select(a => a.crvTmp).ToList();
                foreach (var elem2 in elems)
                {
                    var ed2 = ElementDaoFactory.Create(elem2);
                    var entity2 = ed2.GetEntity(schema);
                    if (entity2.IsValid())
                    {
                        if (entity2.Get<ElementId>("OffsetLineId").Equals(elem.Id))
                        {
                            // Roles swap: the found line becomes the dimension line and elem the
                            // offset line. IsSpline ends up true if either line is a
                            // DetailNurbSpline.
                            IntAutoDimLine.DimensionLineId = elem2.Id;
                            IntAutoDimLine.OffsetLineId = elem.Id;
                            IntAutoDimLine.ExteriorOrientation = (Orientation)entity2.Get<int>("ExteriorOrientation");
                            if (elem2 is DetailNurbSpline) IntAutoDimLine.IsSpline = true;
                            entityFound = true;
                            break;
                        }
                    }
                }
                // Saving opens a transaction, so CreateNew needs a document with none open. The
                // saved entity holds InvalidElementId as OffsetLineId and the default orientation.
                if (CreateNew && !entityFound) SaveIntAutoDimLine(doc, IntAutoDimLine);
            }
            return IntAutoDimLine;
        }

        /// <summary>
        /// Yields one model per line carrying the entity, so offset lines never appear on their
        /// own.
        /// </summary>
        public static System.Collections.Generic.List<IntAutoDimLine> GetIntAutoDimLines(Document doc, System.Collections.Generic.List<Element> elems, View v = null)
        {
            Logger.LogDebug($"{nameof(AutoDimTools)}.{nameof(GetIntAutoDimLines)}");
            var schema = SchemaProvider.InteriorAutoDimLineSchema();
            var IntAutoDimLines = new System.Collections.Generic.List<IntAutoDimLine>();
            // Without a view, elems is ignored and every view from SettingTools.GetSolveViews is
            // scanned.
            if (v is null)
            {
                foreach (var viewCol in SettingTools.GetSolveViews(doc, false))
                {
                    var lines = new FilteredElementCollector(doc, viewCol.View.Id).OfCategory(BuiltInCategory.OST_Lines).Cast<CurveElement>().Select(crvTmp => new { crvTmp, EntityDao = ElementDaoFactory.Create(crvTmp) }).Where(a => a.EntityDao.GetEntity(schema).IsValid()).Select(a => a.crvTmp).ToList();
                    foreach (var line in lines)
                    {
                        var ed = ElementDaoFactory.Create(line);
                        if (ed.GetEntity(schema).IsValid()) IntAutoDimLines.Add(GetIntAutoDimLine(line));
                    }
                }
            }
            else
            {
                var lines = new FilteredElementCollector(doc, v.Id).OfCategory(BuiltInCategory.OST_Lines).Cast<CurveElement>().Select(crvTmp => new { crvTmp, EntityDao = ElementDaoFactory.Create(crvTmp) }).Where(a => a.EntityDao.GetEntity(schema).IsValid()).Select(a => a.crvTmp).ToList();
                foreach (var line in lines)
                {
                    // A null or empty elems keeps every dimension line in the view; otherwise a
                    // line is kept only when some element in elems has the same UniqueId.
                    if (elems is null || elems.Count < 1 || elems.Where( elem => elem.UniqueId == line.UniqueId).ToList().Count > 0) IntAutoDimLines.Add(GetIntAutoDimLine(line));
                }
            }
            return IntAutoDimLines;
        }
    }
}
