/*
 * Carries out the Transform Option editor's requests in Revit's API context. The modeless window
 * ExtApp.thisApp.EditTransformOpt sets request, and cond for plane picks, then raises the
 * ExternalEvent, after which Revit calls Execute. Two branches let the user pick reference planes
 * into cond: two intersecting planes for a rotation, or one plane for a mirror. The other branches
 * refresh labels, save through OptionTools.SaveTransformOptions inside one transaction group,
 * close the window, or swap in options read from another picked element while keeping the existing
 * handler and event. Execute clears WaitingForRevit after every request.
 */
using GarbeRen.Revit.Models;
using GarbeRen.Revit.Outlets;
using GarbeRen.Revit.Views;
using System;
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;
using Autodesk.Revit.UI.Selection;
using System.Collections.Generic;
using System.Windows;

namespace GarbeRen.Revit
{
    /// <summary>
    /// Revit invokes Execute only when the paired ExternalEvent is raised; the transform-option
    /// window cannot edit the document directly.
    /// </summary>
    public class EditTransOptHandler : IExternalEventHandler
    {
        /// <summary>
        /// Execute reads this once per call to pick its branch; a value matching no branch only
        /// clears WaitingForRevit.
        /// </summary>
        public EditTransOptRequest request;
        /// <summary>
        /// The condition that the SelRotatePlanes and SelMirrorPlane branches write their picked
        /// planes into, so it must be set before those requests are raised.
        /// </summary>
        public TransformOptCond cond;

