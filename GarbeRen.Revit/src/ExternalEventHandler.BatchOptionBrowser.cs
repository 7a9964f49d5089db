/*
 * Runs Revit-side work for a batch option browser window from inside an external event. Execute
 * reads the public request field and, depending on the request, SelElems, BatchOptionGuid and the
 * vBatchOptionBrowser window, then takes one branch of an if/else chain. The branches select or
 * show stored elements, add or remove BatchOptionGuid in a schema entity on picked elements, or
 * add, edit and delete property options inside Revit transactions. Most branches that write end by
 * calling RefreshAll, which rebuilds the window's option list and flags options whose rules fail
 * validation. After the dispatch, including when the outer catch handled an exception, Execute
 * clears the window's ErrorMessage and WaitingForRevit. A second handler only completes a
 * TaskCompletionSource when Revit runs it.
 */
using Autodesk.Revit.DB;
using Autodesk.Revit.Exceptions;
using Autodesk.Revit.UI;
using Autodesk.Revit.UI.Selection;
using GarbeRen.Revit.Models;
using GarbeRen.Revit.Views;
using GarbeRen.DataIsolation;
using GarbeRen.DataIsolation.DTOs;
using GarbeRen.DataIsolation.Interfaces;
using System;
using wf = System.Windows.Forms;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Threading.Tasks;
using GarbeRen.Common;
using System.Windows;
using GarbeRen.Common.Models;
using System.Xml.Linq;
using Microsoft.VisualBasic;

namespace GarbeRen.Revit
{
    public class BatchOptionBrowserHandler : IExternalEventHandler
    {
        /// <summary>
        /// Chosen action; a value that no branch matches does nothing except reset the window flags
        /// at the end of Execute.
        /// </summary>
        public BatchOptionBrowserRequest request;
        /// <summary>
        /// Window state read and written by every branch and by RefreshAll; it must be set before
        /// Execute runs, because the last two lines of Execute use it without a null check.
        /// </summary>
        public BatchOptionBrowser vBatchOptionBrowser;
        /// <summary>
        /// Elements for the SelectElements and ShowElements requests; AddExcludeInclude and
        /// RemoveExcludeInclude overwrite it with the user's picks, so a later select or show
        /// request uses those picks unless the field is set again.
        /// </summary>
        public List<Element> SelElems;
        /// <summary>
        /// GUID that AddExcludeInclude appends to, and RemoveExcludeInclude removes from, the
        /// picked elements' schema entities.
        /// </summary>
        public Guid BatchOptionGuid;
        public BatchOptionBrowserHandler()
        { }

