/*
 * Reads Revit documents to build link lists, 2D reference-plane geometry and the candidate values
 * a parameter can take. Link lookups read the master set entity through SchemaProvider and
 * ElementDaoFactory. For CAD links, data stored on the owner view is first copied onto the import
 * instance, and only then are the models built. GetParameterElementValues picks a sample element
 * from the parameter's current value, or from another element that has the parameter set, and
 * passes it to GetSimilarValues. GetSimilarValues falls back through several rules, ending with
 * GetAllElementsAndTypes or its two helpers. Most failures are logged as warnings and swallowed,
 * so callers get an empty or partial list instead of an exception.
 */
using Autodesk.Revit.DB;
using GarbeRen.Common;
using GarbeRen.Common.Models;
using GarbeRen.Revit.Models;
using Microsoft.VisualBasic.CompilerServices;
using System;
using System.Collections.Generic;
using System.Linq;


namespace GarbeRen.Revit
{
    public sealed partial class ProjectTools
    {
        /// <summary>
        /// Returns one RevitLinkModel per top-level Revit link type, in collector order. Nested
        /// link types are skipped, so a link that only arrives through another link is not listed.
        /// The option set code comes from the master set entity on the link type; when the type has
        /// no valid entity, the model gets a default OptSet. The progress dialog argument is not
        /// read here.
        /// </summary>
        public static List<RevitLinkModel> GetRevitLinks(Document doc, ProgressBarDialog pg = null)
        {
            Logger.LogDebug($"{nameof(ProjectTools)}.{nameof(GetRevitLinks)}");
            var schema = SchemaProvider.MasterSetDataSchema();

            var linksModelList = new List<RevitLinkModel>();
            var LinkCollector = new FilteredElementCollector(doc);
            LinkCollector.OfClass(typeof(RevitLinkType));

            foreach (var e in LinkCollector.ToList())
            {
                RevitLinkType tmpLink = (RevitLinkType)e;

                if (tmpLink.IsNestedLink) continue;

                var optSet = new OptSet();
                var dao = ElementDaoFactory.Create(tmpLink);
                var tmpDao = dao.GetEntity(schema);
                // Only the code is stored on the entity, so the second OptSet argument is passed
                // as an empty string.
                if (tmpDao.IsValid()) optSet = new OptSet(tmpDao.Get<string>("OptionSetCode"), "");
                linksModelList.Add(new RevitLinkModel(tmpLink, optSet, doc));
            }

            return linksModelList;
        }

