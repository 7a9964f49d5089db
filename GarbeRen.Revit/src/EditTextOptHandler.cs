/*
 * Carries out Text Option dialog requests in Revit's API context. Execute reads the request field
 * and refreshes labels, saves, closes, saves and closes, or swaps in the Text Option of a newly
 * picked element. The dialog at ExtApp.thisApp.EditTextOpt holds EditOpt, the option being edited,
 * and OriginalOpt, the option as last loaded or saved. SaveOption groups the save, re-selection
 * and label refresh into one undo entry. RefreshLabels redraws TextOptionLabel labels in the
 * active view. Each call ends by clearing WaitingForRevit.
 */
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;
using Autodesk.Revit.UI.Selection;
using GarbeRen.Revit.Models;
using System;
using System.Collections.Generic;
using System.Windows;

namespace GarbeRen.Revit
{
    public class EditTextOptHandler : IExternalEventHandler
    {
        /// <summary>
        /// This value is read once at the start of Execute and never cleared, so the last assigned
        /// request stays here.
        /// </summary>
        public EditTextOptRequest request;

        #region IExternalEventHandler Members

        public void Execute(UIApplication app)
        {
            Logger.LogInfo($"EditTextOptHandler.{request.ToString()}");

            var uidoc = app.ActiveUIDocument;
            var doc = uidoc.Document;
            // Exceptions from any branch are logged as critical and swallowed, so the
            // WaitingForRevit reset after the try block still runs.
            try
            {
                if (request == EditTextOptRequest.RefreshLabels)
                {
                    // Get EditOpt
                    var EditOpt = ExtApp.thisApp.EditTextOpt.EditOpt;
                    RefreshLabels(doc, EditOpt);
                }
                else if (request == EditTextOptRequest.Save)
                {
                    // Save option
                    SaveOption(uidoc);
                }
                else if (request == EditTextOptRequest.Close)
                {
                    // Close dialog
                    ExtApp.thisApp.EditTextOpt.WaitingForRevit = false;
                    // WaitingForRevit is cleared before Close, so the dialog is not left marked as
                    // waiting.
                    ExtApp.thisApp.EditTextOpt.Close();
                }
                else if (request == EditTextOptRequest.SaveAndClose)
                {
                    // Save Option
                    SaveOption(uidoc);
                    // Close follows SaveOption directly, so an exception during the save skips it
                    // through the outer catch and the dialog stays open.
                    ExtApp.thisApp.EditTextOpt.WaitingForRevit = false;
                    ExtApp.thisApp.EditTextOpt.Close();
                }
                else if (request == EditTextOptRequest.PickAnotherTextOpt)
                {
                    var view = ExtApp.thisApp.EditTextOpt;
                    bool cont = true;
                    // A clean dialog picks right away. A dirty, valid dialog saves on Yes and
                    // continues without saving on No. A dirty, invalid dialog stays as it is on
                    // No.
                    if (view.IsDirty)
                    {
                        if (view.IsValid)
                        {
                            if (MessageBox.Show("Save changes to Text Option?", "Save?", MessageBoxButton.YesNo, MessageBoxImage.Question) ==
                                MessageBoxResult.Yes)
                            {
                                SaveOption(uidoc);
                            }
                        }
                        else
                        {
                            if (MessageBox.Show("Discard changes to Text Option?", "Discard?", MessageBoxButton.YesNo, MessageBoxImage.Question) ==
                                MessageBoxResult.No)
                            {
                                cont = false;
                            }
                        }
                    }

                    if (cont)
                    {
                        // The dialog is hidden during the pick so the model can be clicked, and it
                        // is made visible again after the try whatever the outcome.
                        view.Visibility = Visibility.Hidden;
                        // The handler and event are captured from the current option so they can
                        // be attached to the replacement option below, which keeps later dialog
                        // requests routed here.
                        var EditHandler = view.EditOpt.m_Handler;
                        var EditEvent = view.EditOpt.m_ExEvent;
                        try
                        {
                            var filter = new SelTextOptionFilter();
                            // PickObject throws when the user cancels, which skips every
                            // assignment below and leaves the previous EditOpt in place.
                            var pickedRef = uidoc.Selection.PickObject(ObjectType.Element, filter,
                                "Select Object to Add/Edit Text Option");
                            var elem = doc.GetElement(pickedRef);

                            var ids = new List<ElementId>();
                            ids.Add(elem.Id);
                            uidoc.Selection.SetElementIds(ids);

                            uidoc.RefreshActiveView();

                            view.ActiveView = doc.ActiveView;
                            view.EditOpt = OptionTools.GetTextOption(doc, elem);
                            view.EditOpt.Elems.Add(elem);

                            // OriginalOpt is loaded from view.EditOpt.Elem, not from the picked
                            // element.
                            view.OriginalOpt = OptionTools.GetTextOption(doc, view.EditOpt.Elem);
                            view.OriginalOpt.Elems.Add(elem);

                            view.SelElemCount = view.EditOpt.Elems.Count;
                            // This takes the first condition, so an option with an empty
                            // Conditions list throws here and the handler and event are not
                            // reattached.
                            view.EditOpt.SelCond = view.EditOpt.Conditions[0];

                            view.EditOpt.m_Handler = EditHandler;
                            view.EditOpt.m_ExEvent = EditEvent;
                        }
                        catch (Exception ex)
                        {
                            // Any failure in picking or loading, a cancelled pick included, shows
                            // this message box and is logged as a warning before the dialog
                            // reappears.
                            MessageBox.Show("An error occurred while saving changes to Text Option. " +
                                              "The error has been logged for further investigation.");
                            Logger.LogWarning(ex);
                        }
                        view.Visibility = Visibility.Visible;

                        // refresh labels
                        RefreshLabels(doc, view.EditOpt);
                    }
                }
            }
            catch (Exception ex)
            {
                Logger.LogCritical($"Error in EditTextOptHandler.Execute", ex);
            }

            // This allows the user to make additional changes in the dialog
            if (ExtApp.thisApp.EditTextOpt != null)
                ExtApp.thisApp.EditTextOpt.WaitingForRevit = false;
        }