        public void Execute(UIApplication app)
        {
            Logger.LogInfo($"{nameof(BatchOptionBrowserHandler)}.{request.ToString()}");

            try
            {
                UIDocument uiDocument = app.ActiveUIDocument;
                Document doc = uiDocument.Document;

                if (request == BatchOptionBrowserRequest.Refresh)
                {
                    RefreshAll(doc);
                }

                else if (request == BatchOptionBrowserRequest.SelectElements)
                {
                    // Elements deleted since they were stored fail IsValidObject and are skipped,
                    // so stale references never reach the selection; if none are valid, an empty
                    // id list is passed.
                    List<ElementId> ids = new List<ElementId>();
                    foreach (Element e in SelElems)
                    {
                        if (e.IsValidObject)
                            ids.Add(e.Id);
                    }

                    uiDocument.Selection.SetElementIds(ids);
                }

                else if (request == BatchOptionBrowserRequest.ShowElements)
                {
                    List<ElementId> ids = new List<ElementId>();
                    foreach (Element e in SelElems)
                    {
                        if (e.IsValidObject)
                            ids.Add(e.Id);
                    }

                    // Unlike SelectElements, this branch warns on an empty list instead of calling
                    // ShowElements with no ids.
                    if (ids.Count == 0)
                    {
                        MessageBox.Show("No valid elements to show. All selected elements may have been deleted from the document.", "GarbeRen", MessageBoxButton.OK, MessageBoxImage.Warning);
                    }
                    else
                    {
                        uiDocument.ShowElements(ids);
                    }
                }

                else if (request == BatchOptionBrowserRequest.ExcludeObjects)
                {
                    // Exclusion and inclusion share one routine; the schema decides which entity
                    // receives the GUID, and the string only fills prompts, the transaction name
                    // and the message.
                    AddExcludeInclude(uiDocument, SchemaProvider.ExcludeBatchOptionsSchema(), "exclusion");
                }

                else if (request == BatchOptionBrowserRequest.IncludeObjects)
                {
                    AddExcludeInclude(uiDocument, SchemaProvider.IncludeBatchOptionsSchema(), "inclusion");
                }

                else if (request == BatchOptionBrowserRequest.RemoveExcludeObjects)
                {
                    RemoveExcludeInclude(uiDocument, SchemaProvider.ExcludeBatchOptionsSchema(), "exclusion");
                }

                else if (request == BatchOptionBrowserRequest.RemoveIncludeObjects)
                {
                    RemoveExcludeInclude(uiDocument, SchemaProvider.IncludeBatchOptionsSchema(), "inclusion");
                }

                else if (request == BatchOptionBrowserRequest.AddPropertyOption)
                {
                    // Inner try so that cancelling the pick is logged as a warning, not as a
                    // critical error, and skips the dialog, the transaction and the refresh.
                    try
                    {
                        // select a sample object for the property option
                        vBatchOptionBrowser.ErrorMessage = "Select Sample Object :";
                        // Blocks until the user picks an element; SelObjectOptionFilter decides
                        // which elements can be picked.
                        Reference r = uiDocument.Selection.PickObject(ObjectType.Element, new SelObjectOptionFilter(), "Select Sample Object");

                        // Cleared only after a successful pick; on cancel the prompt is cleared by
                        // the last lines of Execute.
                        vBatchOptionBrowser.ErrorMessage = "";

                        Element optElem = doc.GetElement(r);
                        BatchPropertyOpt batchPropertyOpt = new BatchPropertyOpt();
                        // A fresh GUID gives the new option its identity; the edit branch later
                        // looks an option up by this Id.
                        batchPropertyOpt.Id = Guid.NewGuid();
                        batchPropertyOpt.PropertyOpt = new PropertyOpt(optElem);
                        batchPropertyOpt.PropertyOpt.PrepareForEdit(doc);

                        EditBatchPropertyOpt editBatchPropertySetWindow = new EditBatchPropertyOpt();
                        editBatchPropertySetWindow.lspecFile = GarbeRenDefaults.GetGarbeRenXML(doc);
                        editBatchPropertySetWindow.EditOpt = batchPropertyOpt;

                        // If the dialog is cancelled nothing is written, but the list is still
                        // refreshed below.
                        if (editBatchPropertySetWindow.ShowDialog() == true)
                        {
                            // If AddBatchPropertyOption throws, Commit is skipped and the
                            // exception goes to the inner catch below.
                            using (Transaction trans = new Transaction(doc, "Add Property Option"))
                            {
                                trans.Start();

                                OptionTools.AddBatchPropertyOption(doc, editBatchPropertySetWindow.EditOpt);

                                trans.Commit();
                            }
                        }
                        RefreshAll(doc);
                    }
                    catch (Autodesk.Revit.Exceptions.OperationCanceledException ex)
                    {
                        Logger.LogWarning(ex);
                    }

                    catch (Exception ex)
                    {
                        Logger.LogError("AddPropertyOption", ex);
                    }
                }

                else if (request == BatchOptionBrowserRequest.EditPropertyOption)
                {
                    // This branch has no inner try, so an error here, including one from the
                    // dialog, goes to the outer catch and the RefreshAll at the end of the branch
                    // is skipped.
                    BatchPropertyOpt batchPropertyOpt = OptionTools.GetBatchPropertyOption(doc, vBatchOptionBrowser.SelBatchPropertyOption.Id);

                    EditBatchPropertyOpt editBatchPropertyOptWindow = new EditBatchPropertyOpt();
                    editBatchPropertyOptWindow.doc = doc;
                    editBatchPropertyOptWindow.lspecFile = GarbeRenDefaults.GetGarbeRenXML(doc);
                    editBatchPropertyOptWindow.EditOpt = batchPropertyOpt;

                    // select a sample object for the property option

                    FilteredElementCollector optElems = new FilteredElementCollector(doc);
                    // Gathers instances, not types, of the option's category; the first one found
                    // is used as the sample element for the dialog.
                    List<Element> optElements = optElems.OfCategoryId(batchPropertyOpt.CategoryId).WhereElementIsNotElementType().ToElements() as List<Element>;
                    // With no instance of the category the dialog is not shown; a message names
                    // the category instead.
                    if (optElements.Count > 0)
                    {
                        Element optElem = optElements[0];
                        editBatchPropertyOptWindow.EditOpt.PropertyOpt.Elem = optElem;
                        editBatchPropertyOptWindow.EditOpt.PrepareForEdit(doc);

                        if (editBatchPropertyOptWindow.ShowDialog() == true)
                        {
                            using (Transaction trans = new Transaction(doc, "Edit Property Option"))
                            {
                                trans.Start();

                                // Edit is done as delete then add inside one transaction, so both
                                // are committed together or, if either throws, Commit is never
                                // reached; the delete here passes false where the delete request
                                // passes true.
                                OptionTools.DeleteBatchPropertyOption(doc, editBatchPropertyOptWindow.EditOpt, false);
                                OptionTools.AddBatchPropertyOption(doc, editBatchPropertyOptWindow.EditOpt);

                                trans.Commit();
                            }
                        }
                    }

                    else
                    {
                        // GetCategory can return null; the name then comes from casting the id's
                        // value to BuiltInCategory.
                        Category cat = Category.GetCategory(doc, batchPropertyOpt.CategoryId);
                        if (cat != null)
                            Interaction.MsgBox("No objects of category '" + cat.Name + "' found in project.", MsgBoxStyle.ApplicationModal);
                        else
                        {
                            BuiltInCategory builtInCat = (BuiltInCategory)batchPropertyOpt.CategoryId.Value;
                            Interaction.MsgBox("No objects of category '" + builtInCat.ToString() + "' found in project.", MsgBoxStyle.ApplicationModal);
                        }
                    }

                    RefreshAll(doc);
                }
                else if (request == BatchOptionBrowserRequest.DeletePropertyOption)
                {
                    // Deletes the option currently selected in the window; no confirmation is
                    // asked here.
                    using (Transaction trans = new Transaction(doc, "Delete Property Option"))
                    {
                        trans.Start();

                        OptionTools.DeleteBatchPropertyOption(doc, vBatchOptionBrowser.SelBatchPropertyOption, true);

                        trans.Commit();
                    }

                    RefreshAll(doc);
                }
            }
            catch (Exception ex)
            {
                // Any exception from the branches above ends up here, so the flag resets below
                // still run.
                Logger.LogCritical($"Error in {nameof(BatchOptionBrowserHandler)}.Execute", ex);
            }

            vBatchOptionBrowser.ErrorMessage = "";
            // Setting this to false ends the window's waiting state once Revit has finished the
            // request.
            vBatchOptionBrowser.WaitingForRevit = false;
        }

