/*
 * Builds display models for the links in a Revit document and offers helpers for reference-plane
 * geometry and for element parameters. Link models carry an OptSet built from the OptionSetCode
 * stored in the master set data schema entity, which is read through element DAOs. CAD imports
 * that lack their own entity are first given a copy of their owning view's entity in a
 * transaction, and are then read again. The parameter helpers list the editable properties of an
 * element, and they gather candidate elements for an element-id parameter by funnelling into
 * GetSimilarValues or into whole-document lists.
 */
using Autodesk.Revit.DB;
using Autodesk.Revit.DB.Structure;
using GarbeRen.Common;
using GarbeRen.Common.Models;
using GarbeRen.DataIsolation;
using GarbeRen.DataIsolation.DTOs;
using GarbeRen.DataIsolation.Interfaces;
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;

namespace GarbeRen.Revit
{
	public sealed partial class ProjectTools
	{
		/// <summary>
		/// Returns one model per RevitLinkType that is not nested, in collector order and without
		/// sorting. Each model gets the OptionSetCode from the type's schema entity. A type without
		/// a valid entity still gets a model, carrying a default OptSet.
		/// </summary>
		public static List<GarbeRen.Revit.Models.RevitLinkModel> GetRevitLinks(Document doc, ProgressBarDialog pg = null)
		{
			Logger.LogDebug(string.Format("{0}.{1}", "ProjectTools", "GetRevitLinks"));
			// The schema is fetched once and reused for the lookup on every link type.
			SchemaDto sch = SchemaProvider.MasterSetDataSchema();

			// Create list of Revit Link Types in the document
			List<GarbeRen.Revit.Models.RevitLinkModel> list = new();
			FilteredElementCollector collector = new(doc);
			collector.OfClass(typeof(RevitLinkType));
			foreach (RevitLinkType current in collector)
			{
				// Revit links 
				if (current.IsNestedLink)
                {
                    continue;
                }

                OptSet os = new ();

                //// Search for Master Set Data Schema entry on Revit Link Type
                IElementDao dao = ElementDaoFactory.Create(current);
                IEntityDao dsMasterSet = dao.GetEntity(sch);

                // Populate option set if schema data exists on the element
                if (dsMasterSet.IsValid())
                    os = new OptSet(dsMasterSet.Get<string>("OptionSetCode"), "");

                // Append the revit link to the collection
                list.Add(new(current, os, doc));
            }
			return list;
		}

