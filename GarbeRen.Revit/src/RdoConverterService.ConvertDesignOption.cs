using System;
using System.Collections.Generic;
using System.Linq;
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;

namespace GarbeRen.Revit
{
    /// <summary>
    /// Orchestration service that converts a Design Option into an LSMasterModel.
    /// </summary>
    public partial class RdoConverterService
    {
        // ========== FACADE PREFIX DETECTION ==========
        //
        // When one Design Option hosts multiple facade swatches (e.g. "A_..." and
        // "B_..."), the views carry a prefix so the swatches become addressable
        // separately. Three detection sources are available:
        //
        //   1. Shared parameters ("M_Facade" on the target option, "M_Facade Prefix"
        //      on the view).
        //   2. View type name — the prefix is taken from the first prefixed view
        //      whose ViewFamilyType name contains the option name.
        //   3. Detail count — pick the prefix whose views own the most detail
        //      elements. Safety net for older RDO files that pre-date shared
        //      params or clean type naming.

        /// <summary>
        /// Scan the given plan views for ones BELONGING to the given Design Option
        /// (matched by the option-name parameter) and return the prefix from the
        /// first matching view's prefix parameter.
        /// Matching by option name (rather than any view) avoids leaking prefixes
        /// from unrelated Revit options whose views still carry M_Facade*.
        ///
        /// Returns null if no matching-option views carry the params. The caller
        /// then falls through to the type-name / detail-count heuristics.
        /// </summary>
        private static string DetectBySharedParameters(
            List<ViewPlan> planViews,
            string targetOptionName,
            System.Text.RegularExpressions.Regex facadePrefixPattern,
            string optionNameParamName,
            string prefixParamName)
        {
            Logger.LogDebug($"{nameof(RdoConverterService)}.{nameof(DetectBySharedParameters)}", null);
            // Blank or whitespace parameter names fall back to the default shared parameter names.
            string wantedOptionParam = string.IsNullOrWhiteSpace(optionNameParamName) ? "M_Facade" : optionNameParamName;
            string wantedPrefixParam = string.IsNullOrWhiteSpace(prefixParamName) ? "M_Facade Prefix" : prefixParamName;

            // Walk the views and pick the FIRST one whose option name ALSO
            // matches targetOptionName. Views of other options are skipped.
            foreach (ViewPlan view in planViews)
            {
                if (!facadePrefixPattern.IsMatch(view.Name)) continue;

                Parameter optionParam = view.LookupParameter(wantedOptionParam);
                if (optionParam is null || !optionParam.HasValue) continue;
                // Case-insensitive; a view tagged for another option is skipped and the scan
                // continues.
                if (!string.Equals(optionParam.AsString(), targetOptionName, StringComparison.OrdinalIgnoreCase)) continue;

                Parameter prefixParam = view.LookupParameter(wantedPrefixParam);
                if (prefixParam is null || !prefixParam.HasValue) continue;
                string rawPrefix = prefixParam.AsString();
                // A blank prefix skips only this view; a later view of the same option can still
                // supply one.
                if (string.IsNullOrWhiteSpace(rawPrefix)) continue;

                string trimmed = rawPrefix.Trim();
                // One trailing underscore is added only when missing, then the result is
                // upper-cased: " b " becomes "B_", "a_" becomes "A_", and "a__" stays "A__".
                string normalised = (trimmed.EndsWith("_") ? trimmed : trimmed + "_").ToUpperInvariant();
                Logger.LogInfo($"{nameof(RdoConverterService)}.{nameof(DetectBySharedParameters)}: [{targetOptionName}] winning prefix '{normalised}' from view '{view.Name}' ('{wantedOptionParam}'/'{wantedPrefixParam}')");
                return normalised;
            }

            return null;
        }

