/*
 * Carries out Transform Option dialog requests in Revit's API context. Two requests let the user
 * pick reference planes, which are stored on the condition in the public cond field: an
 * intersecting pair for rotation, or one plane for mirroring. The other requests refresh labels,
 * save, close, save and close, or load the Transform Option of a newly picked element into the
 * dialog at ExtApp.thisApp.EditTransformOpt. SaveOption groups the save, re-selection and label
 * refresh into one undo entry. Every call ends by clearing WaitingForRevit so the dialog accepts
 * input again.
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
    public class EditTransOptHandler : IExternalEventHandler
    {
        /// <summary>
        /// Execute only reads this field and never clears it.
        /// </summary>
        public EditTransOptRequest request;
        /// <summary>
        /// The plane-pick branches write through this condition, so it has to be set before those
        /// requests run. If it is null, the assignment throws inside the pick try and is logged as
        /// a warning.
        /// </summary>
        public TransformOptCond cond;

        #region IExternalEventHandler Members

        public void Execute(UIApplication app)
        {
            Logger.LogInfo($"EditTransOptHandler.{request.ToString()}");

            var uidoc = app.ActiveUIDocument;
            var doc = uidoc.Document;
            // Exceptions that escape a branch are logged as critical and swallowed, so the
            // WaitingForRevit reset at the end still runs.
            try
            {
                if (request == EditTransOptRequest.SelRotatePlanes)
                {
                    // The dialog is hidden for both picks and shown again afterwards, including
                    // when either pick is cancelled.
                    ExtApp.thisApp.EditTransformOpt.Visibility = Visibility.Hidden;
                    var filter = new SelReferencePlaneFilter();
                    try
                    {
                        var fromRef = uidoc.Selection.PickObject(ObjectType.Element, filter,
                            "Select First Reference Plane");
                        var fromElem = doc.GetElement(fromRef);
                        // Cancelling the second pick lands in this inner catch after the first
                        // plane was chosen. In that case nothing is written to cond.
                        try
                        {
                            var toRef = uidoc.Selection.PickObject(ObjectType.Element, filter,
                                "Select Second Reference Plane");
                            var toElem = doc.GetElement(toRef);

                            // Picking the same plane twice gives the same message as planes that
                            // do not intersect.
                            if (fromRef.ElementId != toRef.ElementId)
                            {
                                // need to check if they intersect
                                var rp1 = fromElem as ReferencePlane;
                                var rp2 = toElem as ReferencePlane;
                                // Each plane is turned into a line and the two lines are
                                // intersected. A null result means no intersection point, and cond
                                // is left unchanged.
                                XYZ Int = ProjectTools.GetIntersect(ProjectTools.GetLineFromRefPlane(rp1), (ProjectTools.GetLineFromRefPlane(rp2)));
                                if (Int != null)
                                {
                                    // Both planes and the flag are written together, and only
                                    // after the intersection check passes.
                                    this.cond.RotatePlane1 = rp1;
                                    this.cond.RotatePlane2 = rp2;
                                    this.cond.RotatePlanesSet = true;
                                }
                                else
                                {
                                    TaskDialog.Show("Improper Selection", "Reference Planes must intersect.");
                                }
                            }
                            else
                            {
                                TaskDialog.Show("Improper Selection", "Reference Planes must intersect.");
                            }
                        }
                        catch (Exception ex)
                        {
                            Logger.LogWarning(ex);
                        }
                    }
                    catch (Exception ex)
                    {
                        Logger.LogWarning(ex);
                    }
                    ExtApp.thisApp.EditTransformOpt.Visibility = Visibility.Visible;
                }
                else if (request == EditTransOptRequest.SelMirrorPlane)
                {
                    ExtApp.thisApp.EditTransformOpt.Visibility = Visibility.Hidden;
                    var filter = new SelReferencePlaneFilter();
                    try
                    {
                        var ObjRef = uidoc.Selection.PickObject(ObjectType.Element, filter,
                            "Select Reference Plane");
                        var Elem = doc.GetElement(ObjRef);
                        // The picked element is stored with an as-cast, and MirrorPlaneSet is
                        // raised right after it.
                        this.cond.MirrorPlane = Elem as ReferencePlane;
                        this.cond.MirrorPlaneSet = true;
                    }
                    catch (Exception ex)
                    {
                        Logger.LogWarning(ex);
                    }
                    ExtApp.thisApp.EditTransformOpt.Visibility = Visibility.Visible;
                }
                else if (request == EditTransOptRequest.RefreshLabels)
                {
                    // Get EditOpt
                    var EditOpt = ExtApp.thisApp.EditTransformOpt.EditOpt;
                    RefreshLabels(doc, EditOpt);
                }
                else if (request == EditTransOptRequest.Save)
                {
                    // Save option
                    SaveOption(uidoc);
                }
                else if (request == EditTransOptRequest.Close)
                {
                    // Close dialog
                    ExtApp.thisApp.EditTransformOpt.WaitingForRevit = false;
                    // WaitingForRevit is cleared before Close, so the dialog is not left marked as
                    // waiting.
                    ExtApp.thisApp.EditTransformOpt.Close();
                }
                else if (request == EditTransOptRequest.SaveAndClose)
                {
                    // Save option
                    SaveOption(uidoc);
                    ExtApp.thisApp.EditTransformOpt.WaitingForRevit = false;
                    // Close follows SaveOption directly, so an exception during the save skips it
                    // through the outer catch and leaves the dialog open.
                    ExtApp.thisApp.EditTransformOpt.Close();
                }
                else if (request == EditTransOptRequest.PickAnotherTransformOpt)
                {
                    var view = ExtApp.thisApp.EditTransformOpt;
                    bool cont = true;
                    // A clean dialog picks right away. A dirty, valid dialog saves on Yes and
                    // continues without saving on No. A dirty, invalid dialog stays as it is on
                    // No.
                    if (view.IsDirty)
                    {
                        if (view.IsValid)
                        {
                            if (MessageBox.Show("Save changes to Transform Option?", "Save?", MessageBoxButton.YesNo, MessageBoxImage.Question) ==
                                MessageBoxResult.Yes)
                            {
                                SaveOption(uidoc);
                            }
                        }
                        else
                        {
                            if (MessageBox.Show("Discard changes to Transform Option?", "Discard?", MessageBoxButton.YesNo, MessageBoxImage.Question) ==
                                MessageBoxResult.No)
                            {
                                cont = false;
                            }
                        }
                    }

                    if (cont)
                    {
                        view.Visibility = Visibility.Hidden;
                        // The handler and event of the current option are kept so they can be
                        // attached to the replacement option, which keeps later dialog requests
                        // reaching this handler.
                        var EditHandler = view.EditOpt.m_Handler;
                        var EditEvent = view.EditOpt.m_ExEvent;
                        try
                        {
                            var filter = new SelObjectOptionFilter();
                            // Cancelling this pick throws, so none of the assignments below run
                            // and the previous EditOpt stays in the dialog.
                            var pickedRef = uidoc.Selection.PickObject(ObjectType.Element, filter,
                                "Select Object to Add/Edit Transform Option");
                            var elem = doc.GetElement(pickedRef);

                            var ids = new List<ElementId>();
                            ids.Add(elem.Id);
                            uidoc.Selection.SetElementIds(ids);

                            uidoc.RefreshActiveView();

                            view.ActiveView = doc.ActiveView;
                            view.EditOpt = OptionTools.GetTransformOption(doc, elem);
                            view.EditOpt.Elems.Add(elem);

                            // OriginalOpt is loaded from view.EditOpt.Elem, not from the picked
                            // element.
                            view.OriginalOpt = OptionTools.GetTransformOption(doc, view.EditOpt.Elem);
                            view.OriginalOpt.Elems.Add(elem);

                            view.SelElemCount = view.EditOpt.Elems.Count;
                            // The first condition goes to the dialog's SelCond, not to
                            // EditOpt.SelCond. An empty Conditions list throws here, and the
                            // handler and event are then not reattached.
                            view.SelCond = view.EditOpt.Conditions[0];

                            view.EditOpt.m_Handler = EditHandler;
                            view.EditOpt.m_ExEvent = EditEvent;
                        }
                        catch (Exception ex)
                        {
                            // Any failure in picking or loading, a cancelled pick included, shows
                            // this message box and is logged before the dialog reappears.
                            MessageBox.Show("An error occurred while saving changes to Transform Option. " +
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
                Logger.LogCritical($"Error in EditTransOptHandler.Execute", ex);
            }

            // This allows the user to make additional changes in the dialog
            if (ExtApp.thisApp.EditTransformOpt != null)
                ExtApp.thisApp.EditTransformOpt.WaitingForRevit = false;
        }

        /// <summary>
        /// Saves EditOpt, reloads OriginalOpt from the saved element, re-selects the still-valid
        /// elements and redraws labels. All of this runs inside one transaction group, which
        /// Assimilate merges into a single undo entry.
        /// </summary>
        private void SaveOption(UIDocument uidoc)
        {
            Logger.LogDebug($"EditTransOptHandler.SaveOption");
            var doc = uidoc.Document;

            var EditOpt = ExtApp.thisApp.EditTransformOpt.EditOpt;
            using (TransactionGroup tg = new TransactionGroup(doc, "Save Transform Option"))
            {
                tg.Start();

                OptionTools.SaveTransformOptions(doc, EditOpt);

                // reset the originalopt of the dialog
                ExtApp.thisApp.EditTransformOpt.OriginalOpt = OptionTools.GetTransformOption(doc, EditOpt.Elem);

                // re-select
                var ids = new List<ElementId>();
                // Elements invalidated by the save are skipped, so only live ids are selected. If
                // none remain, the selection becomes empty.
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
        /// TransformOptionLabel labels in the active view and adds labels for this one option, in a
        /// single committed transaction.
        /// </summary>
        private void RefreshLabels(Document doc, TransformOpt EditOpt)
        {
            Logger.LogDebug($"EditTransOptHandler.RefreshLabels");
            var opts = new List<TransformOpt>();
            opts.Add(EditOpt);

            using (Transaction t = new Transaction(doc, "Refresh Transform Option Labels"))
            {
                t.Start();

                // delete existing labels
                OptionLabelTools.DeleteOptionLabels(doc, "TransformOptionLabel", doc.ActiveView);

                // add new labels
                OptionLabelTools.AddTransformOptionLabels(doc, opts);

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