		/// <summary>
		/// Works in three passes. The first finds view-owned CAD imports that have no entity of
		/// their own but whose owning view has one. The second copies that view's OptionSetCode and
		/// SourceViewName onto them in a single transaction, so the document must be modifiable
		/// whenever such imports exist. The third builds models for imports whose type refers to an
		/// external file or external resources. The result is sorted by option set code, then view
		/// name, then file path.
		/// </summary>
		public static List<GarbeRen.Revit.Models.CADLinkModel> GetCADLinks(Document doc)
		{
			Logger.LogDebug(string.Format("{0}.{1}", "ProjectTools", "GetCADLinks"));
			SchemaDto sch = SchemaProvider.MasterSetDataSchema();
			List<GarbeRen.Revit.Models.CADLinkModel> retval = [];
			List<GarbeRen.Revit.Models.CADLinkModel> list = new();

			// Gathers all of the import instances in the document
			FilteredElementCollector collector = new(doc);
			collector.OfClass(typeof(ImportInstance));

			// Materialised into a list so the same instances can be walked both before and after
			// the upgrade transaction.
			var instances = collector.Select(iiTmp => (ImportInstance)iiTmp).ToList();

			// Directly imported CAD or Images on Sheets & need converted to CADLinks 
			var lstCADInstanceAsImage = new List<ImportInstance>();

			// Step through each of the import instances and look for links
			foreach (var instance in instances)
			{
				// If the owner view ID is invalid, continue to the next import instance
				var ownerViewId = instance.OwnerViewId;
				// Imports with no owner view are never candidates for the upgrade, but they are
				// still considered in the final pass.
				if (ownerViewId == ElementId.InvalidElementId)
					continue;

				// Check if the import instance is a CAD Link (Could be an image)
				var ilt = doc.GetElement(instance.GetTypeId());
				if (ilt is CADLinkType)
				{
					// Get the CAD Link Type and Owner View
					var clt = (CADLinkType)ilt;
					OptSet os = new();

					// Get the schema data from the import instance, fallback to the schema data in the owning view
					IElementDao dao = ElementDaoFactory.Create(instance);
					IEntityDao dsMasterSet = dao.GetEntity(sch);
					// Only instances without their own entity fall back to the view. An instance
					// that already carries data is left unchanged.
					if (!dsMasterSet.IsValid())
					{
						var ov = (View)doc.GetElement(ownerViewId);
						IElementDao dao2 = ElementDaoFactory.Create(ov);
						IEntityDao dsMasterSetOwnerView = dao2.GetEntity(sch);
						if (dsMasterSetOwnerView.IsValid())
							lstCADInstanceAsImage.Add(instance);
					}

				}
			}

			// Upgrade legacy CAD Imports on Sheets to CAD Links
			if (lstCADInstanceAsImage.Count > 0)
			{
				// The transaction is opened only when at least one instance needs upgrading, so a
				// document with nothing to upgrade is only read.
				using (Transaction transaction = new(doc, "Upgrade Legacy Master Set CAD Links"))
				{
					transaction.Start();

					// Copy the owning view's schema data onto the import instance
					foreach (ImportInstance instance in lstCADInstanceAsImage)
					{
						var ownerViewId = instance.OwnerViewId;
						if (ownerViewId == ElementId.InvalidElementId)
							continue;

						OptSet os = new();
						string oldViewName = "";

						// Get the schema data from the owning view
						var ov = (View)doc.GetElement(ownerViewId);
						IElementDao dao = ElementDaoFactory.Create(ov);
						IEntityDao dsMasterSetOwnerView = dao.GetEntity(sch);

						if (dsMasterSetOwnerView.IsValid())
						{
							os = new(dsMasterSetOwnerView.Get<string>("OptionSetCode"), "");
							oldViewName = dsMasterSetOwnerView.Get<string>("SourceViewName");

							// A new entity built from the same schema is written onto the
							// instance, so the final pass reads the copied values from the
							// instance itself. This code leaves the view's own entity in place.
							var newEnt = EntityDao.EntityDaoFactory.CreateFromSchema(sch);
							newEnt.Set<string>("OptionSetCode", os.Code);
							newEnt.Set<string>("SourceViewName", oldViewName);
							var newElemDao = ElementDaoFactory.Create(instance);
							newElemDao.SetEntity(newEnt);

						}
					}

					// If an exception skips the commit, disposing the uncommitted transaction at
					// the end of the using block rolls its changes back.
					transaction.Commit();
				}
			}



			// Retrieve the updated Import Instances
			// Step through each of the import instances and look for links
			foreach (var instance in instances)
			{
				// Check the Element type by getting the type, then retrieving the element by id
				var ilt = doc.GetElement(instance.GetTypeId());
				if (ilt is CADLinkType)
				{
					// Get the CAD Link Type and Owner View
					var clt = (CADLinkType)doc.GetElement(instance.GetTypeId());

					// Validate the import refers to an external file or external resource
					if (!clt.IsExternalFileReference() && !clt.RefersToExternalResourceReferences())
						continue;


					// Instances without a valid entity still produce a model, with a default
					// OptSet and an empty view name.
					OptSet os = new OptSet();
					string viewName = "";

					// Get the schema data from the import instance
					IElementDao dao = ElementDaoFactory.Create(instance);
					IEntityDao dsMasterSet = dao.GetEntity(sch);
					if (dsMasterSet.IsValid())
					{
						os = new(dsMasterSet.Get<string>("OptionSetCode"), "");
						viewName = dsMasterSet.Get<string>("SourceViewName");
					}

					list.Add(new GarbeRen.Revit.Models.CADLinkModel(clt, os, viewName));
				}
			}

			// Sort, copy and return the collection
			retval = list.OrderBy(clm => clm.OptionSet.Code).ThenBy(clm => clm.ViewName).ThenBy(clm => clm.FilePath)
							.ToList();

			return retval;
		}

