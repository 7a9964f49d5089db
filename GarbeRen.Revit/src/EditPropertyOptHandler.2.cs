/*
 * Runs the Property Option editor's requests inside Revit's API context. The modeless window held
 * in ExtApp.thisApp.EditPropertyOpt sets request and raises the ExternalEvent, and Revit then
 * calls Execute, which branches on request to refresh labels, save, close, or let the user pick
 * another element to edit. Saving wraps OptionTools.SavePropertyOptions and the label refresh in
 * one transaction group, then stores a fresh read of the option as the window's OriginalOpt.
 * Picking replaces the window's EditOpt and OriginalOpt with options read from the picked element,
 * and moves the existing handler and event onto the new EditOpt. Execute clears the window's
 * WaitingForRevit flag after every request.
 */
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;
using Autodesk.Revit.UI.Selection;
using GarbeRen.Revit.Models;
using GarbeRen.Revit.Outlets;
using GarbeRen.Revit.Views;
using System;
using System.Collections.Generic;
using System.Windows;

namespace GarbeRen.Revit
{
    /// <summary>
    /// Revit runs Execute only when the paired ExternalEvent is raised, which is what allows a
    /// modeless window to change the document.
    /// </summary>
    public class EditPropertyOptHandler : IExternalEventHandler
    {
        /// <summary>
        /// Execute reads this once per call to choose its branch; a value that matches no branch
        /// does nothing except clear WaitingForRevit.
        /// </summary>
        public EditPropertyOptRequest request;

        public void Execute(UIApplication app)
        {
            Logger.LogInfo($"{nameof(EditPropertyOptHandler)}.{request.ToString()}");
            {
                var withBlock = app.ActiveUIDocument;
                var withBlock1 = withBlock.Document;

                try
                {
                    if (request == EditPropertyOptRequest.RefreshLabels)
                    {
                        PropertyOpt editOpt = ExtApp.thisApp.EditPropertyOpt.EditOpt;

                        RefreshLabels(withBlock1, editOpt);
                    }
                    else if (request == EditPropertyOptRequest.Save)
                    {
                        SaveOption(withBlock);
                    }
                    else if (request == EditPropertyOptRequest.Close)
                    {
                        ExtApp.thisApp.EditPropertyOpt.WaitingForRevit = false;
                        ExtApp.thisApp.EditPropertyOpt.Close();
                    }
                    else if (request == EditPropertyOptRequest.SaveAndClose)
                    {
                        SaveOption(withBlock);
                        ExtApp.thisApp.EditPropertyOpt.WaitingForRevit = false;
                        ExtApp.thisApp.EditPropertyOpt.Close();
                    }
                    else if (request == EditPropertyOptRequest.PickAnotherPropertyOpt)
                    {
                        var withBlock2 = ExtApp.thisApp.EditPropertyOpt;

                        // The handler and event live on the option object, so they are captured
                        // before EditOpt is replaced and reattached afterwards, so the new option
                        // carries the same pair as the old one.
                        EditPropertyOptHandler handler = withBlock2.EditOpt.m_Handler;
                        ExternalEvent exEvent = withBlock2.EditOpt.m_ExEvent;
                        bool doit = true;

                        // With unsaved edits, a valid option can be saved first, and answering No
                        // drops the edits. An invalid option can only be discarded, and answering
                        // No there cancels the whole pick.
                        if (withBlock2.IsDirty)
                        {
                            if (withBlock2.IsValid)
                            {
                                if (MessageBox.Show("Save changes to Property Option?", "Save?", MessageBoxButton.YesNo, MessageBoxImage.Question) == MessageBoxResult.Yes)
                                    SaveOption(withBlock);
                            }
                            else
                            {
                                if (MessageBox.Show("Discard changes to Property Option?", "Discard?", MessageBoxButton.YesNo, MessageBoxImage.Question) == MessageBoxResult.No)
                                    doit = false;
                            }
                        }

                        if (doit)
                        {
                            // The window is hidden during the interactive pick and shown again
                            // afterwards, whether or not the pick succeeded.
                            withBlock2.Visibility = Visibility.Collapsed;

                            // PickObject throws when the user cancels with Esc. A cancelled or
                            // failed pick is logged as a warning, and EditOpt keeps its old value
                            // unless the failure came after it was reassigned.
                            try
                            {
                                ISelectionFilter selFilter = new SelObjectOptionFilter();
                                var pick = withBlock.Selection.PickObject(ObjectType.Element, selFilter, "Select Object to Add/Edit Property Option");
                                Element elem = withBlock1.GetElement(pick);
                                List<ElementId> elemIds = new List<ElementId>();
                                elemIds.Add(elem.Id);

                                // Selects only the picked element and redraws the view, so the
                                // element is highlighted when the window reappears.
                                withBlock.Selection.SetElementIds(elemIds);
                                withBlock.RefreshActiveView();

                                withBlock2.ActiveView = withBlock1.ActiveView;
                                withBlock2.EditOpt = OptionTools.GetPropertyOption(withBlock1, elem);
                                withBlock2.EditOpt.Elems.Add(elem);
                                withBlock2.EditOpt.PrepareForEdit(withBlock1);
                                // OriginalOpt is read through EditOpt.Elem, the element
                                // GetPropertyOption resolved, not through the picked element
                                // directly. It gets the same Elems entry and PrepareForEdit call
                                // as EditOpt.
                                withBlock2.OriginalOpt = OptionTools.GetPropertyOption(withBlock1, withBlock2.EditOpt.Elem);
                                withBlock2.OriginalOpt.Elems.Add(elem);
                                withBlock2.OriginalOpt.PrepareForEdit(withBlock1);
                                withBlock2.SelElemCount = withBlock2.EditOpt.Elems.Count;
                                // This assumes at least one condition. An empty Conditions list
                                // throws here, the catch logs it, and the handler and event are
                                // never reattached to the new EditOpt.
                                withBlock2.EditOpt.SelCond = withBlock2.EditOpt.Conditions[0];
                                withBlock2.EditOpt.m_Handler = handler;
                                withBlock2.EditOpt.m_ExEvent = exEvent;
                            }
                            catch (Exception ex)
                            {
                                Logger.LogWarning(ex);
                            }

                            withBlock2.Visibility = Visibility.Visible;
                            // Labels are refreshed for whatever EditOpt now holds: the new option,
                            // or the unchanged old one after a cancelled pick.
                            RefreshLabels(withBlock1, withBlock2.EditOpt);
                        }
                    }
                }
                catch (Exception ex)
                {
                    Logger.LogCritical($"Error in {nameof(EditPropertyOptHandler)}.Execute", ex);
                }
            }
                        
            // This sits outside the try, so the flag is cleared after every request, including
            // ones that threw.
            if (ExtApp.thisApp.EditPropertyOpt != null)
                ExtApp.thisApp.EditPropertyOpt.WaitingForRevit = false;
        }

