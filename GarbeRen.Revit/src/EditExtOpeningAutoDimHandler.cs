/*
 * Runs the requests raised by the exterior opening auto dimension editing window inside Revit's
 * external event context, choosing the action from the public request field. All actions work on
 * the window held in ExtApp.thisApp.EditExtOpeningAutoDim and on its EditOpt, the option being
 * edited. Saving writes the option, reloads the OriginalOpt baseline and redraws the labels, all
 * inside one transaction group. Picking another element through SelDoorWindowFilter hides the
 * window, loads that element's option, and reattaches the event handler and external event to it.
 * Every call ends by clearing the window's WaitingForRevit flag.
 */
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;
using Autodesk.Revit.UI.Selection;
using Microsoft.VisualBasic.CompilerServices;
using System;
using System.Collections.Generic;
using System.Windows;
using ObjectType = Autodesk.Revit.UI.Selection.ObjectType;

namespace GarbeRen.Revit
{
    public class EditExtOpeningAutoDimHandler : IExternalEventHandler
    {
        /// <summary>
        /// Set by the caller before it raises the external event; Execute reads it once to choose
        /// the branch.
        /// </summary>
        public EditExtOpeningAutoDimRequest request = new EditExtOpeningAutoDimRequest();

        public Models.ExtOpeningAutoDimCond cond;

        public void Execute(UIApplication app)
        {
            Logger.LogInfo(nameof(EditExtOpeningAutoDimHandler) + "." + request);
            UIDocument uidoc = app.ActiveUIDocument;
            Document doc = uidoc.Document;
            try
            {
                if (request == EditExtOpeningAutoDimRequest.RefreshLabels)
                {
                    Models.ExtOpeningAutoDim EditOpt = ExtApp.thisApp.EditExtOpeningAutoDim.EditOpt;
                    RefreshLabels(doc, EditOpt);
                }
                else if (request == EditExtOpeningAutoDimRequest.Save)
                    SaveOption(uidoc);
                else if (request == EditExtOpeningAutoDimRequest.Close)
                {
                    ExtApp.thisApp.EditExtOpeningAutoDim.WaitingForRevit = false;
                    ExtApp.thisApp.EditExtOpeningAutoDim.Close();
                }
                else if (request == EditExtOpeningAutoDimRequest.SaveAndClose)
                {
                    // Saving runs first, so a save that throws jumps to the outer catch before
                    // Close is reached, and the window stays open.
                    SaveOption(uidoc);
                    ExtApp.thisApp.EditExtOpeningAutoDim.WaitingForRevit = false;
                    ExtApp.thisApp.EditExtOpeningAutoDim.Close();
                }
                else if (request == EditExtOpeningAutoDimRequest.PickAnotherExtOpeningAutoDimOpt)
                {
                    var edit = ExtApp.thisApp.EditExtOpeningAutoDim;

                    // The handler and external event live on the current EditOpt, which is
                    // replaced below by a newly loaded option, so they are kept here and
                    // reattached at the end of the pick.
                    var handler = edit.EditOpt.m_Handler;
                    var exEvent = edit.EditOpt.m_ExEvent;

                    bool Proceed = true;
                    // When there are unsaved changes, a valid option offers to save and either
                    // answer goes on to the pick. An invalid option can't be saved, so the user is
                    // asked to discard it, and answering No cancels the pick.
                    if (edit.IsDirty)
                    { 
                        if (edit.IsValid)
                        {
                            if (System.Windows.MessageBox.Show("Save changes to Exterior Auto Dimension Option?",
                                "Save?",
                                MessageBoxButton.YesNo,
                                MessageBoxImage.Question) == MessageBoxResult.Yes)
                                SaveOption(uidoc);
                        }
                        else
                        {
                            if (System.Windows.MessageBox.Show("Discard changes to Exterior Auto Dimension Option?",
                                "Discard?",
                                MessageBoxButton.YesNo,
                                MessageBoxImage.Question) == MessageBoxResult.No)
                                Proceed = false;
                        }
                    }

                    if (Proceed)
                    {
                        // The window is hidden while the user picks in the model and is shown
                        // again afterwards, whether or not the pick worked.
                        edit.Visibility = System.Windows.Visibility.Collapsed;
                        try
                        {
                            ISelectionFilter selFilter = new SelDoorWindowFilter();
                            // Pressing Esc makes PickObject throw an OperationCanceledException.
                            // The catch below logs it, and EditOpt keeps its previous value
                            // because the assignment is never reached.
                            Reference r = uidoc.Selection.PickObject(ObjectType.Element, selFilter, "Select Object to Add/Edit Exterior Auto Dimension Option");
                            Element el = doc.GetElement(r);
                            List<ElementId> iIds = new List<ElementId>();
                            iIds.Add(el.Id);
                            // Selecting only the picked element shows the user which element the
                            // loaded option belongs to.
                            uidoc.Selection.SetElementIds(iIds);
                            uidoc.RefreshActiveView();

                            edit.EditOpt = AutoDimTools.GetExtOpeningAutoDim(doc, el);
                            edit.EditOpt.Elems.Add(el);
                            edit.EditOpt.PrepareForEdit(doc);

                            // OriginalOpt is loaded by a second call for EditOpt.Elem and is
                            // prepared the same way, which gives the window the option's values as
                            // stored.
                            edit.OriginalOpt = AutoDimTools.GetExtOpeningAutoDim(doc, edit.EditOpt.Elem);
                            edit.OriginalOpt.Elems.Add(el);
                            edit.OriginalOpt.PrepareForEdit(doc);

                            edit.SelElemCount = edit.EditOpt.Elems.Count;
                            // Expects at least one condition; the first one becomes the selected
                            // condition in the window.
                            edit.SelCond = edit.EditOpt.Conditions[0];

                            // Reattaching these means later requests from the window still reach
                            // this handler through the same external event.
                            edit.EditOpt.m_Handler = handler;
                            edit.EditOpt.m_ExEvent = exEvent;
                        }
                        catch (Exception ex)
                        {
                            // The ProjectData calls set and then clear the error state kept by the
                            // Visual Basic runtime; the exception itself is only logged as a
                            // warning.
                            ProjectData.SetProjectError(ex);
                            Logger.LogWarning(ex);
                            ProjectData.ClearProjectError();
                        }
                        edit.Visibility = System.Windows.Visibility.Visible;
                        // Labels are redrawn for whatever EditOpt now holds: the new option after
                        // a successful pick, or the previous one if the pick failed.
                        RefreshLabels(doc, edit.EditOpt);
                    }
                }
            }
            catch (Exception exOuter)
            {
                ProjectData.SetProjectError(exOuter);
                Logger.LogCritical("Error in " + nameof(EditExtOpeningAutoDimHandler) + ".Execute", exOuter);
                ProjectData.ClearProjectError();
            }
            // Runs after every request, including ones that threw, so the window is not left
            // waiting; the null check guards against a missing window.
            if (ExtApp.thisApp.EditExtOpeningAutoDim != null)
                ExtApp.thisApp.EditExtOpeningAutoDim.WaitingForRevit = false;
        }

