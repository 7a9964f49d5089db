/*
 * Carries out requests from the object-option editing window on Revit's main thread: refreshing
 * option labels, saving, closing, and picking another element to edit. The window, reached through
 * ExtApp.thisApp.EditObjectOpt, holds the option being edited in EditOpt and a separately read
 * copy in OriginalOpt. Execute reads the request field, dispatches on it, and afterwards clears
 * the window's WaitingForRevit flag whenever the window still exists. Saving writes the option and
 * refreshes labels inside one transaction group. Label refreshes delete and re-create option
 * labels in the active view. Errors are logged as critical rather than thrown.
 */
using System;
using System.Collections.Generic;
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;
using Autodesk.Revit.UI.Selection;
using GarbeRen.Common;
using GarbeRen.Common.Models;
using GarbeRen.Revit.Models;
using GarbeRen.Revit.Views;

namespace GarbeRen.Revit
{
    public class EditObjectOptHandler : IExternalEventHandler
    {
        /// <summary>
        /// Execute reads this once to choose the action; values other than the five handled ones
        /// are only logged.
        /// </summary>
        public EditObjectOptRequest request;
        public string GetName()
        {
            return null;
        }

        /// <summary>
        /// This method executed in the Revit main thread
        /// </summary>
        public void Execute(UIApplication app)
        {
            // Don't want Revit to hang because of an error
            Logger.LogInfo($"{nameof(EditObjectOptHandler)}.{request.ToString()}");
            UIDocument uidoc = app.ActiveUIDocument;
            Document doc = uidoc.Document;
            try
            {
                if (request == EditObjectOptRequest.RefreshLabels)
                {
                    ObjectOpt opt = ExtApp.thisApp.EditObjectOpt.EditOpt;
                    RefreshLabels(doc, opt);
                }
                else if (request == EditObjectOptRequest.Save)
                {
                    SaveOption(uidoc);
                }
                else if (request == EditObjectOptRequest.Close)
                {
                    // WaitingForRevit is cleared before Close runs, and again after the try block
                    // if the window is still referenced.
                    ExtApp.thisApp.EditObjectOpt.WaitingForRevit = false;
                    ExtApp.thisApp.EditObjectOpt.Close();
                }
                else if (request == EditObjectOptRequest.SaveAndClose)
                {
                    SaveOption(uidoc);
                    ExtApp.thisApp.EditObjectOpt.WaitingForRevit = false;
                    ExtApp.thisApp.EditObjectOpt.Close();
                }
                else if (request == EditObjectOptRequest.PickAnotherObjectOpt)
                {
                    //Pick another window
                    EditObjectOpt win = ExtApp.thisApp.EditObjectOpt;
                    // A clean window goes straight to picking. A dirty, valid window asks to save,
                    // and either answer continues to picking. A dirty, invalid window asks to
                    // discard; answering No sets doSave to false, which skips picking and leaves
                    // the window and its edits as they are.
                    bool doSave = true;
                    if (win.IsDirty)
                    {
                        if (win.IsValid)
                        {
                            if (System.Windows.MessageBox.Show("Save changes to Object Option?", "Save?", System.Windows.MessageBoxButton.YesNo, System.Windows.MessageBoxImage.Question) == System.Windows.MessageBoxResult.Yes)
                                SaveOption(uidoc);
                        }
                        else
                        {
                            if (System.Windows.MessageBox.Show("Discard changes to Object Option?", "Discard?", System.Windows.MessageBoxButton.YesNo, System.Windows.MessageBoxImage.Question) == System.Windows.MessageBoxResult.No)
                                doSave = false;
                        }
                    }
                    if (doSave)
                    {
                        // The window is hidden so the user can pick in the Revit view. PickObject
                        // blocks until an element is picked or the pick is cancelled; a cancel
                        // throws, lands in the catch below, and the window is shown again.
                        win.Visibility = System.Windows.Visibility.Hidden;
                        try
                        {
                            ISelectionFilter selFilter = new SelObjectOptionFilter();
                            Reference sel = uidoc.Selection.PickObject(ObjectType.Element, selFilter, "Select Object to Add/Edit Object Option");
                            Element elem = doc.GetElement(sel);
                            // The current selection is replaced by just the picked element.
                            List<ElementId> selIds = new List<ElementId>
                            {
                                elem.Id
                            }; 
                            uidoc.Selection.SetElementIds(selIds);
                            uidoc.RefreshActiveView();
                            win.ActiveView = doc.ActiveView;
                            // EditOpt and OriginalOpt are two separate reads of the option on the
                            // picked element, and each gets that element added to Elems;
                            // SelElemCount then reflects EditOpt's list, which is 1 when
                            // GetObjectOption returns an empty list.
                            win.EditOpt = OptionTools.GetObjectOption(elem);
                            win.EditOpt.Elems.Add(elem);
                            win.OriginalOpt = OptionTools.GetObjectOption(win.EditOpt.Elem);
                            win.OriginalOpt.Elems.Add(elem);
                            win.SelElemCount = win.EditOpt.Elems.Count;

                        }
                        catch (Exception ex)
                        {
                            System.Windows.MessageBox.Show("An error occurred while saving changes to Object Option. The error has been logged for further investigation.");
                            Logger.LogWarning(ex);
                        }
                        // Runs whether or not the pick succeeded, so labels are redrawn for
                        // whichever option EditOpt now holds.
                        win.Visibility = System.Windows.Visibility.Visible;
                        RefreshLabels(doc, win.EditOpt);
                    }
                }

            }
            catch (Exception ex)
            {
                Logger.LogCritical($"Error in {nameof(EditObjectOptHandler)}.Execute", ex);
            }
            // Runs after every request, including ones that threw.
            if (ExtApp.thisApp.EditObjectOpt != null)
                ExtApp.thisApp.EditObjectOpt.WaitingForRevit = false;
        }