        /// <summary>
        /// Saves EditOpt, reloads OriginalOpt from the saved element, re-selects the option's
        /// still-valid elements and redraws labels. All of this runs inside one transaction group,
        /// which Assimilate merges into a single undo entry.
        /// </summary>
        private void SaveOption(UIDocument uidoc)
        {
            Logger.LogDebug($"EditTextOptHandler.SaveOption");
            var doc = uidoc.Document;

            var EditOpt = ExtApp.thisApp.EditTextOpt.EditOpt;
            using (TransactionGroup tg = new TransactionGroup(doc, "Save Text Option"))
            {
                tg.Start();

                OptionTools.SaveTextOptions(doc, EditOpt);

                // reset the originalopt of the dialog
                ExtApp.thisApp.EditTextOpt.OriginalOpt = OptionTools.GetTextOption(doc, EditOpt.Elem);

                // re-select
                var ids = new List<ElementId>();
                // Elements removed or invalidated by the save are skipped, so SetElementIds only
                // receives live ids.
                foreach (Element elem in EditOpt.Elems)
                {
                    if (elem.IsValidObject)
                        ids.Add(elem.Id);
                }
                uidoc.Selection.SetElementIds(ids);

                // refresh labels
                RefreshLabels(doc, EditOpt);

                tg.Assimilate();
            }
        }

        /// <summary>
        /// This runs for any element, with no check against the active view. It deletes
        /// TextOptionLabel labels in the active view, then adds labels for this single option, in
        /// one committed transaction.
        /// </summary>
        private void RefreshLabels(Document doc, TextOpt EditOpt)
        {
            Logger.LogDebug($"EditTextOptHandler.RefreshLabels");
            var opts = new List<TextOpt>();
            opts.Add(EditOpt);

            using (Transaction t = new Transaction(doc, "Refresh Text Option Labels"))
            {
                t.Start();

                // delete existing labels
                OptionLabelTools.DeleteOptionLabels(doc, "TextOptionLabel", doc.ActiveView);

                // add new labels
                OptionLabelTools.AddTextOptionLabels(doc, opts);

                t.Commit();
            }
        }

        public string GetName()
        {
            return null;
        }

        #endregion
    }
}