		/// <summary>
		/// Flattens a reference plane into an unbound line at Z = 0. When Direction has a Z
		/// component, the line passes through the plane's origin along its YVec. Otherwise it
		/// passes through FreeEnd along Direction. Example: FreeEnd (3,4,10) with Direction (1,0,0)
		/// gives a line through (3,4,0) along the X axis.
		/// </summary>
		public static Line GetLineFromRefPlane(ReferencePlane rp)
		{
			Logger.LogDebug(string.Format("{0}.{1}", "ProjectTools", "GetLineFromRefPlane"));
			XYZ xyz;
			XYZ xyz2;
			if (rp.Direction.Z != 0.0)
			{
				xyz = new(rp.GetPlane().Origin.X, rp.GetPlane().Origin.Y, 0.0);
				xyz2 = new(rp.GetPlane().YVec.X, rp.GetPlane().YVec.Y, 0.0);
			}
			else
			{
				xyz = new(rp.FreeEnd.X, rp.FreeEnd.Y, 0.0);
				xyz2 = new(rp.Direction.X, rp.Direction.Y, 0.0);
			}
			return Line.CreateUnbound(xyz, xyz2);
		}

		/// <summary>
		/// Returns the first overlap point when the detailed intersection result is Overlap. It
		/// returns null for any other result, such as disjoint lines, so callers must handle null.
		/// The using block disposes the intersection result on every path.
		/// </summary>
		public static XYZ GetIntersect(Line l1, Line l2)
		{
			Logger.LogDebug(string.Format("{0}.{1}", "ProjectTools", "GetIntersect"));
			using (CurveIntersectResult curveIntersectResult = l1.Intersect(l2, CurveIntersectResultOption.Detailed))
			{
				if (curveIntersectResult != null && curveIntersectResult.Result == SetComparisonResult.Overlap)
				{
					IList<CurveOverlapPoint> overlaps = curveIntersectResult.GetOverlaps();
					if (overlaps != null && overlaps.Count > 0)
					{
						return overlaps[0].Point;
					}
				}
			}
			return null;
		}

		/// <summary>
		/// Returns an empty list for a null element. Otherwise it first adds the parameter matched
		/// by a fixed numeric id, if the element has it. It then adds each writable parameter whose
		/// storage type is not None, following GetOrderedParameters order. A parameter whose model
		/// constructor throws is logged and skipped, and the others are still added.
		/// </summary>
		public static List<GarbeRen.Revit.Models.PropertyModel> GetElementProperties(Document doc, Element elem)
		{
			Logger.LogDebug(string.Format("{0}.{1}", "ProjectTools", "GetElementProperties"));
			List<GarbeRen.Revit.Models.PropertyModel> list = new();
			if (elem != null)
			{
				try
				{
					// Parameters are matched by their numeric id value rather than by name.
					IEnumerable<Parameter> enumerable = from p in (from object p in elem.Parameters
																	select (Parameter)p)
																where p.Id.Value == -1002052L
																select p;
					if (enumerable.Count<Parameter>() > 0)
					{
						try
						{
							list.Add(new GarbeRen.Revit.Models.PropertyModel(doc, enumerable.ElementAtOrDefault(0)));
						}
						catch (Exception ex)
						{
							// The Microsoft.VisualBasic error pair records the exception in the
							// runtime's error state and then clears it. The warning log in between
							// is the only lasting trace of the failure.
							ProjectData.SetProjectError(ex);
							Logger.LogWarning(ex);
							ProjectData.ClearProjectError();
						}
					}
					// An exception while enumerating reaches the outer catch, which keeps the
					// models already added.
					foreach (Parameter param in elem.GetOrderedParameters())
					{
						if (!param.IsReadOnly)
						{
							if (param.StorageType != StorageType.None)
							{
								try
								{
									list.Add(new GarbeRen.Revit.Models.PropertyModel(doc, param));
								}
								catch (Exception ex3)
								{
									ProjectData.SetProjectError(ex3);
									Logger.LogWarning(ex3);
									ProjectData.ClearProjectError();
								}
							}
						}
					}
				}
				catch (Exception ex4)
				{
					ProjectData.SetProjectError(ex4);
					Logger.LogWarning(ex4);
					ProjectData.ClearProjectError();
				}
			}
			return list;
		}