        /// <summary>
        /// Works in three passes: it finds legacy links, upgrades them inside a transaction, and
        /// then builds the models. Because of the transaction, the document must be able to start
        /// one at call time. The models are made per import instance, so a CAD file placed in
        /// several views gives several entries.
        /// </summary>
        public static List<CADLinkModel> GetCADLinks(Document doc)
        {
            Logger.LogDebug($"{nameof(ProjectTools)}.{nameof(GetCADLinks)}");
            var schema = SchemaProvider.MasterSetDataSchema();
            
            List<CADLinkModel> cadLinksModelList = new List<CADLinkModel>();
            var cadLinkCollector = new FilteredElementCollector(doc);
            cadLinkCollector.OfClass(typeof(ImportInstance));
            
            var allLinks = cadLinkCollector.Select(ii => (ImportInstance)ii).ToList();

            // Legacy CAD links keep their master set data on the owner view instead of the link itself
            var legacyLinks = new List<ImportInstance>();

            // A link counts as legacy only when it is view-specific (it has an owner view), its
            // own entity is missing or invalid, and its owner view carries a valid entity.
            // Model-placed instances are never upgraded.
            foreach (var item in allLinks)
            {
                var ownerViewId = item.OwnerViewId;
                if (ownerViewId == ElementId.InvalidElementId) continue;

                if (doc.GetElement(item.GetTypeId()) is CADLinkType)
                {
                    var tmpDao = ElementDaoFactory.Create(item).GetEntity(schema);
                    if (!tmpDao.IsValid())
                    {
                        var ownerView = (View)doc.GetElement(ownerViewId);
                        if (ElementDaoFactory.Create(ownerView).GetEntity(schema).IsValid()) legacyLinks.Add(item);
                    }
                }
            }

            if (legacyLinks.Count > 0)
            {
                // The writes happen in their own transaction, and only when at least one legacy
                // link was found. A document with nothing to upgrade is therefore never modified.
                using (var trans = new Transaction(doc, "Upgrade Legacy Master Set CAD Links"))
                {
                    trans.Start();

                    foreach (var item in legacyLinks)
                    {
                        var ownerViewId = item.OwnerViewId;
                        if (ownerViewId == ElementId.InvalidElementId) continue;

                        var ownerView = (View)doc.GetElement(ownerViewId);
                        var viewDao = ElementDaoFactory.Create(ownerView).GetEntity(schema);
                        if (viewDao.IsValid())
                        {
                            // The OptionSetCode and SourceViewName values are copied from the
                            // view's entity into a new entity from the same schema, which is then
                            // attached to the import instance. The view's entity is left in place.
                            var optSet = new OptSet(viewDao.Get<string>("OptionSetCode"), "");
                            var viewName = viewDao.Get<string>("SourceViewName");
                            var newDao = EntityDao.EntityDaoFactory.CreateFromSchema(schema);
                            newDao.Set<string>("OptionSetCode", optSet.Code);
                            newDao.Set<string>("SourceViewName", viewName);
                            ElementDaoFactory.Create(item).SetEntity(newDao);
                        }
                    }

                    trans.Commit();
                }
            }

            // This pass runs after the upgrade, so the links upgraded above now return a valid
            // entity and report their option set and source view name. Links with no entity at all
            // still appear, with a default OptSet and an empty view name.
            foreach (var item in allLinks)
            {
                if (doc.GetElement(item.GetTypeId()) is CADLinkType tmpLink)
                {
                    var cadLinkType = (CADLinkType)doc.GetElement(item.GetTypeId());

                    // Import instances whose CAD type is neither an external file reference nor
                    // refers to external resources are left out.
                    if (cadLinkType.IsExternalFileReference() || cadLinkType.RefersToExternalResourceReferences())
                    {
                        var optSet = new OptSet();
                        var viewName = "";
                        var dao = ElementDaoFactory.Create(item);
                        var tmpDao = dao.GetEntity(schema);
                        if (tmpDao.IsValid())
                        {
                            optSet = new OptSet(tmpDao.Get<string>("OptionSetCode"), "");
                            viewName = tmpDao.Get<string>("SourceViewName");
                        }
                        cadLinksModelList.Add(new CADLinkModel(cadLinkType, optSet, viewName));
                    }
                }
            }

            // The sort groups links by option set code, then by source view name, then by file
            // path. For example, codes "B" and "A" with views "L1" and "L0" list every "A" link
            // first, ordered by view name.
            cadLinksModelList = cadLinksModelList.OrderBy(clm => clm.OptionSet.Code).ThenBy(clm => clm.ViewName).ThenBy(clm => clm.FilePath).ToList();

            return cadLinksModelList;
        }

        /// <summary>
        /// Builds an unbound line that is flattened to Z = 0, so plan-view intersections can be
        /// found with GetIntersect. When the plane's Direction has a vertical part, the line runs
        /// through the plane origin along the plane's YVec. Otherwise it runs through FreeEnd along
        /// Direction. Example: FreeEnd (5,3,2) with Direction (1,0,0) gives a line through (5,3,0)
        /// along X.
        /// </summary>
        public static Line GetLineFromRefPlane(ReferencePlane rp)
        {

            Logger.LogDebug($"{nameof(ProjectTools)}.{nameof(GetLineFromRefPlane)}");

            XYZ origin;
            XYZ direction;

            if (rp.Direction.Z != 0)
            {
                origin = new XYZ(rp.GetPlane().Origin.X, rp.GetPlane().Origin.Y, 0);
                direction = new XYZ(rp.GetPlane().YVec.X, rp.GetPlane().YVec.Y, 0);
            }
            else
            {
                origin = new XYZ(rp.FreeEnd.X, rp.FreeEnd.Y, 0);
                direction = new XYZ(rp.Direction.X, rp.Direction.Y, 0);
            }


            return Line.CreateUnbound(origin, direction);


        }