        /// <summary>
        /// The save and the label refresh run inside one TransactionGroup. Assimilate merges their
        /// transactions into a single undo entry, and if anything throws first, disposing the
        /// unassimilated group rolls them back. If the group cannot start, nothing is saved and
        /// only a warning is logged.
        /// </summary>
        void SaveOption(UIDocument uidoc)
        {
            Logger.LogDebug($"{nameof(EditPropertyOptHandler)}.{nameof(SaveOption)}");

            var withBlock = uidoc.Document;

            PropertyOpt propOpt = ExtApp.thisApp.EditPropertyOpt.EditOpt;

            using (TransactionGroup tg = new TransactionGroup(withBlock, "Save Property Option"))
            {
                if (tg.Start() != TransactionStatus.Started)
                {
                    Logger.LogWarning($"Failed to start transaction group in {nameof(EditPropertyOptHandler)}.{nameof(SaveOption)}");
                    
                    return;
                }

                OptionTools.SavePropertyOptions(withBlock, propOpt);

                // Re-reads the option from the document so the window's baseline matches what was
                // just stored.
                ExtApp.thisApp.EditPropertyOpt.OriginalOpt = OptionTools.GetPropertyOption(withBlock, propOpt.Elem);

                // Views and Project Information skip reselection and the label refresh. For other
                // elements, each entry of Elems that still passes IsValidObject is selected again,
                // so deleted elements are left out.
                if (!(propOpt.Elem is View | propOpt.Elem as ProjectInfo != null)) // View, Project Info
                {
                    List<ElementId> elemIds = new List<ElementId>();

                    foreach (Element elem in propOpt.Elems)
                    {
                        if (elem.IsValidObject)
                            elemIds.Add(elem.Id);
                    }

                    uidoc.Selection.SetElementIds(elemIds);

                    RefreshLabels(withBlock, propOpt);
                }

                tg.Assimilate();
            }
        }

        void RefreshLabels(Document doc, PropertyOpt EditOpt)
        {
            Logger.LogDebug($"{nameof(EditPropertyOptHandler)}.{nameof(RefreshLabels)}");

            List<PropertyOpt> propOpts = new List<PropertyOpt>();

            // Labels are drawn only when the option's element is neither the active view itself
            // nor Project Information. Otherwise no transaction starts and existing labels stay.
            // For example, editing the active plan view's own option leaves its labels untouched.
            if (EditOpt.Elem.Id.Value != doc.ActiveView.Id.Value && EditOpt.Elem as ProjectInfo == null) // Doesn't apply to View, Project Info
            {
                propOpts.Add(EditOpt);

                using (Transaction t = new Transaction(doc, "Refresh Property Option Labels"))
                {
                    t.Start();

                    // The "PropertyOptionLabel" tag and the active view go to DeleteOptionLabels
                    // first. New labels are then added for the one option passed in a single-item
                    // list.
                    OptionLabelTools.DeleteOptionLabels(doc, "PropertyOptionLabel", doc.ActiveView);
                    OptionLabelTools.AddPropertyOptionLabels(doc, propOpts);

                    t.Commit();
                }
            }
        }

        public string GetName()
        {
            return null;
        }
    }
}
