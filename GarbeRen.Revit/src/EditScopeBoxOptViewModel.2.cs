/*
 * Compares an edited scope box option with its original copy, validates it, and keeps each
 * condition's reference planes and From and To points in step with the model.
 * EvaluateScopeBoxChanges returns a dirty flag, a valid flag and error text. It first decides
 * whether anything changed by comparing conditions in pairs, then checks rules against the lspec
 * file, then checks that planes are set, and stops at the first failure.
 * ValidateAndUpdateScopeBoxCondition edits one condition in place: it clears plane pairs that are
 * deleted or do not intersect, refreshes the stored intersection points, and reports whether it
 * changed anything.
 */
using GarbeRen.Common.Models;
using Autodesk.Revit.DB;
using System.Collections.Generic;
using Microsoft.VisualBasic;
using System.Runtime.CompilerServices;
using Microsoft.VisualBasic.CompilerServices;

namespace GarbeRen.Revit
{
	public class EditScopeBoxOptViewModel
	{
		/// <summary>
		/// A result that is not dirty is always valid, because both early exits skip validation; a
		/// dirty result carries the first error found, with rule errors checked before plane
		/// errors.
		/// </summary>
		public static (bool IsDirty, bool IsValid, string ErrorMessage) EvaluateScopeBoxChanges(
		  GarbeRen.Revit.Models.ScopeBoxOpt currentOpt,
		  GarbeRen.Revit.Models.ScopeBoxOpt originalOpt,
		  string lspecFile)
		{
			// An empty edited list is treated as unchanged when the original holds just one
			// condition with a null or empty rule; for example, 0 current conditions against 1
			// blank original condition returns not dirty and valid.
			if (currentOpt.Conditions.Count < 1
				 && originalOpt.Conditions.Count == 1
				 && string.IsNullOrEmpty(originalOpt.Conditions[0].Rule))
			{
				return (false, true, ""); // Fast exit for default condition
			}

			bool isDirty = true;

			// Only lists of equal length are compared, pair by pair and in order. A different
			// count leaves isDirty true and goes straight to validation, and the same conditions
			// in a new order also count as a change.
			if (currentOpt.Conditions.Count == originalOpt.Conditions.Count)
			{
				isDirty = false;
				for (int i = 0; i < currentOpt.Conditions.Count; i++)
				{
					if (!AreConditionsEqual(currentOpt.Conditions[i], originalOpt.Conditions[i]))
					{
						isDirty = true;
						break;
					}
				}

				if (!isDirty)
				{
					return (false, true, ""); // Fast exit if no changes
				}
			}

			// Validation Step: Rule
			string errorMessage = "";
			if (!ValidateRules(currentOpt.Conditions, lspecFile, ref errorMessage))
			{
				return (isDirty, false, errorMessage);
			}

			// Validation Step: Planes
			if (!AreAllPlanesValid(currentOpt.Conditions))
			{
				return (isDirty, false, "'From' and 'To' Planes must be set.");
			}

			return (isDirty, true, ""); // All checks passed
		}

		private static bool ValidateRules(IEnumerable<GarbeRen.Revit.Models.ScopeBoxOptCond> conditions, string lspecFile, ref string errorMessage)
		{
			// Conditions are checked in list order, and checking stops at the first one whose rule
			// is empty or fails parsing against the lspec file, so only one message is reported.
			foreach (var c in conditions)
			{
				if (!IsRuleValid(c))
				{
					errorMessage = "'Rule' cannot be empty.";
					return false;
				}

				string ruleError = GetRuleErrorMessage(lspecFile, c);
				if (!string.IsNullOrEmpty(ruleError))
				{
					errorMessage = ruleError;
					return false;
				}
			}

			errorMessage = "";
			return true;
		}

		private static bool AreConditionsEqual(GarbeRen.Revit.Models.ScopeBoxOptCond a, GarbeRen.Revit.Models.ScopeBoxOptCond b)
		{
			// Two conditions match only when the rules and all four planes match; planes are
			// compared by slot, so swapping FromPlane1 and FromPlane2 counts as a change.
			if (!AreRulesEqual(a, b)) return false;
			if (!ArePlanesEqual(a.FromPlane1, b.FromPlane1)) return false;
			if (!ArePlanesEqual(a.FromPlane2, b.FromPlane2)) return false;
			if (!ArePlanesEqual(a.ToPlane1, b.ToPlane1)) return false;
			if (!ArePlanesEqual(a.ToPlane2, b.ToPlane2)) return false;

			return true;
		}