        /// <summary>
        /// Inspect each prefixed view's ViewFamilyType name and return the prefix
        /// captured from the first view whose type name equals or contains the
        /// option name. Views whose ViewFamilyType cannot be read are skipped.
        /// </summary>
        private static string DetectByViewTypeName(
            Document doc,
            List<ViewPlan> planViews,
            string targetOptionName,
            System.Text.RegularExpressions.Regex facadePrefixPattern)
        {
            Logger.LogDebug($"{nameof(RdoConverterService)}.{nameof(DetectByViewTypeName)}", null);

            foreach (ViewPlan view in planViews)
            {
                if (!facadePrefixPattern.IsMatch(view.Name)) continue;

                try
                {
                    ViewFamilyType vft = doc.GetElement(view.GetTypeId()) as ViewFamilyType;
                    if (vft is null) continue;

                    // Containment means a type named "Option 1 Plans" matches option "Option 1";
                    // the first prefixed view with such a type wins.
                    if (string.Equals(vft.Name, targetOptionName, StringComparison.OrdinalIgnoreCase)
                        || vft.Name.IndexOf(targetOptionName, StringComparison.OrdinalIgnoreCase) >= 0)
                    {
                        // Prefix-checked regex captures the leading X or X_ directly.
                        System.Text.RegularExpressions.Match m = facadePrefixPattern.Match(view.Name);
                        if (m.Success)
                        {
                            // No underscore is appended on this path, so the result is exactly
                            // what group 1 of the pattern captures, upper-cased.
                            string detected = m.Groups[1].Value.ToUpperInvariant();
                            Logger.LogInfo($"{nameof(RdoConverterService)}.{nameof(DetectByViewTypeName)}: [{targetOptionName}] winning prefix '{detected}' from view '{view.Name}' (type='{vft.Name}')");
                            return detected;
                        }
                    }
                }
                catch (Exception ex)
                {
                    // Any failure reading this view's type is logged and the scan moves on, so one
                    // unreadable type does not end detection.
                    Logger.LogInfo($"{nameof(RdoConverterService)}.{nameof(DetectByViewTypeName)}: [{targetOptionName}] skipped view '{view.Name}' (could not read ViewFamilyType — {ex.Message})");
                }
            }

            return null;
        }

        /// <summary>
        /// Count detail elements owned by each prefixed view, group by
        /// case-insensitive prefix, and return the prefix with the largest count.
        /// Used as the fallback when neither shared parameters nor view-type-name
        /// detection produced a confident match.
        /// </summary>
        private static string DetectByPrefixCount(
            Document doc,
            string targetOptionName,
            Dictionary<string, List<ElementId>> perViewDetailIds,
            System.Text.RegularExpressions.Regex facadePrefixPattern)
        {
            Logger.LogDebug($"{nameof(RdoConverterService)}.{nameof(DetectByPrefixCount)}", null);

            if (perViewDetailIds is null || perViewDetailIds.Count == 0) return null;

            // Accumulate per-prefix element count across all prefixed views.
            Dictionary<string, int> prefixCounts = new Dictionary<string, int>(StringComparer.OrdinalIgnoreCase);
            foreach (KeyValuePair<string, List<ElementId>> kv in perViewDetailIds)
            {
                // The string key goes to GetElement(string), which looks up a UniqueId; keys that
                // no longer resolve to a view are skipped.
                View source = doc.GetElement(kv.Key) as View;
                if (source is null) continue;

                System.Text.RegularExpressions.Match m = facadePrefixPattern.Match(source.Name);
                if (!m.Success) continue;

                string prefix = m.Groups[1].Value.ToUpperInvariant();
                // Upper-casing plus the case-insensitive dictionary pools "a_" and "A_" under one
                // key; checked makes an int overflow throw OverflowException instead of wrapping
                // to a negative count.
                if (prefixCounts.ContainsKey(prefix)) prefixCounts[prefix] = checked(prefixCounts[prefix] + kv.Value.Count);
                else prefixCounts[prefix] = kv.Value.Count;
            }

            // Null when no key resolved to a view whose name matches the pattern.
            if (prefixCounts.Count == 0) return null;

            // Pick the prefix with the most elements.
            string winner = prefixCounts.OrderByDescending(p => p.Value).First().Key;
            Logger.LogInfo($"{nameof(RdoConverterService)}.{nameof(DetectByPrefixCount)}: [{targetOptionName}] winning prefix '{winner}' with {prefixCounts[winner]} detail elements");
            return winner;
        }

