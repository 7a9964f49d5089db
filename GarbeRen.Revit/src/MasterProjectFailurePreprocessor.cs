/*
 * Clears the failures Revit reports for a transaction so that it can finish without prompting the
 * user. PreprocessFailures deletes every warning. For each error it first tries Revit's own
 * resolutions through TryApplyRevitResolution, then deletes the failing elements through
 * TryDeleteFailingElements. The first error that neither step clears rolls back the whole
 * transaction. Messages of any other severity are left untouched.
 */
using System;
using System.Collections.Generic;
using System.Linq;

using Autodesk.Revit.DB;
using Microsoft.VisualBasic;

namespace GarbeRen.Revit
{
    internal class MasterProjectFailurePreprocessor : IFailuresPreprocessor
    {
        public MasterProjectFailurePreprocessor()
            : base()
        {
        }

        public FailureProcessingResult PreprocessFailures(FailuresAccessor failuresAccessor)
        {
            Logger.LogDebug($"{nameof(MasterProjectFailurePreprocessor)}.{nameof(PreprocessFailures)}");
            // Records whether anything was changed, so that Revit is asked to commit only when
            // this handler actually acted.
            bool hadAnyHandled = false;

            foreach (var failure in failuresAccessor.GetFailureMessages())
            {
                switch (failure.GetSeverity())
                {
                    case FailureSeverity.Warning:
                        failuresAccessor.DeleteWarning(failure);
                        hadAnyHandled = true;
                        break;
                    case FailureSeverity.Error:
                        // One unresolvable error aborts at once, so warnings deleted earlier in
                        // this pass are discarded along with the rollback.
                        if (!TryResolveError(failuresAccessor, failure))
                            return FailureProcessingResult.ProceedWithRollBack;
                        hadAnyHandled = true;
                        break;
                }
            }

            // When no failure was touched, Continue leaves the default handling to Revit.
            return hadAnyHandled
                ? FailureProcessingResult.ProceedWithCommit
                : FailureProcessingResult.Continue;
        }

        private bool TryResolveError(FailuresAccessor failuresAccessor, FailureMessageAccessor failure)
        {
            Logger.LogDebug($"{nameof(MasterProjectFailurePreprocessor)}.{nameof(TryResolveError)}");
            // Resolving is tried before deleting, so elements are removed only when no built-in
            // resolution can be applied.
            if (TryApplyRevitResolution(failuresAccessor, failure))
                return true;
            if (TryDeleteFailingElements(failuresAccessor, failure))
                return true;
            return false;
        }

        private bool TryApplyRevitResolution(FailuresAccessor failuresAccessor, FailureMessageAccessor failure)
        {
            Logger.LogDebug($"{nameof(MasterProjectFailurePreprocessor)}.{nameof(TryApplyRevitResolution)}");
            // Resolution types are tried in enum order; the first one the failure offers and
            // accepts wins. A throw is logged and the next type is tried.
            foreach (FailureResolutionType resolutionType in Enum.GetValues(typeof(FailureResolutionType)).Cast<FailureResolutionType>())
            {
                if (!failure.HasResolutionOfType(resolutionType))
                    continue;

                try
                {
                    failure.SetCurrentResolutionType(resolutionType);
                    failuresAccessor.ResolveFailure(failure);
                    return true;
                }
                catch (Exception ex)
                {
                    Logger.LogWarning($"{nameof(MasterProjectFailurePreprocessor)}.{nameof(TryApplyRevitResolution)}: ResolveFailure ({resolutionType}) failed — {ex.Message}");
                }
            }

            return false;
        }

        private bool TryDeleteFailingElements(FailuresAccessor failuresAccessor, FailureMessageAccessor failure)
        {
            Logger.LogDebug($"{nameof(MasterProjectFailurePreprocessor)}.{nameof(TryDeleteFailingElements)}");
            var failingIds = failure.GetFailingElementIds();
            // Errors without failing elements cannot be cleared by deletion, so they end in a
            // rollback.
            if (failingIds is null || failingIds.Count == 0)
                return false;

            try
            {
                failuresAccessor.DeleteElements(new List<ElementId>(failingIds));
                return true;
            }
            catch (Exception ex)
            {
                Logger.LogWarning($"{nameof(MasterProjectFailurePreprocessor)}.{nameof(TryDeleteFailingElements)}: DeleteElements failed — {ex.Message}");
                return false;
            }
        }
    }
}
