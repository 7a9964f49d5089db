/*
 * Finds which facade prefix belongs to a design option and drives the conversion of one option.
 * There are three detectors, and each returns an upper-cased prefix or null. The first reads two
 * shared text parameters on plan views whose names match facadePrefixPattern. The second checks
 * the ViewFamilyType name of those views against the option name. The third sums detail-element
 * counts per prefix and picks the largest. ConvertDesignOption runs the conversion steps in a
 * fixed order on a shared RdoConvertContext and wraps the copy steps in one TransactionGroup. It
 * returns the RdoConvertResult it created and sets FatalError when a step throws.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using System.Text.RegularExpressions;
using Autodesk.Revit;
using Autodesk.Revit.DB;
using Autodesk.Revit.DB.Visual;
using Autodesk.Revit.Exceptions;
using Autodesk.Revit.UI;
using Microsoft.VisualBasic.CompilerServices;


namespace GarbeRen.Revit
{
    public partial class RdoConverterService
    {
        /// <summary>
        /// Returns the prefix from the first view, in list order, whose name matches the pattern
        /// and whose option parameter equals targetOptionName ignoring case. The prefix is read
        /// from the second parameter, not from the view name. Returns null when no view qualifies.
        /// </summary>
        private static string DetectBySharedParameters(List<ViewPlan> planViews, string targetOptionName, Regex facadePrefixPattern, string optionNameParamName, string prefixParamName)
        {
            Logger.LogDebug(string.Format("{0}.{1}", "RdoConverterService", "DetectBySharedParameters"), null);
            // Blank parameter names fall back to the default names, so callers may pass null or
            // whitespace.
            string optionParamName = !string.IsNullOrWhiteSpace(optionNameParamName) ? optionNameParamName : "M_Facade";
            string prefixParam = !string.IsNullOrWhiteSpace(prefixParamName) ? prefixParamName : "M_Facade Prefix";
            foreach (ViewPlan viewPlan in planViews)
            {
                if (facadePrefixPattern.IsMatch(viewPlan.Name))
                {
                    Parameter optionParameter = viewPlan.LookupParameter(optionParamName);
                    if (optionParameter != null && optionParameter.HasValue && string.Equals(optionParameter.AsString(), targetOptionName, StringComparison.OrdinalIgnoreCase))
                    {
                        Parameter prefixParameter = viewPlan.LookupParameter(prefixParam);
                        // A present but blank prefix value does not end the search; the loop moves
                        // on to the next view.
                        if (prefixParameter != null && prefixParameter.HasValue && !string.IsNullOrWhiteSpace(prefixParameter.AsString()))
                        {
                            string rawPrefix = prefixParameter.AsString().Trim();
                            // Normalizes to a trailing underscore and upper case: ' ab ' becomes
                            // 'AB_', and 'cd_' becomes 'CD_' without a doubled underscore.
                            string prefix = (rawPrefix.EndsWith("_") ? rawPrefix : rawPrefix + "_").ToUpperInvariant();
                            Logger.LogInfo(string.Format("{0}.{1}: [{2}] winning prefix '{3}' from view '{4}' ('{5}'/'{6}')", new object[]
                            {
                                "RdoConverterService",
                                "DetectBySharedParameters",
                                targetOptionName,
                                prefix,
                                viewPlan.Name,
                                optionParamName,
                                prefixParam
                            }));
                            return prefix;
                        }
                    }
                }
            }
            return null;
        }
        /// <summary>
        /// Returns capture group 1 of the pattern for the first matching view whose ViewFamilyType
        /// name contains targetOptionName ignoring case; an exact name is one case of containment.
        /// A view whose type cannot be read is logged and skipped, and the scan goes on.
        /// </summary>
        private static string DetectByViewTypeName(Document doc, List<ViewPlan> planViews, string targetOptionName, Regex facadePrefixPattern)
        {
            Logger.LogDebug(string.Format("{0}.{1}", "RdoConverterService", "DetectByViewTypeName"), null);
            using (List<ViewPlan>.Enumerator enumerator = planViews.GetEnumerator())
            {
                while (enumerator.MoveNext())
                {
                    ViewPlan viewPlan = enumerator.Current;
                    if (facadePrefixPattern.IsMatch(viewPlan.Name))
                    {
                        try
                        {
                            ViewFamilyType viewFamilyType = doc.GetElement(viewPlan.GetTypeId()) as ViewFamilyType;
                            if (viewFamilyType != null && (string.Equals(viewFamilyType.Name, targetOptionName, StringComparison.OrdinalIgnoreCase) || viewFamilyType.Name.IndexOf(targetOptionName, StringComparison.OrdinalIgnoreCase) >= 0))
                            {
                                // The pattern is matched again to read the capture; if the pattern
                                // has no group 1, Value is empty and an empty prefix is returned.
                                Match match = facadePrefixPattern.Match(viewPlan.Name);
                                if (match.Success)
                                {
                                    string prefix = match.Groups[1].Value.ToUpperInvariant();
                                    Logger.LogInfo(string.Format("{0}.{1}: [{2}] winning prefix '{3}' from view '{4}' (type='{5}')", new object[]
                                    {
                                        "RdoConverterService",
                                        "DetectByViewTypeName",
                                        targetOptionName,
                                        prefix,
                                        viewPlan.Name,
                                        viewFamilyType.Name
                                    }));
                                    return prefix;
                                }
                            }
                        }
                        catch (Exception ex)
                        {
                            // SetProjectError and ClearProjectError keep the Visual Basic Err
                            // state in step with the caught exception, which is only logged at
                            // info level.
                            ProjectData.SetProjectError(ex);
                            Logger.LogInfo(string.Format("{0}.{1}: [{2}] skipped view '{3}' (could not read ViewFamilyType — {4})", new object[]
                            {
                                "RdoConverterService",
                                "DetectByViewTypeName",
                                targetOptionName,
                                viewPlan.Name,
                                ex.Message
                            }));
                            ProjectData.ClearProjectError();
                        }
                    }
                }
            }
            return null;
        }
        /// <summary>
        /// Treats each key as a view's unique id and its list as that view's detail elements.
        /// Counts are summed per group-1 prefix, case-insensitively, and the largest total wins.
        /// For example, two views yielding P with 3 and 2 ids and one yielding Q with 4 give P=5
        /// and Q=4, so P is returned.
        /// </summary>
        private static string DetectByPrefixCount(Document doc, string targetOptionName, Dictionary<string, List<ElementId>> perViewDetailIds, Regex facadePrefixPattern)
        {
            Logger.LogDebug(string.Format("{0}.{1}", "RdoConverterService", "DetectByPrefixCount"), null);
            string result;
            // Null or empty input returns null without touching the document.
            if (perViewDetailIds == null || perViewDetailIds.Count == 0)
            {
                result = null;
            }
            else
            {
                Dictionary<string, int> prefixCounts = new Dictionary<string, int>(StringComparer.OrdinalIgnoreCase);
                foreach (KeyValuePair<string, List<ElementId>> kvp in perViewDetailIds)
                {
                    // Keys that do not resolve to a View, or views whose names do not match, add
                    // nothing to the counts.
                    View view = doc.GetElement(kvp.Key) as View;
                    if (view != null)
                    {
                        Match match = facadePrefixPattern.Match(view.Name);
                        if (match.Success)
                        {
                            string prefix = match.Groups[1].Value.ToUpperInvariant();
                            if (prefixCounts.ContainsKey(prefix))
                            {
                                // checked makes an overflowing total throw OverflowException
                                // instead of wrapping to a negative count.
                                prefixCounts[prefix] = checked(prefixCounts[prefix] + kvp.Value.Count);
                            }
                            else
                            {
                                prefixCounts[prefix] = kvp.Value.Count;
                            }
                        }
                    }
                }
                // When no prefix could be counted, null is returned, as for empty input.
                if (prefixCounts.Count > 0)
                {
                    // OrderByDescending is stable, so on a tie the prefix met first in the
                    // dictionary's enumeration order wins.
                    string winningPrefix = prefixCounts.OrderByDescending((KeyValuePair<string, int> p) => p.Value).First<KeyValuePair<string, int>>().Key;
                    Logger.LogInfo(string.Format("{0}.{1}: [{2}] winning prefix '{3}' with {4} detail elements", new object[]
                    {
                        "RdoConverterService",
                        "DetectByPrefixCount",
                        targetOptionName,
                        winningPrefix,
                        prefixCounts[winningPrefix]
                    }));
                    result = winningPrefix;
                }
                else
                {
                    result = null;
                }
            }
            return result;
        }
        public static RdoConvertResult ConvertDesignOption(RdoConvertContext ctx)
        {
            Logger.LogDebug(string.Format("{0}.{1}", "RdoConverterService", "ConvertDesignOption"), null);
            // The derived names are written into ctx.Inputs first, so the steps, which take only
            // ctx, can reach them.
            ctx.Inputs.SafeName = RdoNamingService.SanitizeOptionName(ctx.Inputs.DisplayName);
            ctx.Inputs.TargetOptionName = ctx.Inputs.TargetOption.Name;
            RdoConvertResult result;
            RdoConvertResult rdoConvertResult = new RdoConvertResult();
            rdoConvertResult.OptionName = ctx.Inputs.DisplayName;
            rdoConvertResult.RevitOptionName = ctx.Inputs.TargetOption.Name;
            // The result is attached to the context before any step runs, so the steps write into
            // the same object that is returned.
            ctx.Inputs.Result = rdoConvertResult;
            // Captured before the try so the catch can name the option in its messages.
            string targetOptionName = ctx.Inputs.TargetOptionName;
            try
            {
                // A false return from collection or from ComputeCopyTransform ends the run early.
                // The result is returned as filled so far, and no transaction group is opened.
                if (CollectModelElements(ctx))
                {
                    CollectDetailElements(ctx);
                    if (!ComputeCopyTransform(ctx))
                    {
                        result = rdoConvertResult;
                    }
                    else
                    {
                        // CopyToPlanes runs before the transaction group starts, so rolling back
                        // the group does not undo it.
                        CopyToPlanes(ctx);
                        // The four steps are grouped so they merge into one undo item on
                        // Assimilate. If any step throws, leaving the using block disposes the
                        // unfinished group, which rolls back its transactions.
                        using (TransactionGroup transactionGroup = new TransactionGroup(ctx.Inputs.DestDoc, "Convert RDO to GarbeRen"))
                        {
                            transactionGroup.Start();
                            SetupScopeBoxAndPlanes(ctx);
                            CopyModelElements(ctx);
                            CopyDetailElements(ctx);
                            CleanupAndFinalize(ctx);
                            try
                            {
                                transactionGroup.Assimilate();
                                Logger.LogInfo(string.Format("{0}.{1}: [{2}] TransactionGroup assimilated OK", "RdoConverterService", "ConvertDesignOption", targetOptionName));
                            }
                            catch (Exception ex)
                            {
                                ProjectData.SetProjectError(ex);
                                Logger.LogWarning(string.Format("{0}.{1}: [{2}] TransactionGroup Assimilate FAILED — {3}. All copies for this option are rolled back.", new object[]
                                {
                                    "RdoConverterService",
                                    "ConvertDesignOption",
                                    targetOptionName,
                                    ex.Message
                                }));
                                // Rethrowing hands the failure to the outer catch, which records
                                // FatalError, logs it and shows the dialog.
                                throw;
                            }
                        }
                        // Runs only after the group has been assimilated and disposed.
                        SaveAndDiagnose(ctx);
                        result = rdoConvertResult;
                    }
                }
                else
                {
                    result = rdoConvertResult;
                }
            }
            catch (Exception ex)
            {
                ProjectData.SetProjectError(ex);
                // FatalError keeps only the message; the full exception goes to the log through
                // HandleAndLogCriticalException.
                rdoConvertResult.FatalError = string.Format("Unexpected error: {0}", ex.Message);
                Logger.HandleAndLogCriticalException(string.Format("{0}.{1}", "RdoConverterService", "ConvertDesignOption"), ex);
                // TaskDialog.Show is modal, so each failed option stops here until the user closes
                // the dialog.
                TaskDialog.Show("RDO Converter Error", string.Format("An unexpected error occurred while converting Design Option '{0}'.", targetOptionName) + Environment.NewLine + Environment.NewLine + string.Format("Error: {0}", ex.Message) + Environment.NewLine + Environment.NewLine + "Please check the log file for full details.");
                result = rdoConvertResult;
                ProjectData.ClearProjectError();
            }
            return result;
        }
    }
}