        /// <summary>
        /// Converts a single RDO (Design Option) into an LSMasterModel.
        /// </summary>
        public static RdoConvertResult ConvertDesignOption(RdoConvertContext ctx)
        {
            Logger.LogDebug($"{nameof(RdoConverterService)}.{nameof(ConvertDesignOption)}", null);

            // --------------------------------------------------
            // INITIALISE RESULT
            // --------------------------------------------------

            // Normalise the option name up-front so every downstream identifier
            // uses the sanitised SafeName.
            ctx.Inputs.SafeName = RdoNamingService.SanitizeOptionName(ctx.Inputs.DisplayName);
            // Kept apart from SafeName: this is the Revit option's own unsanitised name, which the
            // logs and the error dialog show.
            ctx.Inputs.TargetOptionName = ctx.Inputs.TargetOption.Name;

            RdoConvertResult result = new RdoConvertResult
            {
                OptionName = ctx.Inputs.DisplayName,
                RevitOptionName = ctx.Inputs.TargetOption.Name
            };
            // The same result object is stored on the context for the steps to fill and is what
            // every exit returns.
            ctx.Inputs.Result = result;

            // Captured into a local string so logging and the error dialog keep the
            // option name even if the per-pass state on the context changes.
            string _convertOptionName = ctx.Inputs.TargetOptionName;

            try
            {
                // --------------------------------------------------
                // PRE-FLIGHT
                // --------------------------------------------------
                if (!CollectModelElements(ctx))
                {
                    // Returning here leaves FatalError unset and opens no TransactionGroup.
                    return result;
                }

                // No outcome is checked here, so detail collection can only stop the conversion by
                // throwing.
                CollectDetailElements(ctx);

                if (!ComputeCopyTransform(ctx))
                {
                    return result;
                }

                // This runs before the TransactionGroup starts, so anything it commits is not part
                // of the single undo entry and is not rolled back with it.
                CopyToPlanes(ctx);

                // --------------------------------------------------
                // SCOPE BOX + FACADE PREFIXES + COPY VIEWS + ELEMENTS
                // Single TransactionGroup: Assimilate() merges inner transactions as one undo entry.
                // --------------------------------------------------

                using (TransactionGroup tg = new TransactionGroup(ctx.Inputs.DestDoc, "Convert RDO to GarbeRen"))
                {
                    // Starting the group before the four steps nests their transactions; if a step
                    // throws, disposing the unassimilated group rolls them all back.
                    tg.Start();

                    SetupScopeBoxAndPlanes(ctx);

                    CopyModelElements(ctx);

                    CopyDetailElements(ctx);

                    CleanupAndFinalize(ctx);

                    // Assimilate merges all inner transactions into one undo entry.
                    try
                    {
                        tg.Assimilate();
                        Logger.LogInfo($"{nameof(RdoConverterService)}.{nameof(ConvertDesignOption)}: [{_convertOptionName}] TransactionGroup assimilated OK");
                    }
                    catch (Exception tgEx)
                    {
                        Logger.LogWarning($"{nameof(RdoConverterService)}.{nameof(ConvertDesignOption)}: [{_convertOptionName}] TransactionGroup Assimilate FAILED — {tgEx.Message}. All copies for this option are rolled back.");
                        throw; // Re-thrown to the outer catch, which records it as FatalError.
                    }
                }

                // --------------------------------------------------
                // SAVE & DIAGNOSE
                // --------------------------------------------------

                SaveAndDiagnose(ctx);
            }
            catch (Exception ex)
            {
                // The exception is not rethrown; the caller gets the result back and tells failure
                // apart by FatalError.
                result.FatalError = $"Unexpected error: {ex.Message}";
                
                // Use the shared critical error handler
                Logger.HandleAndLogCriticalException(
                    $"{nameof(RdoConverterService)}.{nameof(ConvertDesignOption)}",
                    ex);
                
                // The dialog is modal, so a failing option waits until the user dismisses it.
                TaskDialog.Show("RDO Converter Error", $"An unexpected error occurred while converting Design Option '{_convertOptionName}'.{Environment.NewLine}{Environment.NewLine}Error: {ex.Message}{Environment.NewLine}{Environment.NewLine}Please check the log file for full details.");
            }

            return result;
        }
    }
}