		private static bool AreRulesEqual(GarbeRen.Revit.Models.ScopeBoxOptCond a, GarbeRen.Revit.Models.ScopeBoxOptCond b)
		{
			// Case and surrounding spaces are ignored, so " ABC " and "abc" are equal. Both Rule
			// values must be non-null, because ToLower is called on each.
			return Operators.CompareString(a.Rule.ToLower().Trim(), b.Rule.ToLower().Trim(), false) == 0;
		}

		private static bool ArePlanesEqual(object a, object b)
		{
			if (a == null && b == null) return true; // Both are null, considered equal
			if (a == null || b == null) return false; // One is null, the other is not

			// The planes are read through late binding, so any object with IsValidObject and Id
			// properties works here. Both must report valid, or the pair counts as different, even
			// when both are invalid.
			object validObjectA = NewLateBinding.LateGet(a, null, "IsValidObject", new object[0], null, null, null);
			object validObjectB = NewLateBinding.LateGet(b, null, "IsValidObject", new object[0], null, null, null);

			// Check if either one is invalid
			if (Conversions.ToBoolean(Operators.NotObject(validObjectA)) || Conversions.ToBoolean(Operators.NotObject(validObjectB)))
			{
				return false; // One is invalid, so not equal
			}

			// Both are valid, compare their Ids
			return NewLateBinding.LateGet(a, null, "Id", new object[0], null, null, null).Equals(NewLateBinding.LateGet(b, null, "Id", new object[0], null, null, null));
		}

		private static bool AreAllPlanesValid(IList<GarbeRen.Revit.Models.ScopeBoxOptCond> conditions)
		{
			int count = 0;
			foreach (var c in conditions)
			{
				count += 1;
				// A list holding exactly one condition with neither plane pair set is accepted,
				// matching the blank default condition; with two or more conditions, every
				// condition needs both pairs set.
				if (count == 1 && conditions.Count == 1 && !c.FromPlanesSet && !c.ToPlanesSet)
					continue; // Skip initial condition

				if (!c.FromPlanesSet || !c.ToPlanesSet)
					return false;
			}
			return true;
		}

		private static bool IsRuleValid(GarbeRen.Revit.Models.ScopeBoxOptCond sboc)
		{
			return !string.IsNullOrEmpty(sboc.Rule);
		}