        public void Execute(UIApplication app)
        {
            Logger.LogInfo($"{nameof(EditTransOptHandler)}.{request.ToString()}");
            {
                var withBlock = app.ActiveUIDocument;
                var withBlock1= withBlock.Document;

                try
                {
                    if (request == EditTransOptRequest.SelRotatePlanes)
                    {
                        var winTransOpt = ExtApp.thisApp.EditTransformOpt;
                        // The window is hidden while the user picks in the model and made visible
                        // again afterwards, whatever the outcome.
                        winTransOpt.Visibility = Visibility.Collapsed;

                        ISelectionFilter selFilter = new SelReferencePlaneFilter();

                        // The outer catch handles a cancelled first pick and the inner catch a
                        // cancelled second pick. In both cases the failure is logged and nothing
                        // is written to cond.
                        try
                        {
                            var pick1 = withBlock.Selection.PickObject(ObjectType.Element, selFilter, "Select First Reference Plane");
                            Element elem1 = withBlock1.GetElement(pick1);

                            try
                            {
                                var pick2 = withBlock.Selection.PickObject(ObjectType.Element, selFilter, "Select Second Reference Plane");
                                Element elem2 = withBlock1.GetElement(pick2);

                                // Picking the same plane twice is rejected with the same "must
                                // intersect" message as a pair whose lines do not meet.
                                if (pick1.ElementId != pick2.ElementId)
                                {
                                    // Each plane is turned into a line with GetLineFromRefPlane
                                    // and the two lines go to GetIntersect, and a null result
                                    // rejects the pair. The direct casts rely on the selection
                                    // filter letting only reference planes through.
                                    XYZ intersectPoint = ProjectTools.GetIntersect(ProjectTools.GetLineFromRefPlane((ReferencePlane)elem1), ProjectTools.GetLineFromRefPlane((ReferencePlane)elem2));

                                    if (intersectPoint != null)
                                    {
                                        // Both planes and RotatePlanesSet are written only
                                        // together, after a valid intersection. A rejected or
                                        // cancelled selection leaves any earlier rotate planes in
                                        // place.
                                        cond.RotatePlane1 = elem1 as ReferencePlane;
                                        cond.RotatePlane2 = elem2 as ReferencePlane;
                                        cond.RotatePlanesSet = true;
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

                        winTransOpt.Visibility = Visibility.Visible;
                    }
                    else if (request == EditTransOptRequest.SelMirrorPlane)
                    {
                        var winTransOpt = ExtApp.thisApp.EditTransformOpt;
                        winTransOpt.Visibility = Visibility.Collapsed;

                        ISelectionFilter selFilter = new SelReferencePlaneFilter();
                        
                        try
                        {
                            // A mirror needs a single plane, so there is no intersection test.
                            // Cancelling throws before MirrorPlane or MirrorPlaneSet change.
                            var pick = withBlock.Selection.PickObject(ObjectType.Element, selFilter, "Select Reference Plane");
                            Element elem = withBlock1.GetElement(pick);
                            cond.MirrorPlane = elem as ReferencePlane;
                            cond.MirrorPlaneSet = true;
                        }
                        catch (Exception ex)
                        {
                            Logger.LogWarning(ex);
                        }

                        winTransOpt.Visibility = Visibility.Visible;
                    }
                    else if (request == EditTransOptRequest.RefreshLabels)
                    {
                        // Redraws labels for the window's current option without saving anything.
                        TransformOpt editOpt = ExtApp.thisApp.EditTransformOpt.EditOpt;

                        RefreshLabels(withBlock1, editOpt);
                    }
                    else if (request == EditTransOptRequest.Save)
                    {
                        // Saving keeps the window open; SaveAndClose below saves first and then
                        // closes.
                        SaveOption(withBlock);
                    }
                    else if (request == EditTransOptRequest.Close)
                    {
                        ExtApp.thisApp.EditTransformOpt.WaitingForRevit = false;
                        ExtApp.thisApp.EditTransformOpt.Close();
                    }
                    else if (request == EditTransOptRequest.SaveAndClose)
                    {
                        SaveOption(withBlock);
                        ExtApp.thisApp.EditTransformOpt.WaitingForRevit = false;
                        ExtApp.thisApp.EditTransformOpt.Close();
                    }
                    else if (request == EditTransOptRequest.PickAnotherTransformOpt)
                    {
                        var withBlock2 = ExtApp.thisApp.EditTransformOpt;
                        bool doit = true;

                        // A valid dirty option may be saved before switching, and answering No
                        // drops the edits. An invalid one can only be discarded, and answering No
                        // cancels the pick.
                        if (withBlock2.IsDirty)
                        {
                            if (withBlock2.IsValid)
                            {
                                if (MessageBox.Show("Save changes to Transform Option?", "Save?", MessageBoxButton.YesNo, MessageBoxImage.Question) == MessageBoxResult.Yes)
                                    SaveOption(withBlock);
                            }
                            else
                            {
                                if (MessageBox.Show("Discard changes to Transform Option?", "Discard?", MessageBoxButton.YesNo, MessageBoxImage.Question) == MessageBoxResult.No)
                                    doit = false;
                            }
                        }

                        if (doit)
                        {
                            withBlock2.Visibility = Visibility.Collapsed;

                            // Taken from the current option before it is replaced, then put back
                            // on the new EditOpt at the end of the try.
                            EditTransOptHandler handler = withBlock2.EditOpt.m_Handler;
                            ExternalEvent exEvent = withBlock2.EditOpt.m_ExEvent;

                            try
                            {
                                ISelectionFilter selFilter = new SelObjectOptionFilter();
                                // PickObject throws on cancel, which skips the rest of the block
                                // and leaves EditOpt unchanged.
                                var pick = withBlock.Selection.PickObject(ObjectType.Element, selFilter, "Select Object to Add/Edit Transform Option");
                                Element elem = withBlock1.GetElement(pick);
                                List<ElementId> elemIds = new List<ElementId>();
                                elemIds.Add(elem.Id);

                                // Selects only the picked element and redraws the view so it is
                                // highlighted when the window returns.
                                withBlock.Selection.SetElementIds(elemIds);
                                withBlock.RefreshActiveView();

                                withBlock2.ActiveView = withBlock1.ActiveView;
                                withBlock2.EditOpt = OptionTools.GetTransformOption(withBlock1, elem);
                                withBlock2.EditOpt.Elems.Add(elem);
                                // OriginalOpt is read through the element GetTransformOption
                                // resolved (EditOpt.Elem), and also gets the picked element in its
                                // Elems.
                                withBlock2.OriginalOpt = OptionTools.GetTransformOption(withBlock1, withBlock2.EditOpt.Elem);
                                withBlock2.OriginalOpt.Elems.Add(elem);
                                withBlock2.SelElemCount = withBlock2.EditOpt.Elems.Count;
                                // The first condition becomes the window's selected condition. An
                                // empty Conditions list throws here, and the catch runs before the
                                // handler and event are reattached.
                                withBlock2.SelCond = withBlock2.EditOpt.Conditions[0];
                                withBlock2.EditOpt.m_Handler = handler;
                                withBlock2.EditOpt.m_ExEvent = exEvent;
                            }
                            catch (Exception ex)
                            {
                                // Any failure in the pick block, including a cancelled pick, shows
                                // this message and is then logged.
                                MessageBox.Show("An error occurred while saving changes to Transform Option. The error has been logged for further investigation.");

                                Logger.LogWarning(ex);
                            }

                            withBlock2.Visibility = Visibility.Visible;
                            // Labels are redrawn for whatever EditOpt holds after the pick, new or
                            // unchanged.
                            RefreshLabels(withBlock1, withBlock2.EditOpt);
                        }
                    }
                }
                catch (Exception ex)
                {
                    Logger.LogCritical($"Error in {nameof(EditTransOptHandler)}.Execute", ex);
                }
            }

            // Outside the try, so the flag is cleared after every request, even one that threw.
            if (ExtApp.thisApp.EditTransformOpt != null)
                ExtApp.thisApp.EditTransformOpt.WaitingForRevit = false;
        }

        /// <summary>
        /// The save, reselection and label refresh run in one TransactionGroup that Assimilate
        /// merges into a single undo entry. If something throws before Assimilate, disposing the
        /// group rolls it back. The Start result is not checked.
        /// </summary>
        void SaveOption(UIDocument uidoc)
        {
            Logger.LogDebug($"{nameof(EditTransOptHandler)}.{nameof(SaveOption)}");
            {
                var withBlock = uidoc.Document;

                TransformOpt transOpt = ExtApp.thisApp.EditTransformOpt.EditOpt;

                using (TransactionGroup tg = new TransactionGroup(withBlock, "Save Transform Option"))
                {
                    tg.Start();

                    OptionTools.SaveTransformOptions(withBlock, transOpt);

                    // The stored option is read back and becomes the window's new OriginalOpt
                    // baseline.
                    ExtApp.thisApp.EditTransformOpt.OriginalOpt = OptionTools.GetTransformOption(withBlock, transOpt.Elem);

                    List<ElementId> elemIds = new List<ElementId>();

                    // Entries whose elements have since been deleted fail IsValidObject and are
                    // not reselected.
                    foreach (Element elem in transOpt.Elems)
                    {
                        if (elem.IsValidObject)
                            elemIds.Add(elem.Id);
                    }

                    uidoc.Selection.SetElementIds(elemIds);

                    // The label transaction opened by RefreshLabels runs inside the group, so it
                    // undoes together with the save.
                    RefreshLabels(withBlock, transOpt);

                    tg.Assimilate();
                }
            }
        }

        /// <summary>
        /// Runs for any element kind. It deletes the "TransformOptionLabel" labels in the active
        /// view, then adds labels for the single option passed in, all in one transaction.
        /// </summary>
        void RefreshLabels(Document doc, TransformOpt EditOpt)
        {
            Logger.LogDebug($"{nameof(EditTransOptHandler)}.{nameof(RefreshLabels)}");

            List<TransformOpt> transOpts = new List<TransformOpt>();

            transOpts.Add(EditOpt);

            using (Transaction t = new Transaction(doc, "Refresh Transform Option Labels"))
            {
                t.Start();

                OptionLabelTools.DeleteOptionLabels(doc, "TransformOptionLabel", doc.ActiveView);
                OptionLabelTools.AddTransformOptionLabels(doc, transOpts);

                t.Commit();
            }
        }

        public string GetName()
        {
            return null;
        }
    }
}
