/*
 * Runs the Revit side of the scope box option editor: picking the 'from' and 'to' reference plane
 * pairs, saving the option, switching to another scope box and closing the editor. Each step reads
 * and writes the option state held on the shared EditScopeBoxOptHandler (sbo, sboc, request, v)
 * and the dialog reached through ExtApp.thisApp. HandleSelectPlanes finds where the two picked
 * planes intersect and passes that point to the from or to handler, chosen by the handler's
 * request. That handler stores the planes and point, tags the planes' subcategory and redraws
 * labels. Saving, switching and closing also end by redrawing or deleting the labels.
 */
using System;
using System.Collections.Generic;
using System.Windows;
using Autodesk.Revit.DB;
using Autodesk.Revit.DB.Structure;
using Autodesk.Revit.UI;
using Autodesk.Revit.UI.Selection;
using GarbeRen.DataIsolation.Interfaces;
using GarbeRen.Revit.Models;
using GarbeRen.Revit.Models.Collections;
using DRABETIX.PCON.Shared;
using WinForms = System.Windows.Forms;

namespace GarbeRen.Revit
{
    /// <summary>
    /// Holds no state of its own; every method works on the handler passed to the constructor, so
    /// it must be built with the same handler the dialog uses.
    /// </summary>
    public class EditScopeBoxOptService
    {
        /// <summary>
        /// Shared with the dialog: sbo is the option being edited, sboc holds the chosen planes and
        /// points, and request tells which plane pair is being picked.
        /// </summary>
        public EditScopeBoxOptHandler editScopeBoxOptHandler;

        public EditScopeBoxOptService(EditScopeBoxOptHandler handler)
        {
            this.editScopeBoxOptHandler = handler;
        }

