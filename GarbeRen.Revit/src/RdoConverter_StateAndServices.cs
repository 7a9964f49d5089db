/*
 * Holds the inputs and per-option copy lists for a conversion, along with Revit helpers used while
 * it runs. A failures preprocessor deletes warnings and either resolves errors or deletes the
 * elements that cause them. Two reference plane ids are kept in an extensible storage entity on
 * the project information element: SaveToPlanes writes that entity and LoadToPlanes reads it back.
 * Scope box helpers read ScopeBoxOption entities to find a box already tagged with the conversion
 * code, or to skip tagged boxes when picking a template. They also compute a union bounding box
 * and bind a reference plane to a scope box.
 */
using Autodesk.Revit.DB;
using Autodesk.Revit.DB.ExtensibleStorage;
using GarbeRen.DataIsolation.DTOs;
using GarbeRen.DataIsolation.Interfaces;
using System;
using System.Collections.Generic;
using System.Linq;

namespace GarbeRen.Revit
{
	// ═══════════════════════════════════════════════════════════════════
	//  ConversionInputs
	// ═══════════════════════════════════════════════════════════════════

	public class ConversionInputs
	{
		public Document Doc { get; set; }
		public Document DestDoc { get; set; }
		public DesignOption TargetOption { get; set; }
		public ReferencePlane ToPlane1 { get; set; }
		public ReferencePlane ToPlane2 { get; set; }
		public string DisplayName { get; set; }
		public string SafeName { get; set; }
		public string TargetOptionName { get; set; }
		public int SetIndex { get; set; }
		public int OptionIndex { get; set; }
		public bool DeleteOriginals { get; set; }
		public string ExpectedCode { get; set; }
		public Action<string, int> StepCallback { get; set; }
		public bool IsLastOption { get; set; }
		public double MasterOriginX { get; set; }
		public bool IsFacadeSource { get; set; }
		public Dictionary<string, ElementId> RenamedViewMap { get; set; }
		public bool IncludeMMForThisOption { get; set; }
		public string FacadeWinningPrefix { get; set; }
		public double OptionGapFt { get; set; }
		public double FileGapFt { get; set; }
		public HashSet<ElementId> ElevViewsAlreadyPopulated { get; set; }
		public RdoConvertResult Result { get; set; }
	}

	// ═══════════════════════════════════════════════════════════════════
	//  CopyState
	// ═══════════════════════════════════════════════════════════════════

	public class CopyState
	{
		/// <summary>
		/// Both lists start empty rather than null, so callers can append ids without checking
		/// first.
		/// </summary>
		public List<ElementId> CopiedModelIds { get; set; } = new List<ElementId>();
		public List<ElementId> CopiedMMIds { get; set; } = new List<ElementId>();
	}

	// ═══════════════════════════════════════════════════════════════════
	//  RdoSuppressWarningsPreprocessor
	// ═══════════════════════════════════════════════════════════════════

	internal class RdoSuppressWarningsPreprocessor : IFailuresPreprocessor
	{
		public RdoSuppressWarningsPreprocessor()
		{
		}

		/// <summary>
		/// Visits every failure message in order. Warnings are deleted. Errors are first given
		/// their resolution and otherwise have their failing elements deleted. Messages of any
		/// other severity are left untouched.
		/// </summary>
		public FailureProcessingResult PreprocessFailures(FailuresAccessor failuresAccessor)
		{
			Logger.LogDebug("RdoSuppressWarningsPreprocessor.PreprocessFailures", null);

			IList<FailureMessageAccessor> failures = failuresAccessor.GetFailureMessages();
			foreach (FailureMessageAccessor failure in failures)
			{
				FailureSeverity severity = failure.GetSeverity();
				switch (severity)
				{
					case FailureSeverity.Warning:
						failuresAccessor.DeleteWarning(failure);
						break;

					case FailureSeverity.Error:
						// Try fix resolution first, then delete
						if (failure.HasResolutions())
						{
							try
							{
								// A successful resolve leaves only the switch, so the loop goes on
								// to the next message.
								failuresAccessor.ResolveFailure(failure);
								break;
							}
							catch (Exception ex)
							{
								// A resolve that throws falls through to deleting the failing
								// elements instead.
								Logger.LogInfo($"RdoConverterService: ResolveFailure failed — {ex.Message}");
							}
						}

						// No usable resolution — delete the failing elements
						ICollection<ElementId> failingIds = failure.GetFailingElementIds();
						if (failingIds != null && failingIds.Count > 0)
						{
							try
							{
								// As with the resolve, this break exits only the switch, and
								// processing continues with the remaining messages.
								failuresAccessor.DeleteElements(failingIds.ToList());
								break;
							}
							catch (Exception ex)
							{
								Logger.LogInfo($"RdoSuppressWarningsPreprocessor: DeleteElements failed — {ex.Message}");
							}
						}
						// Reached when an error had no resolution that worked and no elements that
						// could be deleted. The method returns at once, so any later messages in
						// the list are not visited.
						return FailureProcessingResult.ProceedWithCommit;
				}
			}
			// Returned once every message has been handled without an early exit.
			return FailureProcessingResult.Continue;
		}
	}