        // Name of this External Events Handler class.
        public string GetName()
        { return null; }

        /// <summary>
        /// Reloads every option from the document and recomputes its affected elements and
        /// HasErrors. If the GarbeRen XML path is empty or the file is missing, it only sets an
        /// error message and leaves the current list untouched.
        /// </summary>
        private void RefreshAll(Document doc)
        {
            Logger.LogDebug($"{nameof(BatchOptionBrowserHandler)}.{nameof(RefreshAll)}", null);

            // Guard: returning early leaves BatchPropertyOptions exactly as it was.
            if (string.IsNullOrEmpty(vBatchOptionBrowser.lspecFile) || !System.IO.File.Exists(vBatchOptionBrowser.lspecFile))
            {
                Logger.LogWarning("GarbeRen XML file not found during refresh");
                vBatchOptionBrowser.ErrorMessage = "GarbeRen XML file path is not set";
                return;
            }

            // The XML is parsed once and shared by the rule checks of every option.
            XDocument xdocGarbeRen = GarbeRenXml.GetXdoc(vBatchOptionBrowser.lspecFile);
            // A new collection replaces the old one instead of changing it in place.
            vBatchOptionBrowser.BatchPropertyOptions = new System.Collections.ObjectModel.ObservableCollection<BatchPropertyOpt>(OptionTools.GetBatchPropertyOptions(doc));
            foreach (BatchPropertyOpt batchOpt in vBatchOptionBrowser.BatchPropertyOptions)
            {
                batchOpt.PropertyOpt.PrepareForEdit(doc);
                batchOpt.GetAffectedElements(doc, true);

                // Each filter is prepared against the current document, like the option itself
                // above.
                foreach (BatchPropertyOptFilter f in batchOpt.Filters)
                    f.PrepareForEdit(doc);

                // setting the HasErrors property value without the following methods will slow down the UI
                // if its done every refresh of the BatchOptionBrowser AND there are a large amount of rules in an option
                try
                {
                    // The first condition whose rule fails sets HasErrors and stops the loop; this
                    // code only ever sets HasErrors to true, never back to false.
                    foreach(PropertyOptCond cond in batchOpt.PropertyOpt.Conditions)
                    {
                        OptRule rule = new OptRule(xdocGarbeRen, cond.Rule);
                        RulePart part = rule.ValidRule(xdocGarbeRen);
                        // if the RulePart object is not null then it has encountered an error
                        if (part != null)
                        {
                            batchOpt.HasErrors = true;
                            break;
                        }
                    }
                }
                catch (Exception ex)
                {
                    // A failure while building or checking a rule marks only this option as having
                    // errors, and the loop continues with the remaining options.
                    batchOpt.HasErrors = true;
                    Logger.LogWarning(ex);
                }
            }
        }

