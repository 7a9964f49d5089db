/*
 * Carries out the Text Option editor's requests in Revit's API context. The modeless window
 * ExtApp.thisApp.EditTextOpt sets request and raises the ExternalEvent, and Revit then calls
 * Execute, which branches to refresh labels, save, close, or let the user pick another element.
 * Saving runs OptionTools.SaveTextOptions, reselects the option's elements and redraws its labels
 * inside one transaction group. It then stores a fresh read of the option as the window's
 * OriginalOpt. Picking replaces EditOpt and OriginalOpt with options read from the picked element
 * and keeps the existing handler and event on the new EditOpt. WaitingForRevit is cleared at the
 * end of every Execute.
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
    /// Revit calls Execute when the paired ExternalEvent is raised, giving the modeless text-option
    /// window a valid API context.
    /// </summary>
    public class EditTextOptHandler : IExternalEventHandler
    {
        /// <summary>
        /// Execute reads this once per call to choose its branch; an unmatched value only clears
        /// WaitingForRevit.
        /// </summary>
        public EditTextOptRequest request;

        public void Execute(UIApplication app)
        {
            Logger.LogInfo($"{nameof(EditTextOptHandler)}.{request.ToString()}");
            {
                var withBlock = app.ActiveUIDocument;
                var withBlock1 = withBlock.Document;

                try
                {
                    if (request == EditTextOptRequest.RefreshLabels)
                    {
                        TextOpt editOpt = ExtApp.thisApp.EditTextOpt.EditOpt;

                        RefreshLabels(withBlock1, editOpt);
                    }
                    else if (request == EditTextOptRequest.Save)
                    {
                        SaveOption(withBlock);
                    }
                    else if (request == EditTextOptRequest.Close)
                    {
                        ExtApp.thisApp.EditTextOpt.WaitingForRevit = false;
                        ExtApp.thisApp.EditTextOpt.Close();
                    }
                    else if (request == EditTextOptRequest.SaveAndClose)
                    {
                        SaveOption(withBlock);
                        ExtApp.thisApp.EditTextOpt.WaitingForRevit = false;
                        ExtApp.thisApp.EditTextOpt.Close();
                    }
                    else if (request == EditTextOptRequest.PickAnotherTextOpt)
                    {
                        var withBlock2 = ExtApp.thisApp.EditTextOpt;
                        bool doit = true;

                        // A valid dirty option may be saved before switching, and answering No
                        // drops the edits. An invalid one can only be discarded, and answering No
                        // cancels the pick.
                        if (withBlock2.IsDirty)
                        {
                            if (withBlock2.IsValid)
                            {
                                if (MessageBox.Show("Save changes to Text Option?", "Save?", MessageBoxButton.YesNo, MessageBoxImage.Question) == MessageBoxResult.Yes)
                                    SaveOption(withBlock);
                            }
                            else
                            {
                                if (MessageBox.Show("Discard changes to Text Option?", "Discard?", MessageBoxButton.YesNo, MessageBoxImage.Question) == MessageBoxResult.No)
                                    doit = false;
                            }
                        }

                        if (doit)
                        {
                            withBlock2.Visibility = Visibility.Collapsed;

                            // Captured from the current option before it is replaced, so the
                            // EditOpt built below gets the same handler and event.
                            EditTextOptHandler handler = withBlock2.EditOpt.m_Handler;
                            ExternalEvent exEvent = withBlock2.EditOpt.m_ExEvent;
                            
                            // PickObject throws if the user cancels, so a cancelled pick goes to
                            // the catch and EditOpt keeps its previous value.
                            try
                            {
                                ISelectionFilter selFilter = new SelTextOptionFilter();
                                var pick = withBlock.Selection.PickObject(ObjectType.Element, selFilter, "Select Object to Add/Edit Text Option");
                                Element elem = withBlock1.GetElement(pick);
                                List<ElementId> elemIds = new List<ElementId>();
                                elemIds.Add(elem.Id);

                                // Selects just the picked element and redraws so it stands out
                                // when the window returns.
                                withBlock.Selection.SetElementIds(elemIds);
                                withBlock.RefreshActiveView();
                                
                                withBlock2.ActiveView = withBlock1.ActiveView;
                                withBlock2.EditOpt = OptionTools.GetTextOption(withBlock1, elem);
                                withBlock2.EditOpt.Elems.Add(elem);
                                // OriginalOpt is read through the element GetTextOption resolved
                                // (EditOpt.Elem), with the picked element added to its Elems as
                                // well. Neither option gets a PrepareForEdit step here.
                                withBlock2.OriginalOpt = OptionTools.GetTextOption(withBlock1, withBlock2.EditOpt.Elem);
                                withBlock2.OriginalOpt.Elems.Add(elem);
                                withBlock2.SelElemCount = withBlock2.EditOpt.Elems.Count;
                                // Assumes Conditions has at least one entry. If it is empty this
                                // throws, the catch below runs, and the handler and event are not
                                // reattached.
                                withBlock2.EditOpt.SelCond = withBlock2.EditOpt.Conditions[0];
                                withBlock2.EditOpt.m_Handler = handler;
                                withBlock2.EditOpt.m_ExEvent = exEvent;
                            }
                            catch (Exception ex)
                            {
                                // Any failure in the pick block, including a cancelled pick, shows
                                // this message before logging.
                                MessageBox.Show("An error occurred while saving changes to Text Option. The error has been logged for further investigation.");

                                Logger.LogWarning(ex);
                            }

                            withBlock2.Visibility = Visibility.Visible;
                            // Redraws labels for the current EditOpt, new or unchanged, after the
                            // window is visible again.
                            RefreshLabels(withBlock1, withBlock2.EditOpt);
                        }
                    }
                }
                catch (Exception ex)
                {
                    Logger.LogCritical($"Error in {nameof(EditTextOptHandler)}.Execute", ex);
                }
            }

            // Outside the try, so the flag is cleared even after a request that threw.
            if (ExtApp.thisApp.EditTextOpt != null)
                ExtApp.thisApp.EditTextOpt.WaitingForRevit = false;
        }

        /// <summary>
        /// The save, reselection and label refresh share one TransactionGroup, and Assimilate turns
        /// them into a single undo entry. The Start result is not checked here.
        /// </summary>
        void SaveOption(UIDocument uidoc)
        {
            Logger.LogDebug($"{nameof(EditTextOptHandler)}.{nameof(SaveOption)}");

            var withBlock = uidoc.Document;

            TextOpt txtOpt = ExtApp.thisApp.EditTextOpt.EditOpt;

            using (TransactionGroup tg = new TransactionGroup(withBlock, "Save Text Option"))
            {
                tg.Start();

                OptionTools.SaveTextOptions(withBlock, txtOpt);

                // Re-reading the stored option makes it the window's new baseline after saving.
                ExtApp.thisApp.EditTextOpt.OriginalOpt = OptionTools.GetTextOption(withBlock, txtOpt.Elem);

                List<ElementId> elemIds = new List<ElementId>();

                // Elements deleted since they were added fail IsValidObject and are left out of
                // the selection.
                foreach (Element elem in txtOpt.Elems)
                {
                    if (elem.IsValidObject)
                        elemIds.Add(elem.Id);
                }

                uidoc.Selection.SetElementIds(elemIds);

                // RefreshLabels opens its own transaction inside the group, so the label changes
                // undo together with the save.
                RefreshLabels(withBlock, txtOpt);

                tg.Assimilate();
            }
        }

        /// <summary>
        /// Runs with no check on element kind. It deletes the "TextOptionLabel" labels in the
        /// active view through DeleteOptionLabels, then adds labels for the single option passed
        /// in.
        /// </summary>
        void RefreshLabels(Document doc, TextOpt EditOpt)
        {
            Logger.LogDebug($"{nameof(EditTextOptHandler)}.{nameof(RefreshLabels)}");

            List<TextOpt> txtOpts = new List<TextOpt>();
            
            txtOpts.Add(EditOpt);

            using (Transaction t = new Transaction(doc, "Refresh Text Option Labels"))
            {
                t.Start();

                OptionLabelTools.DeleteOptionLabels(doc, "TextOptionLabel", doc.ActiveView);
                OptionLabelTools.AddTextOptionLabels(doc, txtOpts);

                t.Commit();
            }
        }

        public string GetName()
        {
            return null;
        }
    }
}
