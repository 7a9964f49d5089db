/*
 * Checks edits to a scope-box option's conditions and keeps each condition's reference planes and
 * crossing points consistent with the model. EvaluateScopeBoxChanges compares the edited option
 * with the original condition by condition, and if anything changed it checks rules, then planes,
 * returning a dirty flag, a validity flag and a message. ValidateAndUpdateScopeBoxCondition
 * changes a single condition in place: it clears plane pairs whose elements are gone or do not
 * intersect, clears both pairs when their crossings coincide, and stores crossing points that
 * moved. All members are static and the class keeps no state.
 */
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;
using GarbeRen.Common;
using GarbeRen.Common.Models;
using GarbeRen.Revit.Models;
using Newtonsoft.Json;
using System;
using System.Collections.Generic;
using System.Windows;
using System.Windows.Controls;

namespace GarbeRen.Revit
{
    public class EditScopeBoxOptViewModel
    {
        public EditScopeBoxOptViewModel() { }

        public static (bool dirty, bool isValid, string? errorMessage) EvaluateScopeBoxChanges(
            ScopeBoxOpt currentOpt, ScopeBoxOpt originalOpt, string lspecFile)
        {
            // An empty current list counts as unchanged and valid when the original held only one
            // condition with an empty rule. The Count == 1 test runs before Conditions[0] is read,
            // so the index is never out of range.
            if (currentOpt.Conditions.Count < 1 && originalOpt.Conditions.Count == 1 && string.IsNullOrEmpty(originalOpt.Conditions[0].Rule))
            {
                return (false, true, "");
            }

            // When the counts differ, dirty stays true, the pairwise comparison is skipped and
            // validation runs.
            var dirty = true;
            if (currentOpt.Conditions.Count == originalOpt.Conditions.Count)
            {
                dirty = false;
                // Conditions are compared by position, so reordering the same conditions counts as
                // a change.
                for (int i = 0; i < currentOpt.Conditions.Count; i++)
                {
                    if (!AreConditionsEqual(currentOpt.Conditions[i], originalOpt.Conditions[i]))
                    {
                        dirty = true;
                        break;
                    }
                }

                // Unchanged options return valid without validation, so an original with a bad
                // rule is reported only once it is edited.
                if (!dirty)
                {
                    // No changes detected
                    return (false, true, "");
                }
            }

            string errorMessage = "";
            // Errors are reported in a fixed order: an empty rule, then a rule parse error, then
            // unset planes.
            if (!ValidateRules(currentOpt.Conditions, lspecFile, ref errorMessage))
            {
                return (dirty, false, errorMessage);
            }

            if (!AreAllPlanesValid(currentOpt.Conditions))
            {
                return (dirty, false, "'From' and 'To' Planes must be set.");
            }

            return (dirty, true, "");
        }

        /// <summary>
        /// Stops at the first failing condition, so errorMessage describes only that one, and an
        /// empty rule is reported before any parse is attempted.
        /// </summary>
        private static bool ValidateRules(IEnumerable<ScopeBoxOptCond> conditions, string lspecFile, ref string errorMessage)
        {
            foreach (var condition in conditions)
            {
                if (!IsRuleValid(condition))
                {
                    errorMessage = "'Rule' cannot be empty.";
                    return false;
                }

                string ruleErrorMessage = GetRuleErrorMessage(lspecFile, condition);
                if (!string.IsNullOrEmpty(ruleErrorMessage))
                {
                    errorMessage = ruleErrorMessage;
                    return false;
                }
            }
            errorMessage = "";
            return true;
        }

        private static bool AreConditionsEqual(ScopeBoxOptCond a, ScopeBoxOptCond b)
        {
            if (!AreRulesEqual(a, b)) return false;
            if (!ArePlanesEqual(a.FromPlane1, b.FromPlane1)) return false;
            if (!ArePlanesEqual(a.FromPlane2, b.FromPlane2)) return false;
            if (!ArePlanesEqual(a.ToPlane1, b.ToPlane1)) return false;
            if (!ArePlanesEqual(a.ToPlane2, b.ToPlane2)) return false;
            return true;
        }

        private static bool AreRulesEqual(ScopeBoxOptCond a, ScopeBoxOptCond b)
        {
            // Ignores case and surrounding whitespace, so " Abc" equals "abc".
            return (a.Rule.ToLower().Trim() == b.Rule.ToLower().Trim());
        }

        /// <summary>
        /// The dynamic parameters resolve IsValidObject and Id at run time. Two nulls match; a
        /// plane whose element is no longer valid never matches, not even itself; otherwise the
        /// element Ids decide.
        /// </summary>
        private static bool ArePlanesEqual(dynamic a, dynamic b)
        {
            if (a == null && b == null) return true;
            if (a == null || b == null) return false;

            if (!a.IsValidObject || !b.IsValidObject) return false;

            return a.Id.Equals(b.Id);
        }

        /// <summary>
        /// A single condition with neither pair set passes, as the placeholder case does; with two
        /// or more conditions, each one must have both FromPlanesSet and ToPlanesSet.
        /// </summary>
        private static bool AreAllPlanesValid(IList<ScopeBoxOptCond> conditions)
        {
            int cnt = 0;
            foreach (var obj in conditions)
            {
                cnt += 1;
                // cnt == 1 together with Count == 1 picks out only the sole item of a one-item
                // list.
                if (cnt == 1 && conditions.Count == 1 && !obj.FromPlanesSet && !obj.ToPlanesSet)
                {
                    continue;
                }
                if (!obj.FromPlanesSet || !obj.ToPlanesSet)
                {
                    return false;
                }
            }
            return true;
        }

        private static bool IsRuleValid(ScopeBoxOptCond sboc)
        {
            return !string.IsNullOrEmpty(sboc.Rule);
        }