        public void HandleSelectPlanes(UIDocument uidoc, Document doc)
        {
            Logger.LogDebug($"{nameof(EditScopeBoxOptService)}.{nameof(HandleSelectPlanes)}");
            // The dialog is hidden so the user can click in the model. It is shown again at the
            // end, whichever way the picks end.
            ExtApp.thisApp.EditScopeBoxOpt.Visibility = Visibility.Collapsed;
            var sel = new SelReferencePlaneFilter();
            var projinfo = doc.ProjectInformation;
            var elemdao = ElementDaoFactory.Create(projinfo);
            // The subcategory entity is read from project information before any pick, so both
            // plane handlers tag planes with the same stored value.
            var ent = elemdao.GetEntity(SchemaProvider.ReferencePlaneSubCategorySchema());
            try
            {
                var oRef = uidoc.Selection.PickObject(ObjectType.Element, sel, "Select First Reference Plane");
                var elem1 = doc.GetElement(oRef);
                // The second pick has its own catch, so cancelling it is logged without the first
                // plane being stored.
                try
                {
                    var oRef2 = uidoc.Selection.PickObject(ObjectType.Element, sel, "Select Second Reference Plane");
                    var elem2 = doc.GetElement(oRef2);
                    // Picking the same plane twice is rejected with the same message as
                    // non-intersecting planes.
                    if (oRef.ElementId != oRef2.ElementId)
                    {
                        var xyzIntersect = ProjectTools.GetIntersect(
                            ProjectTools.GetLineFromRefPlane((ReferencePlane)elem1),
                            ProjectTools.GetLineFromRefPlane((ReferencePlane)elem2));
                        if (!ReferenceEquals(xyzIntersect, null))
                        {
                            // A request other than SelFromPlanes or SelToPlanes ignores the valid
                            // pair without any message.
                            if (editScopeBoxOptHandler.request == EditScopeBoxOptRequest.SelFromPlanes)
                                this.HandleFromPlanesSelection(doc, ent, elem1, elem2, xyzIntersect);
                            else if (editScopeBoxOptHandler.request == EditScopeBoxOptRequest.SelToPlanes)
                                this.HandleToPlanesSelection(doc, ent, elem1, elem2, xyzIntersect);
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
            ExtApp.thisApp.EditScopeBoxOpt.Visibility = Visibility.Visible;
        }

        public void HandleFromPlanesSelection(Document doc, IEntityDao ent, Element elem1, Element elem2, XYZ xyzIntersect)
        {
            Logger.LogDebug($"{nameof(EditScopeBoxOptService)}.{nameof(HandleFromPlanesSelection)}");
            // Points are compared by their ToString text, so two points count as the same when
            // their formatted coordinates match. The check only applies once the 'to' pair has
            // been set.
            if (editScopeBoxOptHandler.sboc.ToPlanesSet &&
                xyzIntersect.ToString() == ProjectTools.GetIntersect(ProjectTools.GetLineFromRefPlane(editScopeBoxOptHandler.sboc.ToPlane1), ProjectTools.GetLineFromRefPlane(editScopeBoxOptHandler.sboc.ToPlane2)).ToString())
            {
                TaskDialog.Show("Improper Selection", "'From' and 'To' points cannot be the same.");
                return;
            }
            // The planes and point are stored only after the check passes, so a rejected pick
            // leaves the earlier 'from' pair as it was.
            editScopeBoxOptHandler.sboc.FromPlane1 = (ReferencePlane)elem1;
            editScopeBoxOptHandler.sboc.FromPlane2 = (ReferencePlane)elem2;
            editScopeBoxOptHandler.sboc.FromPlanesSet = true;
            editScopeBoxOptHandler.sboc.xyzFrom = xyzIntersect;
            this.SetReferencePlaneSubCategory(doc, ent, editScopeBoxOptHandler.sboc.FromPlane1);
            this.SetReferencePlaneSubCategory(doc, ent, editScopeBoxOptHandler.sboc.FromPlane2);
            this.RefreshLabels(doc);
        }

        public void HandleToPlanesSelection(Document doc, IEntityDao ent, Element elem1, Element elem2, XYZ xyzIntersect)
        {
            Logger.LogDebug($"{nameof(EditScopeBoxOptService)}.{nameof(HandleToPlanesSelection)}");
            // Mirrors the 'from' check: a 'to' point matching the stored 'from' intersection text
            // is rejected before any state changes.
            if (editScopeBoxOptHandler.sboc.FromPlanesSet &&
                xyzIntersect.ToString() == ProjectTools.GetIntersect(ProjectTools.GetLineFromRefPlane(editScopeBoxOptHandler.sboc.FromPlane1), ProjectTools.GetLineFromRefPlane(editScopeBoxOptHandler.sboc.FromPlane2)).ToString())
            {
                TaskDialog.Show("Improper Selection", "'From' and 'To' points cannot be the same.");
                return;
            }
            editScopeBoxOptHandler.sboc.ToPlane1 = (ReferencePlane)elem1;
            editScopeBoxOptHandler.sboc.ToPlane2 = (ReferencePlane)elem2;
            editScopeBoxOptHandler.sboc.ToPlanesSet = true;
            editScopeBoxOptHandler.sboc.xyzTo = xyzIntersect;
            this.SetReferencePlaneSubCategory(doc, ent, editScopeBoxOptHandler.sboc.ToPlane1);
            this.SetReferencePlaneSubCategory(doc, ent, editScopeBoxOptHandler.sboc.ToPlane2);
            this.RefreshLabels(doc);
        }

        public void SetReferencePlaneSubCategory(Document doc, IEntityDao ent, Element plane)
        {
            Logger.LogDebug($"{nameof(EditScopeBoxOptService)}.{nameof(SetReferencePlaneSubCategory)}");
            var newCatParam = plane.get_Parameter(BuiltInParameter.ELEM_CATEGORY_PARAM_MT);
            // A negative category id means the plane still carries no positive-id subcategory, so
            // planes that already have one are left alone. Nothing is done if the project has no
            // valid stored entity.
            if (newCatParam.AsElementId().Value < 0L && ent.IsValid())
            {
                using var transaction = new Transaction(doc, "Set reference plan sub category");
                transaction.Start();
                try
                {
                    // The entity's "Value" field holds the subcategory id. If reading or setting
                    // it throws, the transaction is rolled back and the plane keeps its category.
                    var values = ent.Get<ElementId>("Value");
                    newCatParam.Set(values);
                    transaction.Commit();
                }
                catch (Exception)
                {
                    transaction.RollBack();
                }
            }
        }

        public void HandleSave(Document doc, UIDocument uidoc)
        {
            Logger.LogDebug($"{nameof(EditScopeBoxOptService)}.{nameof(HandleSave)}");
            // The group gathers the transactions made by the save and the label refresh, so on
            // success Assimilate merges them into one undo step. If the save reports an error,
            // RollBack undoes them.
            using (var trans = new TransactionGroup(doc, "Save Scope Box Option"))
            {
                trans.Start();
                var m_Error = "";
                // Errors come back through m_Error rather than as exceptions, so an empty string
                // means success.
                OptionTools.SaveScopeBoxOption(doc, editScopeBoxOptHandler.sbo, ref m_Error);
                if (!string.IsNullOrEmpty(m_Error))
                {
                    TaskDialog.Show("Save Scope Box Option", m_Error);
                    trans.RollBack();
                    return;
                }
                var sel = new List<ElementId>();
                // The saved scope box is selected so it stays highlighted in the model after
                // saving.
                sel.Add(editScopeBoxOptHandler.sbo.ScopeBox.Id);
                uidoc.Selection.SetElementIds(sel);
                this.RefreshLabels(doc);
                trans.Assimilate();
            }
        }

        public void HandlePickAnotherScopeBox(UIDocument uidoc, Document doc)
        {
            Logger.LogDebug($"{nameof(EditScopeBoxOptService)}.{nameof(HandlePickAnotherScopeBox)}");
            var dlg = ExtApp.thisApp.EditScopeBoxOpt;
            // The handler and external event are taken before picking, because the pick replaces
            // the dialog's ScopeBoxOpt and they must be moved onto the new option.
            var handler_Old = dlg.ScopeBoxOpt.m_Handler;
            var exEvent = dlg.ScopeBoxOpt.m_ExEvent;
            // Nothing changes if the user declines to discard an invalid edit or the save fails.
            var shouldProceed = this.ShouldProceedWithPickAnotherScopeBox(dlg, doc);
            if (shouldProceed)
            {
                this.PerformPickAnotherScopeBox(dlg, uidoc, doc, handler_Old, exEvent);
            }
        }

        public bool ShouldProceedWithPickAnotherScopeBox(Views.EditScopeBoxOpt dlg, Document doc)
        {
            Logger.LogDebug($"{nameof(EditScopeBoxOptService)}.{nameof(ShouldProceedWithPickAnotherScopeBox)}");
            var shouldProceed = true;
            // A valid dirty option offers a save, and either answer goes on unless the save fails.
            // An invalid one offers a discard, and "No" stops the pick.
            if (dlg.IsDirty)
            {
                if (dlg.IsValid)
                {
                    if (MessageBox.Show("Save changes to Scope Box Option?", "Save?",
                        MessageBoxButton.YesNo, MessageBoxImage.Question) == MessageBoxResult.Yes)
                    {
                        var m_Error = "";
                        OptionTools.SaveScopeBoxOption(doc, editScopeBoxOptHandler.sbo, ref m_Error);
                        if (!string.IsNullOrEmpty(m_Error))
                        {
                            TaskDialog.Show("Save Scope Box Option", m_Error);
                            shouldProceed = false;
                        }
                    }
                }
                else
                {
                    if (MessageBox.Show("Discard changes to Scope Box Option?", "Discard?",
                        MessageBoxButton.YesNo, MessageBoxImage.Question) == MessageBoxResult.No)
                        shouldProceed = false;
                }
            }
            return shouldProceed;
        }

        public void PerformPickAnotherScopeBox(Views.EditScopeBoxOpt dlg, UIDocument uidoc, Document doc, object oldHandler, object oldExEvent)
        {
            Logger.LogDebug($"{nameof(EditScopeBoxOptService)}.{nameof(PerformPickAnotherScopeBox)}");
            // Hidden during the pick. A cancelled pick throws into the catch, and the dialog is
            // still shown again and the labels are redrawn afterwards.
            dlg.Visibility = Visibility.Collapsed;
            try
            {
                var sel = new SelScopeBoxFilter();
                var oRef = uidoc.Selection.PickObject(ObjectType.Element, sel, "Select Scope Box");
                var elem = doc.GetElement(oRef);
                var selectedOrEditableElements = new List<ElementId>();
                selectedOrEditableElements.Add(elem.Id);
                uidoc.Selection.SetElementIds(selectedOrEditableElements);
                dlg.ActiveView = doc.ActiveView;
                // A blank option is set first, so if GetScopeBoxOptionForEdit returns null the
                // dialog shows an empty option and the handler's sbo is set to that option.
                dlg.ScopeBoxOpt = new ScopeBoxOpt();
                dlg.ScopeBoxOpt.ScopeBox = elem;
                dlg.OriginalScopeBoxOpt = new ScopeBoxOpt();
                editScopeBoxOptHandler.sbo = OptionTools.GetScopeBoxOptionForEdit(doc, elem);
                if (editScopeBoxOptHandler.sbo != null)
                {
                    dlg.ScopeBoxOpt = editScopeBoxOptHandler.sbo;
                    // The original option comes from a second fetch rather than from sbo, so the
                    // dialog keeps the edited and the original values as results of separate
                    // calls.
                    dlg.OriginalScopeBoxOpt = OptionTools.GetScopeBoxOptionForEdit(doc, elem);
                }
                else
                {
                    editScopeBoxOptHandler.sbo = dlg.ScopeBoxOpt;
                }
                // Moves the saved handler and event onto whichever option the dialog now holds, so
                // later dialog requests still reach this handler.
                dlg.ScopeBoxOpt.m_Handler = (EditScopeBoxOptHandler)oldHandler;
                dlg.ScopeBoxOpt.m_ExEvent = (ExternalEvent)oldExEvent;
                // The first condition is selected so the dialog opens with one shown. An option
                // with no conditions leaves SelCond unchanged.
                if (dlg.ScopeBoxOpt.Conditions.Count > 0)
                    dlg.SelCond = dlg.ScopeBoxOpt.Conditions[0];
            }
            catch (Exception ex)
            {
                Logger.LogWarning(ex);
            }
            dlg.Visibility = Visibility.Visible;
            this.RefreshLabels(doc);
        }

        public void CloseScopeBoxDialog(Document doc)
        {
            Logger.LogDebug($"{nameof(EditScopeBoxOptService)}.{nameof(CloseScopeBoxDialog)}");
            // Reloads the option as stored in the model, which drops unsaved edits. A null result
            // means the box has no saved option, so its labels are deleted instead of redrawn.
            editScopeBoxOptHandler.sbo = OptionTools.GetScopeBoxOptionForEdit(doc, editScopeBoxOptHandler.sbo.ScopeBox);
            if (ReferenceEquals(editScopeBoxOptHandler.sbo, null))
            {
                this.DeleteLabels(doc);
            }
            else
            {
                this.RefreshLabels(doc);
            }
            // WaitingForRevit is cleared before Close so the dialog does not treat the close as
            // happening while a Revit request is pending.
            ExtApp.thisApp.EditScopeBoxOpt.WaitingForRevit = false;
            ExtApp.thisApp.EditScopeBoxOpt.Close();
        }

        public void DeleteLabels(Document doc)
        {
            Logger.LogDebug($"{nameof(EditScopeBoxOptService)}.{nameof(DeleteLabels)}");
            using var transaction = new Transaction(doc, "Delete Scope Box Option Labels");
            transaction.Start();
            // Deletes labels in the handler's view v, while RefreshLabels clears labels in the
            // document's active view.
            OptionLabelTools.DeleteOptionLabels(doc, "ScopeBoxOptionLabel",
                editScopeBoxOptHandler.v, null);
            transaction.Commit();
        }

        public void RefreshLabels(Document doc)
        {
            Logger.LogDebug($"{nameof(EditScopeBoxOptService)}.{nameof(RefreshLabels)}");
            using var transaction = new Transaction(doc, "Refresh Scope Box Option Labels");
            try
            {
                transaction.Start();
                // Labels are drawn for the current option only, after all "ScopeBoxOptionLabel"
                // labels in the active view are cleared, so old labels do not pile up.
                var sbolList = new List<ScopeBoxOpt>();
                sbolList.Add(editScopeBoxOptHandler.sbo);
                OptionLabelTools.DeleteOptionLabels(doc, "ScopeBoxOptionLabel", doc.ActiveView, null);
                OptionLabelTools.AddScopeBoxOptionLabels(doc, sbolList);
                transaction.Commit();
            }
            catch (Exception ex)
            {
                Logger.LogWarning(ex);
            }
        }
    }
}
