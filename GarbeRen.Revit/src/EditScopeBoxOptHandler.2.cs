/*
 * Runs scope box option dialog requests on Revit's API thread. Execute reads the request field,
 * builds a new EditScopeBoxOptService around this handler and calls the matching service method.
 * SaveAndClose saves sbo here directly and hands only the close to the service. Once the dispatch
 * returns or its exception is logged, WaitingForRevit is cleared so the dialog can send its next
 * request.
 */
using GarbeRen.Revit.Models;
using GarbeRen.Revit.Outlets.EditScopeBoxOpt;
using GarbeRen.Revit.Views;
using System;
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;

namespace GarbeRen.Revit
{
    /// <summary>
    /// Passes each scope-box request to EditScopeBoxOptService, which gets this handler and so can
    /// reach its sbo, sboc and v fields.
    /// </summary>
    public class EditScopeBoxOptHandler : IExternalEventHandler
    {
        /// <summary>
        /// Execute reads request once to choose the branch. The service can replace sbo, so
        /// SaveAndClose saves whatever sbo holds when it runs.
        /// </summary>
        public EditScopeBoxOptRequest request;
        public ScopeBoxOpt sbo;
        public ScopeBoxOptCond sboc;
        public View v;

        public void Execute(UIApplication app)
        {
            Logger.LogDebug($"{nameof(EditScopeBoxOptHandler)}.{nameof(Execute)}");
            Logger.LogInfo($"{nameof(EditScopeBoxOptHandler)}.{request.ToString()}");
            {
                var withBlock = app.ActiveUIDocument;
                var withBlock1= withBlock.Document;

                try
                {
                    // A new service is built for each call and keeps only this handler, so state
                    // between requests lives in these fields.
                    EditScopeBoxOptService service = new EditScopeBoxOptService(this);

                    switch (request)
                    {
                        // Both plane requests share one handler method. The service tells them
                        // apart through this handler's request field.
                        case EditScopeBoxOptRequest.SelFromPlanes:
                        case EditScopeBoxOptRequest.SelToPlanes:
                            service.HandleSelectPlanes(withBlock, withBlock1);
                            break;
                        case EditScopeBoxOptRequest.Save:
                            service.HandleSave(withBlock1, withBlock);
                            break;
                        case EditScopeBoxOptRequest.RefreshLabels:
                            service.RefreshLabels(withBlock1);
                            break;
                        case EditScopeBoxOptRequest.Close:
                            service.CloseScopeBoxDialog(withBlock1);
                            break;
                        case EditScopeBoxOptRequest.SaveAndClose:
                            string saveErrorMessage = "";
                            // A message filled by SaveScopeBoxOption is shown and the dialog stays
                            // open with its edits, as after a failed Save.
                            OptionTools.SaveScopeBoxOption(withBlock1, sbo, ref saveErrorMessage);
                            if (!string.IsNullOrEmpty(saveErrorMessage))
                            {
                                TaskDialog.Show("Save Scope Box Option", saveErrorMessage);
                                ExtApp.thisApp.EditScopeBoxOpt.RedXClose = true;
                                break;
                            }
                            // Reached only when the save left no message. CloseScopeBoxDialog
                            // reloads sbo from the document, which now holds the saved option,
                            // redraws its labels and closes the dialog.
                            service.CloseScopeBoxDialog(withBlock1);
                            break;
                        case EditScopeBoxOptRequest.PickAnotherScopeBox:
                            service.HandlePickAnotherScopeBox(withBlock, withBlock1);
                            break;
                    }
                }
                catch (Exception ex)
                {
                    // The exception is logged and not rethrown, so Execute returns normally and
                    // the flag below is still reset.
                    Logger.LogCritical($"Error in {nameof(EditScopeBoxOptHandler)}.Execute", ex);
                }
            }

            // Release Revit thread
            if (ExtApp.thisApp.EditScopeBoxOpt != null)
                ExtApp.thisApp.EditScopeBoxOpt.WaitingForRevit = false;
        }

        public string GetName()
        {
            return null;
        }
    }
}
