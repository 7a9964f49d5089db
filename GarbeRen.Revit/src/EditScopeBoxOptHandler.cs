/*
 * Carries out Scope Box Option dialog requests in Revit's API context. Most requests go to a new
 * EditScopeBoxOptService built around this handler, while SaveAndClose saves directly through
 * OptionTools. The public fields travel with the handler into the service, which can read them
 * there. However a request ends, WaitingForRevit on the dialog is cleared last, so the dialog
 * accepts input again.
 */
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;
using GarbeRen.Revit.Models;
using System;
using System.Windows;

namespace GarbeRen.Revit
{
    public class EditScopeBoxOptHandler : IExternalEventHandler
    {
        public EditScopeBoxOptRequest request;
        public ScopeBoxOpt sbo;
        public ScopeBoxOptCond sboc;
        public View v;

        #region IExternalEventHandler Members

        public void Execute(UIApplication app)
        {
            Logger.LogDebug($"EditScopeBoxOptHandler.Execute");
            Logger.LogInfo($"EditScopeBoxOptHandler.{request.ToString()}");

            var uidoc = app.ActiveUIDocument;
            var doc = uidoc.Document;
            // An exception from any case is logged as critical and swallowed, so the reset after
            // the try still runs.
            try
            {
                // A new service is built on each call and given this handler, so it can reach
                // request and the public fields through it.
                var service = new EditScopeBoxOptService(this);

                // A request value with no case here does nothing except the WaitingForRevit reset
                // below.
                switch (request)
                {
                    // Both plane-selection requests go to the same service method, which can still
                    // read request through the handler.
                    case EditScopeBoxOptRequest.SelFromPlanes:
                    case EditScopeBoxOptRequest.SelToPlanes:
                        service.HandleSelectPlanes(uidoc, doc);
                        break;
                    case EditScopeBoxOptRequest.Save:
                        service.HandleSave(doc, uidoc);
                        break;
                    case EditScopeBoxOptRequest.RefreshLabels:
                        service.RefreshLabels(doc);
                        break;
                    case EditScopeBoxOptRequest.Close:
                        service.CloseScopeBoxDialog(doc);
                        break;
                    case EditScopeBoxOptRequest.SaveAndClose:
                        string error = "";
                        // The save reports problems through error rather than by throwing. A null
                        // or empty string counts as success and lets the dialog close.
                        OptionTools.SaveScopeBoxOption(doc, sbo, ref error);
                        if (!string.IsNullOrEmpty(error))
                        {
                            // The dialog stays open with its edits, as after a failed Save.
                            TaskDialog.Show("Save Scope Box Option", error);
                            // RedXClose is set on the dialog, and the break skips
                            // CloseScopeBoxDialog.
                            ExtApp.thisApp.EditScopeBoxOpt.RedXClose = true;
                            break;
                        }
                        service.CloseScopeBoxDialog(doc);
                        break;
                    case EditScopeBoxOptRequest.PickAnotherScopeBox:
                        service.HandlePickAnotherScopeBox(uidoc, doc);
                        break;
                }
            }
            catch (Exception ex)
            {
                Logger.LogCritical($"Error in EditScopeBoxOptHandler.Execute", ex);
            }

            // This allows the user to make additional changes in the dialog
            if (ExtApp.thisApp.EditScopeBoxOpt != null)
                ExtApp.thisApp.EditScopeBoxOpt.WaitingForRevit = false;
        }

        public string GetName()
        {
            return null;
        }

        #endregion
    }
}