        /// <summary>
        /// Returns the first overlap point when the two curves intersect. It returns null when the
        /// API reports any other result, such as disjoint or parallel lines, or reports no overlap
        /// points. The using block disposes the intersect result before the method returns.
        /// </summary>
        public static XYZ GetIntersect(Line l1, Line l2)
        {

            Logger.LogDebug($"{nameof(ProjectTools)}.{nameof(GetIntersect)}");

            using (CurveIntersectResult cir = l1.Intersect(l2, CurveIntersectResultOption.Detailed))
            {
                if (cir != null && cir.Result == SetComparisonResult.Overlap)
                {
                    var intersections = cir.GetOverlaps();
                    if (intersections != null && intersections.Count > 0)
                        return intersections[0].Point;
                }
            }

            return null;
        }

        /// <summary>
        /// Returns an empty list for a null element. Otherwise the list starts with the parameter
        /// whose id equals the fixed value below, if the element has one. It then adds every
        /// parameter in GetOrderedParameters order that is writable and has a storage type.
        /// </summary>
        public static List<PropertyModel> GetElementProperties(Document doc, Element elem)
        {
            Logger.LogDebug($"{nameof(ProjectTools)}.{nameof(GetElementProperties)}");
            List<PropertyModel> propModelList = new List<PropertyModel>();

            //Get Element Type Sample Messes up the type value sometimes.  This will solve that problem.
            if (elem is not null)
            {
                try
                {
                    // The fixed id is compared against each parameter's Id.Value, and only the
                    // first match is used.
                    var sample = elem.Parameters.Cast<Parameter>().Where(p => p.Id.Value == -1002052);

                    if (sample.Count() > 0)
                    {
                        try
                        {
                            propModelList.Add(new PropertyModel(doc, sample.ElementAtOrDefault(0)));
                        }
                        catch (Exception exception)
                        {
                            // The ProjectData calls set and then clear the Visual Basic error
                            // state around the warning. A parameter that fails to convert is
                            // skipped, and the rest of the list is still built.
                            ProjectData.SetProjectError(exception);
                            var ex = exception;
                            Logger.LogWarning(ex);
                            ProjectData.ClearProjectError();
                        }
                    }



                    foreach (Parameter par in elem.GetOrderedParameters())
                    {
                        // Read-only parameters and parameters with StorageType.None never get a
                        // PropertyModel, so the list holds only editable values.
                        if (par.IsReadOnly || par.StorageType == StorageType.None) continue;
                        try
                        {
                            propModelList.Add(new PropertyModel(doc, par));
                        }
                        catch (Exception exception)
                        {
                            ProjectData.SetProjectError(exception);
                            var ex = exception;
                            Logger.LogWarning(ex);
                            ProjectData.ClearProjectError();
                        }
                    }
                }
                catch (Exception exception)
                {
                    ProjectData.SetProjectError(exception);
                    var ex = exception;
                    Logger.LogWarning(ex);
                    ProjectData.ClearProjectError();
                }
            }

            return propModelList;
        }