		/// <summary>
		/// Only ElementId parameters yield results, and every failure is logged rather than thrown.
		/// If the current value is a NestedFamilyTypeReference, the result is the family's allowed
		/// values for this parameter. If the value is another element, the result is that element
		/// plus similar elements. If the parameter is unset, a sample element that has it set
		/// provides a value to start from. If no element in the document has it set, the result is
		/// every element and type.
		/// </summary>
		public static List<Element> GetParameterElementValues(Document doc, Parameter param)
		{
			Logger.LogDebug(string.Format("{0}.{1}", "ProjectTools", "GetParameterElementValues"));
			List<Element> list = new List<Element>();
			try
			{
				if (param.StorageType == StorageType.ElementId)
				{
					ElementId elementId = param.AsElementId();
					if (elementId != null && elementId != ElementId.InvalidElementId)
					{
						Element element = doc.GetElement(elementId);
						if (element != null && doc.GetElement(elementId).GetType() == typeof(NestedFamilyTypeReference))
						{
							try
							{
								// The allowed values come from the family of the instance that
								// owns the parameter. A non-FamilyInstance owner leaves the list
								// empty.
								FamilyInstance fInst = param.Element as FamilyInstance;
								if (fInst != null)
								{
									FamilySymbol fSym = doc.GetElement(fInst.GetTypeId()) as FamilySymbol;
									if (fSym != null && fSym.Family != null)
									{
										Family fam = fSym.Family;
										foreach (ElementId elemId in fam.GetFamilyTypeParameterValues(param.Id))
										{
											Element tmpElem = doc.GetElement(elemId);
											if (tmpElem != null)
												list.Add(tmpElem);
										}
									}
								}
							}
							catch (Exception ex)
							{
								ProjectData.SetProjectError(ex);
								Logger.LogWarning(ex);
								ProjectData.ClearProjectError();
							}
						}
						else if (element != null)
						{
							try
							{
								list = GetSimilarValues(doc, element, true);
							}
							catch (Exception ex)
							{
								ProjectData.SetProjectError(ex);
								Logger.LogWarning(ex);
								ProjectData.ClearProjectError();
							}
						}
					}
					else
					{
						try
						{
							// The rule keeps elements whose value for this parameter is
							// numerically greater than InvalidElementId, which acts as a test that
							// the value is set.
							ParameterValueProvider pvp = new ParameterValueProvider(new ElementId(param.Id.Value));
							FilterNumericGreater evaluator = new FilterNumericGreater();
							FilterElementIdRule rule = new FilterElementIdRule(pvp, evaluator, ElementId.InvalidElementId);
							ElementParameterFilter filter = new ElementParameterFilter(rule);
							FilteredElementCollector collector = new FilteredElementCollector(doc).WherePasses(filter);
							if (collector.Count<Element>() > 0)
							{
								// Negative ids are built-in parameters; a shared or project parameter
								// is found among the sample's parameters by its id.
								Element tmpSample = collector.ElementAtOrDefault(0);
								Parameter tmpParam = param.Id.Value < 0 ? tmpSample.get_Parameter((BuiltInParameter)param.Id.Value) : tmpSample.Parameters.Cast<Parameter>().FirstOrDefault(p => p.Id.Value == param.Id.Value);
								if (tmpParam != null)
								{
									// If the sample's value does not resolve to an element, the
									// list stays empty instead of falling back to the whole
									// document.
									Element tmpElement = doc.GetElement(tmpParam.AsElementId());
									if (tmpElement != null)
									{
										try
										{
											list = GetSimilarValues(doc, tmpElement, true);
										}
										catch (Exception ex)
										{
											ProjectData.SetProjectError(ex);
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
									// No element anywhere has this parameter set, so every element
									// and type becomes a candidate.
									list = GetAllElementsAndTypes(doc);
								}
								catch (Exception ex)
								{
									ProjectData.SetProjectError(ex);
									Logger.LogWarning(ex);
									ProjectData.ClearProjectError();
								}
							}
						}
						catch (Exception ex)
						{
							ProjectData.SetProjectError(ex);
							Logger.LogWarning(ex);
							ProjectData.ClearProjectError();
						}
					}
				}
			}
			catch (Exception ex)
			{
				ProjectData.SetProjectError(ex);
				Logger.LogWarning(ex);
				ProjectData.ClearProjectError();
			}
			return list;
		}

		/// <summary>
		/// Chooses the candidate set from the kind of the sample. A type with similar types gives
		/// those types. An element with a category gives same-category instances or types. A line
		/// graphics style gives the line styles, and another Element subclass gives all elements of
		/// that exact class. A plain Element gives the whole document. IncludeSample decides
		/// whether the sample itself stays in the first, second and fourth cases.
		/// </summary>
		private static List<Element> GetSimilarValues(Document doc, Element Elem, bool IncludeSample = false)
		{
			Logger.LogDebug(string.Format("{0}.{1}", "ProjectTools", "GetSimilarValues"));
			List<Element> list = new();
			ElementType tmpType = Elem as ElementType;

			// If the Element is a type and, there are similar types in the document
			if (tmpType != null && tmpType.GetSimilarTypes().Count > 0)
			{
				// Get the list of passed in element type (Sample Type)
				foreach (var elemId in tmpType.GetSimilarTypes())
				{
					// Ids are compared by value. Passing IncludeSample as true keeps every similar
					// type, the sample included.
					if (elemId.Value != Elem.Id.Value || IncludeSample)
						list.Add(doc.GetElement(elemId));
				}
				// The types are ordered by family name, then by type name. For example, ("Door",
				// "B") sorts before ("Window", "A").
				var similarTypes = list.Select(tmpElemType => (ElementType)tmpElemType)
									   .OrderBy(tmpElemType => tmpElemType.FamilyName)
									   .ThenBy(tmpElemType => tmpElemType.Name);
				list = new List<Element>(similarTypes);
			}
			else if (Elem.Category != null)
			{
				FilteredElementCollector collector = new(doc);
				// The category id is cast to BuiltInCategory. A type sample collects the
				// category's types, and an instance sample collects its instances. A type with no
				// similar types also arrives here.
				collector = collector.OfCategory((BuiltInCategory)Elem.Category.Id.Value);
				if (tmpType == null)
					collector = collector.WhereElementIsNotElementType();
				else
				{
					collector = collector.WhereElementIsElementType();
				}
				foreach (Element tmpElem in collector)
				{
					if (tmpElem.Id.Value != Elem.Id.Value || IncludeSample)
						list.Add(tmpElem);
				}
				var similarInstances = list.OrderBy(tmpElem => tmpElem.Name);
				list = new List<Element>(similarInstances);
			}
			else
			{
				// Only graphics styles whose category parent has this fixed id are treated as line
				// styles. IncludeSample is ignored in this case, and the first entry with the
				// sample's id is removed.
				if (Elem is GraphicsStyle && (Elem as GraphicsStyle).GraphicsStyleCategory.Parent.Id.Value == -2000051L)
				{
					list = GetLineStyles(doc);
					List<Element> list2 = (from tmpElem in list
										   where tmpElem.Id.Value == Elem.Id.Value
										   select tmpElem).ToList();
					if (list2.Count > 0)
						list.Remove(list2[0]);
				}
				else if (!Elem.GetType().Equals(typeof(Element)))
				{
					FilteredElementCollector collector = new FilteredElementCollector(doc).OfClass(Elem.GetType());
					foreach (Element tmpElem in collector)
					{
						if (tmpElem.Id.Value != Elem.Id.Value || IncludeSample)
							list.Add(tmpElem);
					}
					var similarInstances = list.OrderBy(tmpElem => tmpElem.Name);
					list = new List<Element>(similarInstances);
				}
				else
				{
					// With no category or specific class to narrow the search, the candidates are
					// the document's full element or type list.
					if (tmpType != null)
					{
						list = GetAllElementTypes(doc);
					}
					else
					{
						list = GetAllElements(doc);
					}
				}
			}
			return list;
		}

		/// <summary>
		/// Concatenates all element types followed by all elements, without sorting or removing
		/// duplicates.
		/// </summary>
		public static List<Element> GetAllElementsAndTypes(Document doc)
		{
			Logger.LogDebug(string.Format("{0}.{1}", "ProjectTools", "GetAllElementsAndTypes"));
			List<Element> list = new List<Element>();
			foreach (Element elem in GetAllElementTypes(doc))
			{
				list.Add(elem);
			}
			foreach (Element elem in GetAllElements(doc))
			{
				list.Add(elem);
			}
			return list;
		}
	}
}