	// ═══════════════════════════════════════════════════════════════════
	//  RdoReferencePlaneManager
	// ═══════════════════════════════════════════════════════════════════

	internal static class RdoReferencePlaneManager
	{
		/// <summary>
		/// These strings are the field names the settings schema entity is read and written with,
		/// so both methods must use the same pair.
		/// </summary>
		private const string FieldToPlane1Id = "ToPlane1Id";
		private const string FieldToPlane2Id = "ToPlane2Id";

		internal static void SaveToPlanes(Document doc, ReferencePlane plane1, ReferencePlane plane2)
		{
			Logger.LogDebug("RdoReferencePlaneManager.SaveToPlanes", null);

			// Without a project information element nothing is stored, and the method returns
			// silently.
			Element projInfo = doc.ProjectInformation;
			if (projInfo is null) return;

			SchemaDto schemaDto = SchemaProvider.RdoConverterSettingsSchema();
			IElementDao elemDao = ElementDaoFactory.Create(projInfo);

			// Any stored entity is removed first, and a new one is built below holding only the
			// current pair of ids.
			if (elemDao.GetEntity(schemaDto).IsValid())
			{
				elemDao.DeleteEntity(schemaDto);
			}

			IEntityDao entityDao = EntityDao.EntityDaoFactory.CreateFromSchema(schemaDto);
			// A null plane1 or plane2 throws a NullReferenceException here, before anything is
			// written.
			entityDao.Set<ElementId>(FieldToPlane1Id, plane1.Id);
			entityDao.Set<ElementId>(FieldToPlane2Id, plane2.Id);
			elemDao.SetEntity(entityDao);
		}

		/// <summary>
		/// Returns true only when both stored ids resolve to ReferencePlane elements in doc. Any
		/// exception is logged and reported as false.
		/// </summary>
		internal static bool LoadToPlanes(Document doc, ref ReferencePlane plane1, ref ReferencePlane plane2)
		{
			Logger.LogDebug("RdoReferencePlaneManager.LoadToPlanes", null);

			// Both outputs are cleared first, so most false returns leave them null.
			plane1 = null;
			plane2 = null;

			try
			{
				Element projInfo = doc.ProjectInformation;
				if (projInfo is null) return false;

				SchemaDto schemaDto = SchemaProvider.RdoConverterSettingsSchema();
				IElementDao elemDao = ElementDaoFactory.Create(projInfo);
				IEntityDao entityDao = elemDao.GetEntity(schemaDto);

				if (!entityDao.IsValid()) return false;

				ElementId id1 = entityDao.Get<ElementId>(FieldToPlane1Id);
				ElementId id2 = entityDao.Get<ElementId>(FieldToPlane2Id);

				if (id1 == null || id1 == ElementId.InvalidElementId) return false;
				if (id2 == null || id2 == ElementId.InvalidElementId) return false;

				plane1 = doc.GetElement(id1) as ReferencePlane;
				plane2 = doc.GetElement(id2) as ReferencePlane;

				// If only one id resolves to a plane, the result is false but that plane stays
				// assigned to its output.
				return plane1 != null && plane2 != null;
			}
			catch (Exception ex)
			{
				Logger.LogWarning($"RdoReferencePlaneManager.LoadToPlanes: {ex.Message}");
				return false;
			}
		}
	}

	// ═══════════════════════════════════════════════════════════════════
	//  RdoScopeBoxManager — Scope Box reassignment
	// ═══════════════════════════════════════════════════════════════════