        /// <summary>
        /// Lists the elements that an ElementId-type parameter could be set to. Parameters with any
        /// other storage type return an empty list. Each branch assigns the whole list at once, so
        /// a failure inside a branch leaves the list empty rather than half-filled.
        /// </summary>
        public static List<Element> GetParameterElementValues(Document doc, Parameter param)
        {
            Logger.LogDebug($"{nameof(ProjectTools)}.{nameof(GetParameterElementValues)}");
            List<Element> values = new List<Element>();

            try
            {
                if (param.StorageType == StorageType.ElementId)
                {
                    ElementId elemID = param.AsElementId();

                    // When the parameter points at a real element, that element is the sample. A
                    // null or invalid id falls through to the search in the else branch.
                    if (elemID is not null && elemID != ElementId.InvalidElementId)
                    {
                        var tmpElemId = doc.GetElement(elemID);
                        // For a NestedFamilyTypeReference value, the choices come from the owning
                        // family's GetFamilyTypeParameterValues, not from similar types. This
                        // needs the parameter to belong to a FamilyInstance whose FamilySymbol has
                        // a family; otherwise the list stays empty.
                        if (tmpElemId is not null && doc.GetElement(elemID).GetType() == typeof(NestedFamilyTypeReference))
                        {
                            try
                            {
                                var tmpElemParent = param.Element as FamilyInstance;
                                if (tmpElemParent is not null)
                                {
                                    var tmpSymbolParent = doc.GetElement(tmpElemParent.GetTypeId()) as FamilySymbol;
                                    if (tmpSymbolParent is not null)
                                    {
                                        if (tmpSymbolParent.Family is not null)
                                        {
                                            var tmpFamilyParent = tmpSymbolParent.Family;

                                            foreach (ElementId eid in tmpFamilyParent.GetFamilyTypeParameterValues(param.Id))
                                            {
                                                var thisElem = doc.GetElement(eid);
                                                // Ids that no longer resolve to an element in this
                                                // document are dropped.
                                                if (thisElem is not null) values.Add(thisElem);
                                            }
                                        }
                                    }
                                }
                            }
                            catch (Exception exception)
                            {
                                ProjectData.SetProjectError(exception);
                                var ex = exception;
                                Logger.LogWarning(ex);
                                ProjectData.ClearProjectError();
                            }
                        }
                        else
                        {
                            if (tmpElemId is not null)
                            {
                                try
                                {
                                    // The sample itself is included, so the current value also
                                    // shows up among the choices.
                                    values = GetSimilarValues(doc, tmpElemId, true);
                                }
                                catch (Exception exception)
                                {
                                    ProjectData.SetProjectError(exception);
                                    var ex = exception;
                                    Logger.LogWarning(ex);
                                    ProjectData.ClearProjectError();
                                }
                            }
                        }


                    }
                    else
                    {
                        try
                        {
                            // The parameter has no value on this element. The rule matches
                            // elements whose value for the same parameter id is greater than
                            // InvalidElementId, meaning elements where the parameter points at
                            // something. The first such element then supplies a sample value.
                            var provider = new ParameterValueProvider(new ElementId(param.Id.Value));
                            var evaluator = new FilterNumericGreater();
                            var filter =
                                new FilterElementIdRule(provider, evaluator, ElementId.InvalidElementId);
                            var epf = new ElementParameterFilter(filter);
                            var collector =
                                new FilteredElementCollector(doc).WherePasses(epf);
                            if (collector.Count() > 0)
                            {
                                var tmpSample = collector.ElementAtOrDefault(0);
                                // A negative id is a built-in parameter, so it is read through
                                // get_Parameter with the id cast to BuiltInParameter. A
                                // non-negative id is matched by scanning the sample's parameters
                                // for the same id value.
                                var tmpElem = param.Id.Value < 0
                                    ? tmpSample.get_Parameter((BuiltInParameter)param.Id.Value)
                                    : tmpSample.Parameters.Cast<Parameter>().FirstOrDefault(p => p.Id.Value == param.Id.Value);
                                if (tmpElem is not null)
                                {
                                    var tmpElemId = doc.GetElement(tmpElem.AsElementId());
                                    if (tmpElemId is not null)
                                    {
                                        try
                                        {
                                            values = GetSimilarValues(doc, tmpElemId, true);
                                        }
                                        catch (Exception exception)
                                        {
                                            ProjectData.SetProjectError(exception);
                                            var ex = exception;
                                            Logger.LogWarning(ex);
                                            ProjectData.ClearProjectError();
                                        }
                                    }
                                }
                            }
                            else
                            {

                                try
                                {
                                    // When no element in the document has this parameter set,
                                    // there is no sample to narrow the choice. Every element and
                                    // element type is returned instead.
                                    values = GetAllElementsAndTypes(doc);
                                }
                                catch (Exception exception)
                                {
                                    ProjectData.SetProjectError(exception);
                                    var ex = exception;
                                    Logger.LogWarning(ex);
                                    ProjectData.ClearProjectError();
                                }
                            }
                        }
                        catch (Exception exception)
                        {
                            ProjectData.SetProjectError(exception);
                            var ex = exception;
                            Logger.LogWarning(ex);
                            ProjectData.ClearProjectError();
                        }
                    }
                }
            }
            catch (Exception exception)
            {
                ProjectData.SetProjectError(exception);
                var ex = exception;
                Logger.LogWarning(ex);
                ProjectData.ClearProjectError();
            }

            return values;
        }

