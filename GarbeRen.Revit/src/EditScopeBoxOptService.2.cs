/*
 * Drives the scope box option editor. The user picks pairs of reference planes, and the point
 * where their lines cross becomes the option's 'from' or 'to' point. The class also saves the
 * option, switches the dialog to another scope box and closes it. All methods work on objects held
 * by the handler given to the constructor, chiefly its sbo and sboc, so a plane pick, save or
 * switch changes what later calls see. Picks run with the modeless dialog collapsed. Successful
 * plane selection, save, switching and closing end by refreshing or deleting the labels in their
 * own transactions, so no other Transaction may be open when they run.
 */
using GarbeRen.Revit.Models;
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;
using Autodesk.Revit.UI.Selection;
using GarbeRen.DataIsolation.Interfaces;
using GarbeRen.DataIsolation.Models;
using GarbeRen.Revit.Views;
using Microsoft.VisualBasic.CompilerServices;
using System;
using System.Collections.Generic;
using System.Windows;
using ObjectType = Autodesk.Revit.UI.Selection.ObjectType;

namespace GarbeRen.Revit
{
    public class EditScopeBoxOptService
    {
        /// <summary>
        /// Shared with the caller: its request chooses which plane pair a pick fills, sboc holds
        /// the picked planes and points, and sbo is the option that is saved and labelled.
        /// </summary>
        public EditScopeBoxOptHandler editScopeBoxOptHandler;

        public EditScopeBoxOptService(EditScopeBoxOptHandler handler)
        {
            editScopeBoxOptHandler = handler;
        }

