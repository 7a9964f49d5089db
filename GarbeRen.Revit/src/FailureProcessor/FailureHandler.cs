/*
 * Failure and duplicate-type handling for Revit transactions and copies. SetIgnoreWarningMode
 * attaches an IgnoreWarningHandler to a transaction. That handler deletes every warning-level
 * failure when the transaction's failures are processed and leaves errors to Revit.
 * GenericWarningSwallower instead shows each failure's description in a dialog and removes
 * nothing. DuplicateTypeNameHandler answers Revit's duplicate type name case during copies by
 * keeping the destination's types.
 */
using System.Collections.Generic;
using Autodesk.Revit.ApplicationServices;
using Autodesk.Revit.Attributes;
using Autodesk.Revit.DB;
using Autodesk.Revit.DB.Electrical;
using Autodesk.Revit.UI;
using Form = System.Windows.Forms.Form;
using MessageBoxButtons = System.Windows.Forms.MessageBoxButtons;

namespace GarbeRen.Revit.FailureProcessor
{
    internal static class FailureHandler
    {
        ///<summary>
        ///<para>Add IgnoreWarningHandler as a IFailurePreprocessor for specific transaction.</para>
        ///<para>After you pass the Handler through it will delete all Failure Warnings of the transaction; errors are left as they are.</para>
        ///</summary>
        ///<returns>This will return the IgnoreWarningHandler set on the transaction.</returns>
        public static IgnoreWarningHandler SetIgnoreWarningMode(Transaction trans)
        {

            // The options are read, given the handler and set back on the transaction. Call this
            // before the transaction commits so the handler is in place when failures are
            // processed.
            var failureHandlingOptions = trans.GetFailureHandlingOptions();
            var warningHandler = new IgnoreWarningHandler();
            failureHandlingOptions.SetFailuresPreprocessor(warningHandler);
            trans.SetFailureHandlingOptions(failureHandlingOptions);

            return warningHandler;
        }
    }

    public class GenericWarningSwallower : IFailuresPreprocessor
    {
        public GenericWarningSwallower()
        {
        }

        public FailureProcessingResult PreprocessFailures(FailuresAccessor failuresAccessor)
        {
            IList<FailureMessageAccessor> failureMessages = new List<FailureMessageAccessor>();
            failureMessages = failuresAccessor.GetFailureMessages();
            foreach (FailureMessageAccessor msg in failureMessages)
            {
                // One modal dialog is shown per message, for warnings and errors alike.
                Autodesk.Revit.UI.TaskDialog.Show("Failure", msg.GetDescriptionText());
            }

            // Continue lets Revit go on with its own handling of the failures.
            return FailureProcessingResult.Continue;
        }
    }

    public class IgnoreWarningHandler : IFailuresPreprocessor
    {
        public IgnoreWarningHandler()
        {

        }

        public FailureProcessingResult PreprocessFailures(FailuresAccessor failuresAccessor)
        {
            IList<FailureMessageAccessor> failureMessages = failuresAccessor.GetFailureMessages();

            foreach (FailureMessageAccessor failureMessageAccessor in failureMessages)
            {
                FailureDefinitionId failureId = failureMessageAccessor.GetFailureDefinitionId();
                FailureSeverity failureSeverity = failureMessageAccessor.GetSeverity();

                //Swallow warnings only (all of them), not errors
                if (failureSeverity == FailureSeverity.Warning)
                {
                    // Only warnings can be removed this way; errors stay in the list for Revit's
                    // normal handling.
                    failuresAccessor.DeleteWarning(failureMessageAccessor);
                }
            }

            // Continue lets Revit carry on with any errors that remain.
            return FailureProcessingResult.Continue;
        }
    }

    public class DuplicateTypeNameHandler : IDuplicateTypeNamesHandler
    {
        public DuplicateTypeNameHandler()
        {

        }

        public DuplicateTypeAction OnDuplicateTypeNamesFound(DuplicateTypeNamesHandlerArgs args)
        {
            // When a copied type's name already exists in the target document, the existing
            // destination type is used rather than the copied one.
            return DuplicateTypeAction.UseDestinationTypes;
        }
    }
}