        private static string? GetRuleErrorMessage(string lspecFile, ScopeBoxOptCond sboc)
        {
            // Parses the rule against the lspec file; ValidRule returns the first part that fails,
            // or null when the whole rule parses.
            OptRule pOptRule = new OptRule(lspecFile, sboc.Rule);
            RulePart? firstErrorPart = pOptRule.ValidRule(lspecFile);
            if (firstErrorPart is not null)
            {
                return "Rule error near ' " + firstErrorPart.DisplayText + " '";
            }
            return "";
        }

        /// <summary>
        /// Order matters: invalid planes are reset before any intersection is computed, so deleted
        /// elements never reach GetLineFromRefPlane. The return value is true whenever any field of
        /// sboc was changed.
        /// </summary>
        public static bool ValidateAndUpdateScopeBoxCondition(ScopeBoxOptCond sboc, View activeView)
        {
            bool dirty = false;

            // Validate 'From' planes
            if (IsFromPlanesInvalid(sboc))
            {
                ResetFromPlanes(sboc);
                dirty = true;
            }

            // Validate 'To' planes
            if (IsToPlanesInvalid(sboc))
            {
                ResetToPlanes(sboc);
                dirty = true;
            }

            // These stay null when a pair is incomplete or does not intersect, and a null turns
            // off the equality and move checks below.
            XYZ? xyzFromTmp = null;
            XYZ? xyzToTmp = null;

            // Calculate 'From' intersection
            if (AreFromPlanesValid(sboc))
            {
                xyzFromTmp = ProjectTools.GetIntersect(ProjectTools.GetLineFromRefPlane(sboc.FromPlane1), ProjectTools.GetLineFromRefPlane(sboc.FromPlane2));
                if (xyzFromTmp == null)
                {
                    ResetFromPlanes(sboc);
                    dirty = true;
                }
            }

            // Calculate 'To' intersection
            if (AreToPlanesValid(sboc))
            {
                xyzToTmp = ProjectTools.GetIntersect(ProjectTools.GetLineFromRefPlane(sboc.ToPlane1), ProjectTools.GetLineFromRefPlane(sboc.ToPlane2));
                if (xyzToTmp == null)
                {
                    ResetToPlanes(sboc);
                    dirty = true;
                }
            }

            // If 'From' and 'To' crosses are the same
            if (AreFromAndToPointsEqual(xyzFromTmp, xyzToTmp))
            {
                ResetFromPlanes(sboc);
                ResetToPlanes(sboc);
                dirty = true;
            }

            // Update the crosses moved
            if (HasFromPointMoved(xyzFromTmp, sboc.xyzFrom))
            {
                sboc.xyzFrom = xyzFromTmp;
                dirty = true;
            }

            if (HasToPointMoved(xyzToTmp, sboc.xyzTo))
            {
                sboc.xyzTo = xyzToTmp;
                dirty = true;
            }

            return dirty;
        }

        // Helper Methods

        private static bool IsFromPlanesInvalid(ScopeBoxOptCond sboc)
        {
            // Counts only planes that are set but whose element is no longer valid; a null plane
            // is not invalid here.
            return (sboc.FromPlane1 != null && !sboc.FromPlane1.IsValidObject) || (sboc.FromPlane2 != null && !sboc.FromPlane2.IsValidObject);
        }

        private static bool IsToPlanesInvalid(ScopeBoxOptCond sboc)
        {
            return (sboc.ToPlane1 != null && !sboc.ToPlane1.IsValidObject) || (sboc.ToPlane2 != null && !sboc.ToPlane2.IsValidObject);
        }

        private static void ResetFromPlanes(ScopeBoxOptCond sboc)
        {
            sboc.FromPlane1 = null;
            sboc.FromPlane2 = null;
            sboc.FromPlanesSet = false;
            sboc.xyzFrom = null;
        }

        private static void ResetToPlanes(ScopeBoxOptCond sboc)
        {
            sboc.ToPlane1 = null;
            sboc.ToPlane2 = null;
            sboc.ToPlanesSet = false;
            sboc.xyzTo = null;
        }

        private static bool AreFromPlanesValid(ScopeBoxOptCond sboc)
        {
            // Needs both planes present and valid; with only one set, no crossing is computed and
            // the stored point is left as it is.
            return sboc.FromPlane1 != null && sboc.FromPlane1.IsValidObject && sboc.FromPlane2 != null && sboc.FromPlane2.IsValidObject;
        }

        private static bool AreToPlanesValid(ScopeBoxOptCond sboc)
        {
            return sboc.ToPlane1 != null && sboc.ToPlane1.IsValidObject && sboc.ToPlane2 != null && sboc.ToPlane2.IsValidObject;
        }

        private static bool AreFromAndToPointsEqual(XYZ? xyzFromTmp, XYZ? xyzToTmp)
        {
            // Compares the points through their ToString text, so equality follows that text's
            // formatting, not exact coordinates or a tolerance.
            return xyzFromTmp != null && xyzToTmp != null && xyzFromTmp.ToString() == xyzToTmp.ToString();
        }

        private static bool HasFromPointMoved(XYZ? xyzFromTmp, XYZ? xyzFrom)
        {
            // A missing stored point is compared as the origin (new XYZ() is 0,0,0), so a first
            // crossing computed exactly at the origin is not recorded.
            return xyzFromTmp != null && xyzFromTmp.ToString() != (xyzFrom ?? new XYZ()).ToString();
        }

        private static bool HasToPointMoved(XYZ? xyzToTmp, XYZ? xyzTo)
        {
            return xyzToTmp != null && xyzToTmp.ToString() != (xyzTo ?? new XYZ()).ToString();
        }
    }
}