	internal static partial class RdoScopeBoxManager
	{
		/// <summary>
		/// Check each scope box for a ScopeBoxOption EDS entity — if one of its
		/// conditions has a rule matching the conversion code, set AlreadyConverted
		/// and Result.ScopeBox.
		/// </summary>
		internal static RdoConvertResult CheckAlreadyConverted(Document doc, string expectedCode)
		{
			// Scope boxes are scanned in collector order and the first matching rule wins. An
			// empty or null code returns a fresh result without any scan.
			Logger.LogDebug("RdoScopeBoxManager.CheckAlreadyConverted", null);

			RdoConvertResult result = new RdoConvertResult();
			if (string.IsNullOrEmpty(expectedCode)) return result;

			try
			{
				SchemaDto soSchema = SchemaProvider.ScopeBoxOptionSchema();
				IList<Element> scopeBoxes = new FilteredElementCollector(doc)
					.OfCategory(BuiltInCategory.OST_VolumeOfInterest)
					.WhereElementIsNotElementType()
					.ToElements();

				foreach (Element sb in scopeBoxes)
				{
					try
					{
						IElementDao elemDao = ElementDaoFactory.Create(sb);
						IEntityDao entityDao = elemDao.GetEntity(soSchema);
						if (!entityDao.IsValid()) continue;

						// Conditions are stored as a list of sub-entities, each of which carries a
						// Rule string.
						IList<Entity> conditions = entityDao.Get<IList<Entity>>("Conditions");
						if (conditions is null) continue;

						foreach (Entity condition in conditions)
						{
							if (condition is null || !condition.IsValid()) continue;

							string rule = condition.Get<string>("Rule");
							// The comparison ignores case, so a rule of "ab12" matches an expected
							// code of "AB12".
							if (string.Equals(rule, expectedCode, StringComparison.OrdinalIgnoreCase))
							{
								result.AlreadyConverted = true;
								result.ScopeBox = sb;
								return result;
							}
						}
					}
					catch (Exception ex)
					{
						// An error on one scope box is logged at debug level and the scan moves on
						// to the next box.
						Logger.LogDebug($"RdoScopeBoxManager.CheckAlreadyConverted: Element {sb.Id.Value} — {ex.Message}", null);
					}
				}
			}
			catch (Exception ex)
			{
				Logger.LogWarning($"RdoScopeBoxManager.CheckAlreadyConverted: {ex.Message}");
			}

			return result;
		}

		/// <summary>
		/// Computes the union of the bounding boxes of the given elements.
		/// Returns null if none of them has a bounding box.
		/// </summary>
		internal static BoundingBoxXYZ ComputeUnionBoundingBox(Document doc, List<ElementId> elemIds)
		{
			// Missing elements and elements without a model bounding box are skipped. For example,
			// boxes (0,0,0)-(2,2,1) and (1,-1,0)-(3,1,4) give a union of (0,-1,0)-(3,2,4).
			Logger.LogDebug("RdoScopeBoxManager.ComputeUnionBoundingBox", null);

			// The extremes start at opposite limits, so the first box found sets every bound.
			double minX = double.MaxValue, minY = double.MaxValue, minZ = double.MaxValue;
			double maxX = double.MinValue, maxY = double.MinValue, maxZ = double.MinValue;
			bool hasAny = false;

			foreach (ElementId elemId in elemIds)
			{
				Element elem = doc.GetElement(elemId);
				if (elem is null) continue;

				BoundingBoxXYZ bb = elem.get_BoundingBox(null);
				if (bb is null) continue;

				hasAny = true;
				if (bb.Min.X < minX) minX = bb.Min.X;
				if (bb.Min.Y < minY) minY = bb.Min.Y;
				if (bb.Min.Z < minZ) minZ = bb.Min.Z;
				if (bb.Max.X > maxX) maxX = bb.Max.X;
				if (bb.Max.Y > maxY) maxY = bb.Max.Y;
				if (bb.Max.Z > maxZ) maxZ = bb.Max.Z;
			}

			if (!hasAny) return null;

			return new BoundingBoxXYZ
			{
				Min = new XYZ(minX, minY, minZ),
				Max = new XYZ(maxX, maxY, maxZ)
			};
		}