        /// <summary>
        /// Lets the user pick elements, then in one transaction appends BatchOptionGuid to each
        /// element's "GUIDS" list in the given schema's entity, unless it is already there.
        /// Example: an element holding [A] with BatchOptionGuid B ends up with [A, B]; an element
        /// already holding [A, B] is left untouched.
        /// </summary>
        private void AddExcludeInclude(UIDocument uidoc, SchemaDto schem, string varPrompt)
        {
            Logger.LogDebug($"{nameof(BatchOptionBrowserHandler)}.{nameof(AddExcludeInclude)}", null);

            // The prompt shows in the window while the user picks; Execute clears it afterwards.
            vBatchOptionBrowser.ErrorMessage = "Select Object(s) :";
            Document doc = uidoc.Document;

            SelElems = new List<Element>();

            // The picks replace SelElems, which the select and show requests also read.
            SelElems = UserInput.SelectElems(uidoc, null, "Select Object(s) to add Batch Option " + varPrompt, true);

            // With a null or empty result nothing is written, no message is shown and no refresh
            // happens.
            if (SelElems != null)
                if (SelElems.Count > 0)
                {
                    using (Transaction trans = new Transaction(doc, "Add Batch Option " + varPrompt))

                    {
                        trans.Start();

                        foreach (Element elem in SelElems)
                        {
                            IElementDao daoUtil = ElementDaoFactory.Create(elem);

                            IEntityDao entity = daoUtil.GetEntity(schem);
                            System.Collections.Generic.IList<Guid> guids;
                            // An element without a valid entity gets a new one from the schema and
                            // starts with an empty list.
                            if (entity.IsValid())
                                guids = entity.Get<IList<Guid>>("GUIDS");
                            else
                            {
                                entity = EntityDao.EntityDaoFactory.CreateFromSchema(schem);
                                guids = new List<Guid>();
                            }

                            // The duplicate check keeps each GUID at most once in an element's
                            // list.
                            bool alreadyAssigned = false;
                            foreach (Guid id in guids)
                            {
                                if (id == BatchOptionGuid)
                                {
                                    alreadyAssigned = true;
                                    break;
                                }
                            }

                            if (!alreadyAssigned)
                            {
                                guids.Add(BatchOptionGuid);
                                // The whole list is written back under "GUIDS", and SetEntity
                                // stores the entity only when the GUID was actually added.
                                entity.Set<IList<Guid>>("GUIDS", guids);

                                daoUtil.SetEntity(entity);
                            }
                        }

                        // The message after Commit reports SelElems.Count, which includes picked
                        // elements that already carried the GUID and were left unchanged.
                        trans.Commit();
                    }

                    // show confirmation dialog
                    MessageBox.Show("Batch Option " + varPrompt + " added to (" + SelElems.Count.ToString() + ") objects.", "GarbeRen", MessageBoxButton.OK, MessageBoxImage.Information);

                    RefreshAll(doc);
                }
        }