        /// <summary>
        /// Writes EditOpt and resets the baseline and labels inside a TransactionGroup, whose
        /// Assimilate merges the inner transactions into one undo step. If anything throws before
        /// Assimilate, disposing the group rolls back what it started.
        /// </summary>
        private void SaveOption(UIDocument uidoc)
        {
            Logger.LogDebug(nameof(EditExtOpeningAutoDimHandler) + "." + nameof(SaveOption));
            Document doc = uidoc.Document;
            Models.ExtOpeningAutoDim? EditOpt = ExtApp.thisApp.EditExtOpeningAutoDim.EditOpt;
            using (var tg = new TransactionGroup(doc, "Save Exterior Opening Auto Dim"))
            {
                tg.Start();
                AutoDimTools.SaveExtOpeningAutoDims(doc, EditOpt);

                // Each condition's stored ViewId is synced to the view chosen in the window.
                foreach (Models.ExtOpeningAutoDimCond cond in EditOpt.Conditions)
                    cond.ViewId = cond.SelView.Id;

                // Reloading OriginalOpt from the document makes the values just saved the new
                // baseline.
                ExtApp.thisApp.EditExtOpeningAutoDim.OriginalOpt = AutoDimTools.GetExtOpeningAutoDim(doc, EditOpt.Elem);
                ExtApp.thisApp.EditExtOpeningAutoDim.OriginalOpt.PrepareForEdit(doc);

                List<ElementId> iIds = new List<ElementId>();
                foreach (Element el in EditOpt.Elems)
                {
                    // Elements deleted since they were picked are no longer valid objects, so they
                    // are left out of the selection.
                    if (el.IsValidObject)
                        iIds.Add(el.Id);
                }
                uidoc.Selection.SetElementIds(iIds);

                RefreshLabels(doc, EditOpt);
                tg.Assimilate();
            }
        }

        /// <summary>
        /// Label changes modify the document and need their own transaction. Old labels tagged
        /// ExtOpeningAutoDimLabel in the active view are removed before labels for this one option
        /// are added, so repeated refreshes don't stack.
        /// </summary>
        void RefreshLabels(Document doc, Models.ExtOpeningAutoDim EditOpt)
        {
            Logger.LogDebug(nameof(EditExtOpeningAutoDimHandler) + "." + nameof(RefreshLabels));
            var exOpts = new List<Models.ExtOpeningAutoDim> { EditOpt };
            using (Transaction trans = new Transaction(doc, "Refresh Exterior Opening Auto Dim Labels"))
            {
                trans.Start();
                OptionLabelTools.DeleteOptionLabels(doc, "ExtOpeningAutoDimLabel", doc.ActiveView);
                OptionLabelTools.AddExtOpeningAutoDimLabels(doc, exOpts);
                trans.Commit();
            }
        }

        public string GetName()
        {
            return null;
        }
    }
}
