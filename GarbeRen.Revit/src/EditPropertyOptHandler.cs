/*
 * Runs the Property Option dialog's requests inside Revit's API context. Execute reads the public
 * request field and then refreshes labels, saves, closes, saves and closes, or lets the user pick
 * another element whose Property Option replaces the one in the dialog. The dialog is reached
 * through ExtApp.thisApp.EditPropertyOpt. Its EditOpt holds the option being edited, and
 * OriginalOpt holds the option as last loaded or saved. SaveOption wraps the save, the
 * re-selection and the label refresh in one transaction group, while RefreshLabels redraws labels
 * in its own transaction. Each path ends by clearing WaitingForRevit so the dialog accepts input
 * again.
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
    /// <summary>
    /// Revit calls Execute once the external event tied to this handler is raised, and the request
    /// value present at that moment decides which branch runs.
    /// </summary>
    public class EditPropertyOptHandler : IExternalEventHandler
    {
        /// <summary>
        /// Execute only reads this field and never clears it, so the last value stays until
        /// something assigns a new one.
        /// </summary>
        public EditPropertyOptRequest request;

        #region IExternalEventHandler Members

        public void Execute(UIApplication app)
        {
            Logger.LogInfo($"EditPropertyOptHandler.{request.ToString()}");

            var uidoc = app.ActiveUIDocument;
            var doc = uidoc.Document;
            // Any exception from the branches below is logged as critical and swallowed, so the
            // WaitingForRevit reset after this block still runs.
            try
            {
                if (request == EditPropertyOptRequest.RefreshLabels)
                {
                    // Get EditOpt
                    var EditOpt = ExtApp.thisApp.EditPropertyOpt.EditOpt;
                    RefreshLabels(doc, EditOpt);
                }
                else if (request == EditPropertyOptRequest.Save)
                {
                    // Save option
                    SaveOption(uidoc);
                }
                else if (request == EditPropertyOptRequest.Close)
                {
                    // Close dialog
                    ExtApp.thisApp.EditPropertyOpt.WaitingForRevit = false;
                    // WaitingForRevit is cleared before Close, so the dialog is no longer marked
                    // as waiting while it closes.
                    ExtApp.thisApp.EditPropertyOpt.Close();
                }
                else if (request == EditPropertyOptRequest.SaveAndClose)
                {
                    // Save option
                    SaveOption(uidoc);
                    // SaveOption returns without throwing when its transaction group fails to
                    // start, so the dialog still closes in that case.
                    ExtApp.thisApp.EditPropertyOpt.WaitingForRevit = false;
                    ExtApp.thisApp.EditPropertyOpt.Close();
                }
                else if (request == EditPropertyOptRequest.PickAnotherPropertyOpt)
                {
                    var view = ExtApp.thisApp.EditPropertyOpt;
                    // The handler and external event are read from the current option before
                    // EditOpt is replaced and are attached to the new option afterwards, so later
                    // requests from the dialog keep reaching this handler.
                    var EditHandler = view.EditOpt.m_Handler;
                    var EditEvent = view.EditOpt.m_ExEvent;
                    bool cont = true;
                    // A clean dialog goes straight to picking. A dirty, valid one saves on Yes and
                    // drops the edits on No, and continues in both cases. A dirty, invalid one is
                    // not offered a save, and answering No stops here and leaves the dialog
                    // unchanged.
                    if (view.IsDirty)
                    {
                        if (view.IsValid)
                        {
                            if (MessageBox.Show("Save changes to Property Option?", "Save?", MessageBoxButton.YesNo, MessageBoxImage.Question) ==
                                MessageBoxResult.Yes)
                            {
                                SaveOption(uidoc);
                            }
                        }
                        else
                        {
                            if (MessageBox.Show("Discard changes to Property Option?", "Discard?", MessageBoxButton.YesNo, MessageBoxImage.Question) ==
                                MessageBoxResult.No)
                            {
                                cont = false;
                            }
                        }
                    }

                    if (cont)
                    {
                        // The dialog is hidden so the user can click in the model during
                        // PickObject. It is shown again whether or not the pick succeeds.
                        view.Visibility = Visibility.Hidden;
                        try
                        {
                            var filter = new SelObjectOptionFilter();
                            // Cancelling the pick makes PickObject throw, which lands in the catch
                            // below. EditOpt then still holds the previous option, and that option
                            // is what the label refresh after the catch redraws.
                            var pickedRef = uidoc.Selection.PickObject(ObjectType.Element, filter,
                                "Select Object to Add/Edit Property Option");
                            var elem = doc.GetElement(pickedRef);

                            var ids = new List<ElementId>();
                            ids.Add(elem.Id);
                            uidoc.Selection.SetElementIds(ids);

                            uidoc.RefreshActiveView();

                            view.ActiveView = doc.ActiveView;
                            view.EditOpt = OptionTools.GetPropertyOption(doc, elem, false);
                            view.EditOpt.Elems.Add(elem);
                            view.EditOpt.PrepareForEdit(doc);

                            // OriginalOpt is loaded from view.EditOpt.Elem rather than from the
                            // picked element, so both options refer to the element the edit option
                            // resolved to.
                            view.OriginalOpt = OptionTools.GetPropertyOption(doc, view.EditOpt.Elem, false);
                            view.OriginalOpt.Elems.Add(elem);
                            view.OriginalOpt.PrepareForEdit(doc);

                            view.SelElemCount = view.EditOpt.Elems.Count;
                            // This needs at least one condition. An empty Conditions list throws
                            // here, the error is logged as a warning, and the handler and event
                            // are then never attached to the new EditOpt.
                            view.EditOpt.SelCond = view.EditOpt.Conditions[0];

                            view.EditOpt.m_Handler = EditHandler;
                            view.EditOpt.m_ExEvent = EditEvent;
                        }
                        catch (Exception ex)
                        {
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
                Logger.LogCritical($"Error in EditPropertyOptHandler.Execute", ex);
            }

            // This allows the user to make additional changes in the dialog
            if (ExtApp.thisApp.EditPropertyOpt != null)
                ExtApp.thisApp.EditPropertyOpt.WaitingForRevit = false;
        }

        /// <summary>
        /// Saves the dialog's EditOpt, reloads OriginalOpt from the saved element, re-selects the
        /// option's elements and refreshes labels. All of this runs in one transaction group, so
        /// Assimilate merges it into a single undo entry.
        /// </summary>
        private void SaveOption(UIDocument uidoc)
        {
            Logger.LogDebug($"EditPropertyOptHandler.SaveOption");
            var doc = uidoc.Document;

            var EditOpt = ExtApp.thisApp.EditPropertyOpt.EditOpt;
            using (TransactionGroup tg = new TransactionGroup(doc, "Save Property Option"))
            {
                // If the group cannot start, nothing is saved and OriginalOpt keeps its old value.
                if (tg.Start() != TransactionStatus.Started)
                {
                    Logger.LogWarning($"Failed to start transaction group in EditPropertyOptHandler.SaveOption");
                    return;
                }

                OptionTools.SavePropertyOptions(doc, EditOpt);

                // reset the originalopt of the dialog
                ExtApp.thisApp.EditPropertyOpt.OriginalOpt = OptionTools.GetPropertyOption(doc, EditOpt.Elem, false);

                // re-select
                if (!(EditOpt.Elem is View) && !(EditOpt.Elem is ProjectInfo))
                {
                    // For a View or ProjectInfo element, neither the re-selection nor the label
                    // refresh runs. Elements that are no longer valid after the save are left out,
                    // and if none remain the selection is set to an empty list.
                    var ids = new List<ElementId>();
                    foreach (Element elem in EditOpt.Elems)
                    {
                        if (elem.IsValidObject)
                            ids.Add(elem.Id);
                    }
                    uidoc.Selection.SetElementIds(ids);

                    // refresh labels
                    RefreshLabels(doc, EditOpt);
                }

                tg.Assimilate();
            }
        }

        /// <summary>
        /// Labels are redrawn only when the option's element is neither the active view itself nor
        /// ProjectInfo. PropertyOptionLabel labels in the active view are deleted, and labels for
        /// this one option are added, in a single committed transaction.
        /// </summary>
        private void RefreshLabels(Document doc, PropertyOpt EditOpt)
        {
            Logger.LogDebug($"EditPropertyOptHandler.RefreshLabels");
            // The numeric id values are compared. For example, an option whose element id is 312,
            // viewed while the active view's id is also 312, skips the redraw.
            if (EditOpt.Elem.Id.Value != doc.ActiveView.Id.Value && !(EditOpt.Elem is ProjectInfo))
            {
                var opts = new List<PropertyOpt>();
                opts.Add(EditOpt);

                using (Transaction t = new Transaction(doc, "Refresh Property Option Labels"))
                {
                    // When SaveOption calls this, the transaction runs inside its open group and
                    // is merged with the save.
                    t.Start();

                    // delete existing labels
                    OptionLabelTools.DeleteOptionLabels(doc, "PropertyOptionLabel", doc.ActiveView);

                    // add new labels
                    OptionLabelTools.AddPropertyOptionLabels(doc, opts);

                    t.Commit();
                }
            }
        }

        public string GetName()
        {
            return null;
        }

        #endregion
    }
}