		private static string GetRuleErrorMessage(string lspecFile, GarbeRen.Revit.Models.ScopeBoxOptCond sboc)
		{
			var optRule = new OptRule(lspecFile, sboc.Rule);
			var invalidRule = optRule.ValidRule(lspecFile);

			if (invalidRule != null)
			{
				return "Rule error near ' " + invalidRule.DisplayText + " '";
			}
			return "";
		}
		/// <summary>
		/// The order of steps matters: invalid planes are cleared first so that the intersection
		/// steps only see live planes, and the equality check runs only after both points are
		/// computed.
		/// </summary>
		public static bool ValidateAndUpdateScopeBoxCondition(GarbeRen.Revit.Models.ScopeBoxOptCond sboc, View activeView)
		{
			bool hasChanges = false;

			// Check if any planes are invalid
			if (IsFromPlanesInvalid(sboc))
			{
				ResetFromPlanes(sboc);
				hasChanges = true;
			}
			if (IsToPlanesInvalid(sboc))
			{
				ResetToPlanes(sboc);
				hasChanges = true;
			}

			// Compute new From and To points
			XYZ xyzFromTmp = null;
			XYZ xyzToTmp = null;

			if (AreFromPlanesValid(sboc))
			{
				// The From point is where the lines of FromPlane1 and FromPlane2 meet; a null
				// result means they do not intersect, and the whole From pair is cleared.
				xyzFromTmp = ProjectTools.GetIntersect(
					 ProjectTools.GetLineFromRefPlane(sboc.FromPlane1),
					 ProjectTools.GetLineFromRefPlane(sboc.FromPlane2)
				);
				if (xyzFromTmp == null)
				{
					ResetFromPlanes(sboc);
					hasChanges = true;
				}
			}

			if (AreToPlanesValid(sboc))
			{
				xyzToTmp = ProjectTools.GetIntersect(
					 ProjectTools.GetLineFromRefPlane(sboc.ToPlane1),
					 ProjectTools.GetLineFromRefPlane(sboc.ToPlane2)
				);
				if (xyzToTmp == null)
				{
					ResetToPlanes(sboc);
					hasChanges = true;
				}
			}

			// If From and To points are equal, reset planes
			if (AreFromAndToPointsEqual(xyzFromTmp, xyzToTmp))
			{
				// When the two computed points coincide by their ToString text, both pairs are
				// cleared, not just one.
				ResetFromPlanes(sboc);
				ResetToPlanes(sboc);
				hasChanges = true;
			}

			// If From point moved, update it
			if (HasFromPointMoved(xyzFromTmp, sboc.xyzFrom))
			{
				sboc.xyzFrom = xyzFromTmp;
				hasChanges = true;
			}

			// If To point moved, update it
			if (HasToPointMoved(xyzToTmp, sboc.xyzTo))
			{
				sboc.xyzTo = xyzToTmp;
				hasChanges = true;
			}

			return hasChanges;
		}
		private static bool IsFromPlanesInvalid(GarbeRen.Revit.Models.ScopeBoxOptCond sboc)
		{
			return (sboc.FromPlane1 != null && !sboc.FromPlane1.IsValidObject) ||
					 (sboc.FromPlane2 != null && !sboc.FromPlane2.IsValidObject);
		}
		private static bool IsToPlanesInvalid(GarbeRen.Revit.Models.ScopeBoxOptCond sboc)
		{
			return (sboc.ToPlane1 != null && !sboc.ToPlane1.IsValidObject) ||
					 (sboc.ToPlane2 != null && !sboc.ToPlane2.IsValidObject);
		}
		private static void ResetFromPlanes(GarbeRen.Revit.Models.ScopeBoxOptCond sboc)
		{
			sboc.FromPlane1 = null;
			sboc.FromPlane2 = null;
			sboc.FromPlanesSet = false;
			sboc.xyzFrom = null;
		}
		private static void ResetToPlanes(GarbeRen.Revit.Models.ScopeBoxOptCond sboc)
		{
			sboc.ToPlane1 = null;
			sboc.ToPlane2 = null;
			sboc.ToPlanesSet = false;
			sboc.xyzTo = null;
		}
		private static bool AreFromPlanesValid(GarbeRen.Revit.Models.ScopeBoxOptCond sboc)
		{
			return (sboc.FromPlane1 != null && sboc.FromPlane1.IsValidObject &&
					  sboc.FromPlane2 != null && sboc.FromPlane2.IsValidObject);
		}
		private static bool AreToPlanesValid(GarbeRen.Revit.Models.ScopeBoxOptCond sboc)
		{
			return (sboc.ToPlane1 != null && sboc.ToPlane1.IsValidObject &&
					  sboc.ToPlane2 != null && sboc.ToPlane2.IsValidObject);
		}
		private static bool AreFromAndToPointsEqual(XYZ xyzFromTmp, XYZ xyzToTmp)
		{
			// Equality here is exact equality of the ToString text, so points that differ only
			// beyond the digits that text shows count as equal; a null point never matches.
			return xyzFromTmp != null && xyzToTmp != null && Operators.CompareString(xyzFromTmp.ToString(), xyzToTmp.ToString(), false) == 0;
		}
		private static bool HasFromPointMoved(XYZ xyzFromTmp, XYZ xyzFrom)
		{
			// A missing stored point is compared as the origin, so a stored null with a computed
			// (0,0,0) counts as unmoved and the stored value stays null; a null computed point
			// never counts as moved.
			return xyzFromTmp != null && Operators.CompareString(xyzFromTmp.ToString(), (xyzFrom ?? new XYZ()).ToString(), false) != 0;
		}
		private static bool HasToPointMoved(XYZ xyzToTmp, XYZ xyzTo)
		{
			// Same rule as HasFromPointMoved, applied to the To point.
			return xyzToTmp != null && Operators.CompareString(xyzToTmp.ToString(), (xyzTo ?? new XYZ()).ToString(), false) != 0;
		}

	}


}