        /// <summary>
        /// Gets two distinct reference planes from the user and, when their lines meet, stores them
        /// as the 'from' or 'to' pair according to the handler's request; any other request value
        /// leaves the state untouched. Cancelling either pick throws out of PickObject; the
        /// exception is logged and the method still falls through to show the dialog again.
        /// </summary>
        public void HandleSelectPlanes(UIDocument uidoc, Document doc)
        {
            Logger.LogDebug($"{nameof(EditScopeBoxOptService)}.{nameof(HandleSelectPlanes)}");
            // The dialog is collapsed so the user can click in the model view; it is made visible
            // again at the end whatever happens in the picks.
            ExtApp.thisApp.EditScopeBoxOpt.Visibility = System.Windows.Visibility.Collapsed;
            ISelectionFilter selFilter = new SelReferencePlaneFilter();
            ProjectInfo pi = doc.ProjectInformation;
            IElementDao ed = ElementDaoFactory.Create(pi);
            // The entity read from project information holds the sub-category id that
            // SetReferencePlaneSubCategory applies to the picked planes; it is fetched once here
            // and passed down.
            IEntityDao ent = ed.GetEntity(SchemaProvider.ReferencePlaneSubCategorySchema());

            try
            {
                Reference selref1 = uidoc.Selection.PickObject(ObjectType.Element, selFilter, "Select First Reference Plane");
                Element elem1 = doc.GetElement(selref1);

                try
                {
                    Reference selref2 = uidoc.Selection.PickObject(ObjectType.Element, selFilter, "Select Second Reference Plane");
                    Element elem2 = doc.GetElement(selref2);

                    // Picking the same plane twice gets the same message as planes that do not
                    // meet, since one plane cannot give a crossing point.
                    if (selref1.ElementId != selref2.ElementId)
                    {
                        // Each plane is turned into a line and the two lines are intersected; the
                        // casts need both picked elements to be ReferencePlane instances,
                        // otherwise InvalidCastException is thrown and the inner catch logs it.
                        XYZ xyzIntersect = ProjectTools.GetIntersect(ProjectTools.GetLineFromRefPlane((ReferencePlane)elem1), ProjectTools.GetLineFromRefPlane((ReferencePlane)elem2));

                        // A null result is treated as no intersection and reported to the user.
                        if (xyzIntersect is object)
                        {
                            if (editScopeBoxOptHandler.request == EditScopeBoxOptRequest.SelFromPlanes)
                                HandleFromPlanesSelection(doc, ent, elem1, elem2, xyzIntersect);
                            else if (editScopeBoxOptHandler.request == EditScopeBoxOptRequest.SelToPlanes)
                                HandleToPlanesSelection(doc, ent, elem1, elem2, xyzIntersect);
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

            ExtApp.thisApp.EditScopeBoxOpt.Visibility = System.Windows.Visibility.Visible;
        }

        public void HandleFromPlanesSelection(Document doc, IEntityDao ent, Element elem1, Element elem2, XYZ xyzIntersect)
        {
            Logger.LogDebug($"{nameof(EditScopeBoxOptService)}.{nameof(HandleFromPlanesSelection)}");
            // The new point is refused when a 'to' pair is already set and yields the same point;
            // points are compared by their ToString text, so they count as equal when their
            // formatted coordinates match.
            if (editScopeBoxOptHandler.sboc.ToPlanesSet && xyzIntersect.ToString() == ProjectTools.GetIntersect(ProjectTools.GetLineFromRefPlane(editScopeBoxOptHandler.sboc.ToPlane1), ProjectTools.GetLineFromRefPlane(editScopeBoxOptHandler.sboc.ToPlane2)).ToString())
                TaskDialog.Show("Improper Selection", "'From' and 'To' points cannot be the same.");
            else
            {
                // Only after the check passes are the planes, the set flag and the point stored
                // together, so HandleToPlanesSelection can later rebuild this point from
                // FromPlane1 and FromPlane2.
                editScopeBoxOptHandler.sboc.FromPlane1 = (ReferencePlane)elem1;
                editScopeBoxOptHandler.sboc.FromPlane2 = (ReferencePlane)elem2;
                editScopeBoxOptHandler.sboc.FromPlanesSet = true;
                editScopeBoxOptHandler.sboc.xyzFrom = xyzIntersect;
                // Each picked plane gets the stored sub-category if it has none yet; each call
                // runs its own transaction, and the labels are rebuilt afterwards to show the new
                // point.
                SetReferencePlaneSubCategory(doc, ent, editScopeBoxOptHandler.sboc.FromPlane1);
                SetReferencePlaneSubCategory(doc, ent, editScopeBoxOptHandler.sboc.FromPlane2);
                RefreshLabels(doc);
            }
        }

        /// <summary>
        /// Mirror of HandleFromPlanesSelection with the roles swapped: the new point is checked
        /// against the 'from' pair and the 'to' fields are filled.
        /// </summary>
        public void HandleToPlanesSelection(Document doc, IEntityDao ent, Element elem1, Element elem2, XYZ xyzIntersect)
        {
            Logger.LogDebug($"{nameof(EditScopeBoxOptService)}.{nameof(HandleToPlanesSelection)}");
            if (editScopeBoxOptHandler.sboc.FromPlanesSet && xyzIntersect.ToString() == ProjectTools.GetIntersect(ProjectTools.GetLineFromRefPlane(editScopeBoxOptHandler.sboc.FromPlane1), ProjectTools.GetLineFromRefPlane(editScopeBoxOptHandler.sboc.FromPlane2)).ToString())
                TaskDialog.Show("Improper Selection", "'From' and 'To' points cannot be the same.");
            else
            {
                editScopeBoxOptHandler.sboc.ToPlane1 = (ReferencePlane)elem1;
                editScopeBoxOptHandler.sboc.ToPlane2 = (ReferencePlane)elem2;
                editScopeBoxOptHandler.sboc.ToPlanesSet = true;
                editScopeBoxOptHandler.sboc.xyzTo = xyzIntersect;
                SetReferencePlaneSubCategory(doc, ent, editScopeBoxOptHandler.sboc.ToPlane1);
                SetReferencePlaneSubCategory(doc, ent, editScopeBoxOptHandler.sboc.ToPlane2);
                RefreshLabels(doc);
            }
        }

        /// <summary>
        /// Gives a reference plane the sub-category whose ElementId is stored in the entity's
        /// "Value" field, but only when the plane's parameter holds a negative id value, as
        /// InvalidElementId (-1) does. A plane that already has one is left as is, and so is every
        /// plane when the entity is invalid.
        /// </summary>
        public void SetReferencePlaneSubCategory(Document doc, IEntityDao ent, Element plane)
        {
            Logger.LogDebug($"{nameof(EditScopeBoxOptService)}.{nameof(SetReferencePlaneSubCategory)}");
            var param = plane.get_Parameter((BuiltInParameter)(-1006220));

            if ((param.AsElementId().Value) < 0)
            {
                if (ent.IsValid())
                {
                    using Transaction trans = new(doc, "Set reference plan sub category");

                    // The write needs its own transaction, so this must run while no other
                    // Transaction is open on the document.
                    trans.Start();

                    try
                    {
                        var id = ent.Get<ElementId>("Value");
                        param.Set(id);
                        trans.Commit();
                    }
                    catch (Exception ex)
                    {
                        // A failed read or set rolls back, leaving the plane unchanged, and
                        // nothing is rethrown to the caller.
                        trans.RollBack();
                    }
                }
            }
        }

        /// <summary>
        /// Saves the handler's sbo; on success the scope box becomes the current selection in the
        /// model and the labels are rebuilt inside the same group.
        /// </summary>
        public void HandleSave(Document doc, UIDocument uidoc)
        {
            Logger.LogDebug($"{nameof(EditScopeBoxOptService)}.{nameof(HandleSave)}");
            // The group is assimilated so that the save and the label refresh appear as one undo
            // step named "Save Scope Box Option". A message filled in by the save is shown and the
            // group is rolled back.
            using (TransactionGroup transGroup = new TransactionGroup(doc, "Save Scope Box Option"))
            {
                transGroup.Start();
                string message = "";
                OptionTools.SaveScopeBoxOption(doc, editScopeBoxOptHandler.sbo, ref message);
                if (!string.IsNullOrEmpty(message))
                {
                    TaskDialog.Show("Save Scope Box Option", message);
                    transGroup.RollBack();
                    return;
                }
                List<ElementId> ids = new List<ElementId>();
                ids.Add(editScopeBoxOptHandler.sbo.ScopeBox.Id);
                uidoc.Selection.SetElementIds(ids);
                RefreshLabels(doc);
                transGroup.Assimilate();
            }
        }

        /// <summary>
        /// Lets the user switch the dialog to another scope box. The handler and external event are
        /// captured first from the current ScopeBoxOpt, because PerformPickAnotherScopeBox replaces
        /// that object and has to attach them to the new one.
        /// </summary>
        public void HandlePickAnotherScopeBox(UIDocument uidoc, Document doc)
        {
            Logger.LogDebug($"{nameof(EditScopeBoxOptService)}.{nameof(HandlePickAnotherScopeBox)}");
            EditScopeBoxOpt dlg = ExtApp.thisApp.EditScopeBoxOpt;
            EditScopeBoxOptHandler oldHandler = dlg.ScopeBoxOpt.m_Handler;
            ExternalEvent oldExEvent = dlg.ScopeBoxOpt.m_ExEvent;
            bool goingToPickAnother = ShouldProceedWithPickAnotherScopeBox(dlg, doc);
            if (goingToPickAnother)
                PerformPickAnotherScopeBox(dlg, uidoc, doc, oldHandler, oldExEvent);
        }

        public bool ShouldProceedWithPickAnotherScopeBox(EditScopeBoxOpt dlg, Document doc)
        {
            Logger.LogDebug($"{nameof(EditScopeBoxOptService)}.{nameof(ShouldProceedWithPickAnotherScopeBox)}");
            bool goingToPickAnother = true;
            // A clean dialog always proceeds. A dirty but valid one proceeds whether the user
            // saves or not, unless the save fails. Answering No to "Discard" on an invalid dirty
            // dialog cancels the pick too.
            if (dlg.IsDirty)
            {
                if (dlg.IsValid)
                {
                    if (MessageBox.Show("Save changes to Scope Box Option?", "Save?", MessageBoxButton.YesNo, MessageBoxImage.Question) == MessageBoxResult.Yes)
                    {
                        string message = "";
                        // Here the save runs without a transaction group; a non-empty message
                        // marks a failed save and keeps the dialog on the current scope box.
                        OptionTools.SaveScopeBoxOption(doc, editScopeBoxOptHandler.sbo, ref message);
                        if (!string.IsNullOrEmpty(message))
                        {
                            TaskDialog.Show("Save Scope Box Option", message);
                            goingToPickAnother = false;
                        }
                    }
                }
                else
                {
                    if (MessageBox.Show("Discard changes to Scope Box Option?", "Discard?", MessageBoxButton.YesNo, MessageBoxImage.Question) == MessageBoxResult.No)
                        goingToPickAnother = false;
                }
            }

            return goingToPickAnother;
        }

        /// <summary>
        /// Replaces the dialog's option with the one stored for a newly picked scope box, or with
        /// an empty option bound to it when none is stored. oldHandler and oldExEvent arrive as
        /// object and are cast back, so they must be the EditScopeBoxOptHandler and ExternalEvent
        /// taken from the previous option.
        /// </summary>
        public void PerformPickAnotherScopeBox(EditScopeBoxOpt dlg, UIDocument uidoc, Document doc, object oldHandler, object oldExEvent)
        {
            Logger.LogDebug($"{nameof(EditScopeBoxOptService)}.{nameof(PerformPickAnotherScopeBox)}");
            // Collapsed for the pick and shown again afterwards, also when the pick is cancelled
            // and the exception is logged.
            dlg.Visibility = System.Windows.Visibility.Collapsed;
            try
            {
                ISelectionFilter selFilter = new SelScopeBoxFilter();
                Reference selref = uidoc.Selection.PickObject(ObjectType.Element, selFilter, "Select Scope Box");
                Element elem = doc.GetElement(selref);
                List<ElementId> ids = new List<ElementId>();
                ids.Add(elem.Id);
                uidoc.Selection.SetElementIds(ids);
                dlg.ActiveView = doc.ActiveView;
                // The dialog starts with a fresh option holding only the picked scope box and an
                // empty original; these stay in place when no option is stored for that scope box.
                dlg.ScopeBoxOpt = new ScopeBoxOpt();
                dlg.ScopeBoxOpt.ScopeBox = elem;
                dlg.OriginalScopeBoxOpt = new ScopeBoxOpt();
                editScopeBoxOptHandler.sbo = OptionTools.GetScopeBoxOptionForEdit(doc, elem);

                if (editScopeBoxOptHandler.sbo is object)
                {
                    dlg.ScopeBoxOpt = editScopeBoxOptHandler.sbo;
                    // The original comes from a second call to GetScopeBoxOptionForEdit rather
                    // than reusing the object the dialog edits.
                    dlg.OriginalScopeBoxOpt = OptionTools.GetScopeBoxOptionForEdit(doc, elem);
                }

                // Keeps the handler and the dialog on the same option object in both cases, so a
                // later save acts on what the dialog shows.
                editScopeBoxOptHandler.sbo = dlg.ScopeBoxOpt;

                // The captured handler and event are attached to whichever option object is now
                // current.
                dlg.ScopeBoxOpt.m_Handler = (EditScopeBoxOptHandler)oldHandler;
                dlg.ScopeBoxOpt.m_ExEvent = (ExternalEvent)oldExEvent;

                // The first condition, if any, becomes the selected one; with no conditions
                // SelCond keeps its previous value.
                if (dlg.ScopeBoxOpt.Conditions.Count > 0)
                    dlg.SelCond = dlg.ScopeBoxOpt.Conditions[0];
            }
            catch (Exception ex)
            {
                Logger.LogWarning(ex);
            }

            dlg.Visibility = System.Windows.Visibility.Visible;
            // Labels are rebuilt for whatever option is now current, even after a cancelled pick.
            RefreshLabels(doc);
        }

        /// <summary>
        /// Closes the dialog without saving: the handler's sbo is re-read from the document for the
        /// same scope box, which drops unsaved edits from it. With no stored option its labels are
        /// deleted; otherwise they are rebuilt from the stored state.
        /// </summary>
        public void CloseScopeBoxDialog(Document doc)
        {
            Logger.LogDebug($"{nameof(EditScopeBoxOptService)}.{nameof(CloseScopeBoxDialog)}");
            editScopeBoxOptHandler.sbo = OptionTools.GetScopeBoxOptionForEdit(doc, editScopeBoxOptHandler.sbo.ScopeBox);
            if (editScopeBoxOptHandler.sbo is null) DeleteLabels(doc); else RefreshLabels(doc);
            ExtApp.thisApp.EditScopeBoxOpt.WaitingForRevit = false;
            ExtApp.thisApp.EditScopeBoxOpt.Close();
        }

        /// <summary>
        /// Asks OptionLabelTools to remove labels tagged "ScopeBoxOptionLabel" for the handler's v
        /// in one committed transaction, so no other Transaction may be open.
        /// </summary>
        public void DeleteLabels(Document doc)
        {
            Logger.LogDebug($"{nameof(EditScopeBoxOptService)}.{nameof(DeleteLabels)}");
            using var t = new Transaction(doc, "Delete Scope Box Option Labels");
            t.Start();
            OptionLabelTools.DeleteOptionLabels(doc, "ScopeBoxOptionLabel", editScopeBoxOptHandler.v);
            t.Commit();
        }

        /// <summary>
        /// Rebuilds the labels for the current option only: labels tagged "ScopeBoxOptionLabel" are
        /// deleted from the active view, then labels are added for a one-item list holding sbo.
        /// Both steps share one transaction, so the deletion is never committed without the new
        /// labels.
        /// </summary>
        public void RefreshLabels(Document doc)
        {
            Logger.LogDebug($"{nameof(EditScopeBoxOptService)}.{nameof(RefreshLabels)}");
            using Transaction trans = new(doc, "Refresh Scope Box Option Labels");
            try
            {
                trans.Start();
                List<ScopeBoxOpt> sbos = new List<ScopeBoxOpt>();
                sbos.Add(editScopeBoxOptHandler.sbo);
                // Deletion uses the active view here, while DeleteLabels uses the handler's v.
                OptionLabelTools.DeleteOptionLabels(doc, "ScopeBoxOptionLabel", doc.ActiveView);
                OptionLabelTools.AddScopeBoxOptionLabels(doc, sbos);
                trans.Commit();
            }
            catch (Exception ex)
            {
                // A failure is logged without rethrowing; the transaction is then disposed
                // uncommitted, which rolls back the deletion.
                Logger.LogWarning(ex);
            }
        }
    }
}