		/// <summary>
		/// Finds a suitable ScopeBox for the destination document by
		/// scanning all ScopeBox elements and selecting the one with the largest
		/// bounding box footprint, preferring those not yet tagged or excluded.
		/// </summary>
		internal static Element GetAnyScopeBox(Document doc, BoundingBoxXYZ requiredBb = null, HashSet<ElementId> excludeIds = null)
		{
			// Returns null only when the document has no scope boxes. Otherwise the choice is made
			// by plan area alone.
			Logger.LogDebug("RdoScopeBoxManager.GetAnyScopeBox", null);

			// Collect all ScopeBox elements
			FilteredElementCollector collector = new FilteredElementCollector(doc);
			List<Element> allScopeBoxes = collector
				.OfCategory(BuiltInCategory.OST_VolumeOfInterest)
				.WhereElementIsNotElementType()
				.ToElements().ToList();

			if (allScopeBoxes.Count == 0) return null;

			// Compile ONE schema DTO outside the loop
			SchemaDto soSchema = SchemaProvider.ScopeBoxOptionSchema();

			// Filter to ScopeBoxes without a ScopeBoxOption EDS entity and not in the exclusion set.
			HashSet<ElementId> excludeSnapshot = excludeIds;
			// A box whose schema check throws is still treated as eligible.
			List<Element> eligible = allScopeBoxes.Where(sb =>
			{
				if (excludeSnapshot != null && excludeSnapshot.Contains(sb.Id)) return false;
				try
				{
					IElementDao dao = ElementDaoFactory.Create(sb);
					if (dao.GetEntity(soSchema).IsValid()) return false;
				}
				catch (Exception ex)
				{
					Logger.LogDebug($"RdoScopeBoxManager.GetAnyScopeBox: Scope box {sb.Id.Value} schema check — {ex.Message}", null);
				}
				return true;
			}).ToList();

			// If no eligible ones, fall back to the first available
			if (eligible.Count == 0) eligible = allScopeBoxes;

			// Compare XY footprint area
			Element best = null;
			// Starting below zero lets a box with zero area still be chosen. For example, 100x50
			// (area 5000) loses to 80x80 (area 6400), and on equal areas the earlier box is kept.
			double bestArea = -1.0;
			foreach (Element sb in eligible)
			{
				BoundingBoxXYZ bb = sb.get_BoundingBox(null);
				if (bb is null) continue;
				double areaX = bb.Max.X - bb.Min.X;
				double areaY = bb.Max.Y - bb.Min.Y;
				double area = areaX * areaY;
				if (area > bestArea) { bestArea = area; best = sb; }
			}

			// If no eligible box has a bounding box, the first eligible box is returned.
			if (best is null) best = eligible.First();

			// Warn if caller provided a required bounding box and the selected scope box is too small.
			if (requiredBb != null && best != null)
			{
				// requiredBb only triggers a warning and never changes the box that is chosen.
				// Width and height are checked separately, in X and Y only.
				BoundingBoxXYZ selectedBb = best.get_BoundingBox(null);
				if (selectedBb != null)
				{
					double selW = selectedBb.Max.X - selectedBb.Min.X;
					double selH = selectedBb.Max.Y - selectedBb.Min.Y;
					double reqW = requiredBb.Max.X - requiredBb.Min.X;
					double reqH = requiredBb.Max.Y - requiredBb.Min.Y;
					if (selW < reqW || selH < reqH)
					{
						Logger.LogWarning($"RdoScopeBoxManager.GetAnyScopeBox: " +
							$"Largest available scope box template is {selW:F1}ft x {selH:F1}ft but " +
							$"geometry requires {reqW:F1}ft x {reqH:F1}ft. " +
							$"The Revit API cannot resize scope boxes — the template will be used as-is. " +
							$"Consider manually enlarging an existing scope box before running the converter.");
					}
				}
			}

			return best;
		}

		/// <summary>
		/// Sets the scope box parameter on a reference plane to
		/// the specified scope box.
		/// </summary>
		internal static void AssociatePlaneToScopeBox(ReferencePlane rp, ElementId scopeBoxId)
		{
			// Does nothing when the plane is null or the parameter is missing or read-only. A
			// failed Set is logged rather than thrown.
			Logger.LogDebug("RdoScopeBoxManager.AssociatePlaneToScopeBox", null);

			if (rp is null) return;

			// Scope box parameter of datum elements
			Parameter voiParam = rp.get_Parameter(BuiltInParameter.DATUM_VOLUME_OF_INTEREST);
			if (voiParam != null && !voiParam.IsReadOnly)
			{
				try
				{
					voiParam.Set(scopeBoxId);
				}
				catch (Exception ex)
				{
					Logger.LogWarning($"RdoScopeBoxManager.AssociatePlaneToScopeBox: {ex.Message}");
				}
			}
		}
	}
}