        /// <summary>
        /// Same pick, transaction, message and refresh flow as AddExcludeInclude, but the removal
        /// for each element is left to OptionTools.RemoveException.
        /// </summary>
        private void RemoveExcludeInclude(UIDocument uidoc, SchemaDto schem, string varPrompt)
        {
            Logger.LogDebug($"{nameof(BatchOptionBrowserHandler)}.{nameof(RemoveExcludeInclude)}", null);

            vBatchOptionBrowser.ErrorMessage = "Select Object(s) :";
            Document doc = uidoc.Document;

            SelElems = new List<Element>();

            SelElems = UserInput.SelectElems(uidoc, null, "Select Object(s) to remove Batch Option " + varPrompt, true);

            if (SelElems != null)
                if (SelElems.Count > 0)
                {
                    using (Transaction trans = new Transaction(doc, "Remove Batch Option Exception " + varPrompt))
                    {
                        trans.Start();

                        foreach (Element elem in SelElems)
                        {
                            OptionTools.RemoveException(elem, BatchOptionGuid, schem);
                        }

                        trans.Commit();
                    }

                    // show confirmation dialog
                    MessageBox.Show("Batch Option " + varPrompt + " removed from (" + SelElems.Count.ToString() + ") objects.", "GarbeRen", MessageBoxButton.OK, MessageBoxImage.Information);

                    RefreshAll(doc);
                }

        }
    }

    /// <summary>
    /// Completes the given TaskCompletionSource when Revit runs this event, so code awaiting its
    /// Task continues after that point.
    /// </summary>
    public class ContinueAfterCommandHandler : IExternalEventHandler
    {
        private TaskCompletionSource<bool> _tcs;

        public ContinueAfterCommandHandler(TaskCompletionSource<bool> tcs) => _tcs = tcs;

        public void Execute(UIApplication app)
        {
            Logger.LogInfo($"{nameof(ContinueAfterCommandHandler)}");

            try
            {
                // SetResult throws if the task is already complete, so running this handler a
                // second time ends in the critical log below.
                _tcs.SetResult(true);
            }
            
            catch (Exception ex)
            {
                Logger.LogCritical($"Error in {nameof(ContinueAfterCommandHandler)}.Execute",ex);
            }
        }

        /// <summary>
        /// Unlike the other handlers here, GetName returns a fixed name instead of null.
        /// </summary>
        public string GetName() => "ContinueAfterCommandHandler";
    }
}