        /// <summary>
        /// Finds elements of the same kind as the given sample by trying several rules in order,
        /// and the first rule that applies decides the result. IncludeSample keeps the sample in
        /// the list; when it is false, the sample is dropped by comparing id values. The line-style
        /// rule and the final fallback ignore IncludeSample.
        /// </summary>
        private static List<Element> GetSimilarValues(Document doc, Element Elem, bool IncludeSample = false)
        {
            Logger.LogDebug($"{nameof(ProjectTools)}.{nameof(GetSimilarValues)}");
            List<Element> Elements = new List<Element>();
            var tmpElemType = Elem as ElementType;
            // An element type with similar types returns those types, sorted by FamilyName and
            // then by Name. Every id from GetSimilarTypes is resolved and cast to ElementType for
            // the sort.
            if (tmpElemType is not null && tmpElemType.GetSimilarTypes().Count > 0)
            {
                foreach (ElementId id in tmpElemType.GetSimilarTypes())
                {
                    if (id.Value != Elem.Id.Value || IncludeSample)
                        Elements.Add(doc.GetElement(id));
                }

                Elements = new List<Element>(Elements
                    .Select(tmpElemType => (ElementType)tmpElemType)
                    .OrderBy(tmpElemType => tmpElemType.FamilyName)
                    .ThenBy(tmpElemType => tmpElemType.Name));
            }
            else if (Elem.Category is not null)
            {
                FilteredElementCollector collector = new FilteredElementCollector(doc);
                // The category id value is cast to BuiltInCategory. Results are limited to
                // instances or to types, matching whether the sample is an ElementType, and then
                // sorted by Name.
                collector.OfCategory((BuiltInCategory)Elem.Category.Id.Value);
                if (tmpElemType is null) collector.WhereElementIsNotElementType();
                else
                {
                    collector.WhereElementIsElementType();
                }

                foreach (Element e in collector)
                {
                    if (e.Id.Value != Elem.Id.Value || IncludeSample)
                        Elements.Add(e);
                }

                Elements = new List<Element>(Elements
                    .OrderBy(tmpElem => tmpElem.Name));
            }
            else if (Elem is GraphicsStyle && (Elem as GraphicsStyle).GraphicsStyleCategory.Parent.Id.Value == -2000051L)
            {
                Elements = GetLineStyles(doc);

                var tmpElemList = Elements.Where(elem => elem.Name.Equals("<Invisible lines>")).ToList();
                if (tmpElemList.Count > 0)
                    Elements.Remove(tmpElemList[0]);
            }
            else if (!Elem.GetType().Equals(typeof(Element)))
            {
                FilteredElementCollector collector = new FilteredElementCollector(doc).OfClass(Elem.GetType());
                foreach (Element e in collector)
                {
                    if (e.Id.Value != Elem.Id.Value || IncludeSample)
                        Elements.Add(e);
                }

                Elements = new List<Element>(Elements
                    .OrderBy(tmpElem => tmpElem.Name));
            }
            else
            {
                // A plain Element sample with no category falls back to the full list of element
                // types or of elements, depending on whether the sample is an ElementType.
                if (tmpElemType is not null)
                    Elements = GetAllElementTypes(doc);
                else
                {
                    Elements = GetAllElements(doc);
                }
            }

            return Elements;
        }

        /// <summary>
        /// Returns all element types followed by all elements, in that order. Nothing is sorted or
        /// de-duplicated, so if the two helpers return the same element, it appears twice.
        /// </summary>
        public static List<Element> GetAllElementsAndTypes(Document doc)
        {
            Logger.LogDebug($"{nameof(ProjectTools)}.{nameof(GetAllElementsAndTypes)}");
            List<Element> allElements = new List<Element>();

            foreach (Element elm in GetAllElementTypes(doc))
                allElements.Add(elm);
            foreach (Element elm in GetAllElements(doc))
                allElements.Add(elm);


            return allElements;
        }
    }
}