        private void SaveOption(UIDocument uidoc)
        {
            Logger.LogDebug($"{nameof(EditObjectOptHandler)}.{nameof(SaveOption)}");
            Document doc = uidoc.Document;
            ObjectOpt EditOpt = ExtApp.thisApp.EditObjectOpt.EditOpt;


            // Assimilate merges the inner transactions, the save and the label refresh, into one
            // undo entry named "Save Object Option". If the group fails to start, nothing is saved
            // and the method returns.
            using (TransactionGroup transGroup = new TransactionGroup(doc, "Save Object Option"))
            {
                if (transGroup.Start() != TransactionStatus.Started)
                {
                    Logger.LogWarning($"Failed to start transaction group in {nameof(EditObjectOptHandler)}.{nameof(SaveOption)}");
                    return;
                }

                OptionTools.SaveObjectOptions(doc, EditOpt);
                // OriginalOpt is re-read after saving so it reflects what was just written.
                ExtApp.thisApp.EditObjectOpt.OriginalOpt = OptionTools.GetObjectOption(EditOpt.Elem);

                //re-select the objectOpt's valid elems
                if (EditOpt.Elem.Id.Value != doc.ActiveView.Id.Value)
                {
                    // Reached only when the option's element is not the active view itself.
                    // Elements that are no longer valid, for example ones deleted since they were
                    // picked, fail IsValidObject and are left out of the new selection.
                    List<ElementId> selIds = new List<ElementId>();
                    foreach (Element elem in EditOpt.Elems)
                        if (elem.IsValidObject)
                            selIds.Add(elem.Id);
                    uidoc.Selection.SetElementIds(selIds);
                    RefreshLabels(doc, EditOpt);
                }

                transGroup.Assimilate();
            }

        }

        /// <summary>
        /// Does nothing when the option belongs to the active view itself. Otherwise it removes the
        /// active view's "ObjectOptionLabel" labels and adds labels for this single option in one
        /// transaction. When called from SaveOption, that transaction runs inside the save's
        /// transaction group.
        /// </summary>
        private void RefreshLabels(Document doc, ObjectOpt EditOpt)
        {
            Logger.LogDebug($"{nameof(EditObjectOptHandler)}.{nameof(RefreshLabels)}");
            if (EditOpt.Elem.Id.Value != doc.ActiveView.Id.Value)
            {
                string formDataXml = GarbeRenDefaults.GetGarbeRenXML(doc);
                ProjectSettings projSettings = GarbeRenXml.GetProjectSettings(formDataXml);
                List<ObjectOpt> EditOpts = new List<ObjectOpt>
                {
                    EditOpt
                };
                using (Transaction trans = new Transaction(doc, "Refresh Option Labels"))
                {
                    trans.Start();
                    // Deleting before adding inside the same transaction means the view is never
                    // committed with both old and new labels.
                    OptionLabelTools.DeleteOptionLabels(doc, "ObjectOptionLabel", doc.ActiveView);
                    OptionLabelTools.AddObjectOptionLabels(doc, EditOpts);
                    trans.Commit();
                }
            }
        }

    }
}
