/*
 * Runs batch-option browser actions inside Revit's API context. A caller first sets request, plus
 * SelElems or BatchOptionGuid where a branch needs them, then raises the external event, and
 * Execute dispatches on that request. Each branch that edits the document does so in its own
 * transaction, and the editing branches then call RefreshAll to reload the stored property options
 * into the window and flag those whose condition rules fail. Include and exclude lists are kept
 * per element as a GUID list under the field "GUIDS" in an extensible-storage entity, with one
 * schema for each kind.
 */
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq;
using GarbeRen.Revit.Models;
using GarbeRen.Revit.Views;
using GarbeRen.Common;
using GarbeRen.Common.Models;
using System.Windows;
using Autodesk.Revit.UI.Selection;
using Autodesk.Revit.Exceptions;
using GarbeRen.DataIsolation.DTOs;
using GarbeRen.DataIsolation.Interfaces;
using GarbeRen.Logging;
using Microsoft.VisualBasic;

namespace GarbeRen.Revit
{
    public class BatchOptionBrowserHandler : IExternalEventHandler
    {
        /// <summary>
        /// Compared against each BatchOptionBrowserRequest value in turn; a value matching no
        /// branch does nothing except reset the window's message and waiting flag.
        /// </summary>
        public BatchOptionBrowserRequest request;
        public BatchOptionBrowser vBatchOptionBrowser;
        /// <summary>
        /// Read by the SelectElements and ShowElements branches, and overwritten with the user's
        /// new pick by AddExcludeInclude and RemoveExcludeInclude.
        /// </summary>
        public List<Element> SelElems;
        /// <summary>
        /// Id of the batch option that is added to or removed from each picked element's include or
        /// exclude GUID list.
        /// </summary>
        public Guid BatchOptionGuid;

        public BatchOptionBrowserHandler()
        {
        }

        /// <summary>
        /// Called when the external event is raised, so every document change here happens inside
        /// Revit's API context.
        /// </summary>
        public void Execute(UIApplication app)
        {
            Logger.LogInfo($"{nameof(BatchOptionBrowserHandler)}.{request}");
            try
            {
                var uidoc = app.ActiveUIDocument;
                var doc = uidoc.Document;
                if (request == BatchOptionBrowserRequest.Refresh)
                    RefreshAll(doc);
                else if (request == BatchOptionBrowserRequest.SelectElements)
                {
                    var elmIds = new List<ElementId>();
                    // Elements deleted since they were stored report IsValidObject false, so only
                    // ids of elements still in the document are selected.
                    foreach(var v in SelElems)
                        if (v.IsValidObject) elmIds.Add(v.Id);
                    uidoc.Selection.SetElementIds(elmIds);
                }
                else if (request == BatchOptionBrowserRequest.ShowElements)
                {
                    // Filter out invalid elements (elements that were deleted from the document)
                    var validElemIds = new List<ElementId>();
                    foreach (var v in SelElems)
                        if (v.IsValidObject) validElemIds.Add(v.Id);

                    // ShowElements is only called with a non-empty list; when every stored element
                    // is gone, a warning is shown instead.
                    if (validElemIds.Count > 0)
                        uidoc.ShowElements(validElemIds);
                    else
                    {
                        MessageBox.Show("No valid elements to show. All selected elements may have been deleted from the document.", "GarbeRen", MessageBoxButton.OK, MessageBoxImage.Warning);
                    }
                }
                else if (request == BatchOptionBrowserRequest.ExcludeObjects)
                    AddExcludeInclude(uidoc, SchemaProvider.ExcludeBatchOptionsSchema(), "exclusion");
                else if (request == BatchOptionBrowserRequest.IncludeObjects)
                    AddExcludeInclude(uidoc, SchemaProvider.IncludeBatchOptionsSchema(), "inclusion");
                else if (request == BatchOptionBrowserRequest.RemoveExcludeObjects)
                    RemoveExcludeInclude(uidoc, SchemaProvider.ExcludeBatchOptionsSchema(), "exclusion");
                else if (request == BatchOptionBrowserRequest.RemoveIncludeObjects)
                    RemoveExcludeInclude(uidoc, SchemaProvider.IncludeBatchOptionsSchema(), "inclusion");
                else if (request == BatchOptionBrowserRequest.AddPropertyOption)
                {
                    // Inner try so that pressing Esc during the pick, which raises
                    // OperationCanceledException, is logged as a warning rather than reaching the
                    // outer critical catch.
                    try
                    {
                        // The prompt shows in the window while PickObject blocks. It is cleared
                        // after a successful pick; on cancel, the final reset at the end of
                        // Execute clears it.
                        vBatchOptionBrowser.ErrorMessage = "Select Sample Object :";
                        Reference r = uidoc.Selection.PickObject(ObjectType.Element, new SelObjectOptionFilter(), "Select Sample Object");
                        vBatchOptionBrowser.ErrorMessage = "";
                        Element el = doc.GetElement(r);
                        //create BatchPropertyOpt
                        var bpropopt = new BatchPropertyOpt();
                        // A fresh Guid identifies the new option; the edit branch later reloads
                        // the option from the document by this Id.
                        bpropopt.Id = Guid.NewGuid();
                        bpropopt.PropertyOpt = new PropertyOpt(el);
                        bpropopt.PropertyOpt.PrepareForEdit(doc);
                        var vEditBatchPropertyOpt = new EditBatchPropertyOpt();
                        vEditBatchPropertyOpt.lspecFile = GarbeRenDefaults.GetGarbeRenXML(doc); 
                        vEditBatchPropertyOpt.EditOpt = bpropopt;
                        // Only OK (true) writes the option. False or null skips the transaction,
                        // but RefreshAll still runs.
                        if (vEditBatchPropertyOpt.ShowDialog()==true)
                        {
                            using (Transaction trans = new Transaction(doc, "Add Property Option")) //#591aded1-4c03-4898-b7e0-25f8e8e3206d
                            {
                                trans.Start();
                                OptionTools.AddBatchPropertyOption(doc, vEditBatchPropertyOpt.EditOpt);
                                trans.Commit();
                            }
                        }
                        RefreshAll(doc);
                    }
                    catch (Autodesk.Revit.Exceptions.OperationCanceledException ex)
                    {
                        Logger.LogWarning(ex);
                    }
                    catch(Exception ex)
                    {
                        Logger.LogError(nameof(BatchOptionBrowserRequest.AddPropertyOption), ex);
                    }
                }
                else if (request == BatchOptionBrowserRequest.EditPropertyOption)
                {
                    // The option is fetched from the document by the Id of the option selected in
                    // the window, and the dialog edits that object.
                    var editPropertyOpt = OptionTools.GetBatchPropertyOption(doc, vBatchOptionBrowser.SelBatchPropertyOption.Id);
                    var vEditBatchPropertyOpt = new EditBatchPropertyOpt();
                    vEditBatchPropertyOpt.doc = doc;
                    vEditBatchPropertyOpt.lspecFile = GarbeRenDefaults.GetGarbeRenXML(doc);
                    
                    vEditBatchPropertyOpt.EditOpt = editPropertyOpt;

                    //set 1 object of category if none is already set -- used to populate property editor table
                    var collector = new FilteredElementCollector(doc);
                    // Only instances count as samples, since element types are excluded; the first
                    // instance found becomes the sample.
                    var elems = collector.OfCategoryId(editPropertyOpt.CategoryId).WhereElementIsNotElementType().ToElements();
                    // With no instance of the option's category in the project there is no sample
                    // for the editor grid, so the else branch only informs the user.
                    if (elems.Count > 0)
                    {
                        var o = elems[0];
                        vEditBatchPropertyOpt.EditOpt.PropertyOpt.Elem = o;  //set to single valid object of type selected, to use to populate editor grid
                        vEditBatchPropertyOpt.EditOpt.PrepareForEdit(doc);
                        if (vEditBatchPropertyOpt.ShowDialog()== true)
                        {
                            using (Transaction trans = new Transaction(doc, "Edit Property Option")) //#979eed85-ef04-41d8-9dce-f2736206b537
                            {
                                trans.Start();
                                // The edit is stored as delete-then-add inside one transaction,
                                // giving one undo step. The third argument is false here and true
                                // in the delete branch.
                                OptionTools.DeleteBatchPropertyOption(doc, vEditBatchPropertyOpt.EditOpt, false);
                                OptionTools.AddBatchPropertyOption(doc, vEditBatchPropertyOpt.EditOpt);
                                trans.Commit();
                            }
                        }
                    }
                    else
                    {
                        //inform user no objects of chosen category exist in require project -- cannot edit this way
                        var cat = Category.GetCategory(doc, editPropertyOpt.CategoryId);
                        if (cat != null)
                            Interaction.MsgBox("No objects of category '" + cat.Name + "' found in project.");
                        else
                        {
                            // If no Category exists for the id, its integer value is cast to
                            // BuiltInCategory to name it; a value matching no enum member prints
                            // as the bare number.
                            var bic = (BuiltInCategory)editPropertyOpt.CategoryId.Value;
                            Interaction.MsgBox("No objects of category '" + bic.ToString() + "' found in project.");
                        }
                    }
                    RefreshAll(doc);
                }
                else if (request == BatchOptionBrowserRequest.DeletePropertyOption)
                {
                    using (Transaction trans = new Transaction(doc, "Delete Property Option")) //#f9fc6e24-1916-40d4-8ae0-7e61c76e6ef9
                    {
                        trans.Start();
                        OptionTools.DeleteBatchPropertyOption(doc, vBatchOptionBrowser.SelBatchPropertyOption, true);
                        trans.Commit();
                    }
                    RefreshAll(doc);
                }
            }
            catch(Exception ex)
            {
                Logger.LogCritical($"Error in {nameof(BatchOptionBrowserHandler)}.{nameof(Execute)}", ex);
            }
            // These resets run after every request, including after an exception caught and logged
            // above.
            vBatchOptionBrowser.ErrorMessage = "";
            vBatchOptionBrowser.WaitingForRevit = false;
        }

        public string GetName()
        {
            return null;
        }

        /// <summary>
        /// Rebuilds the option list from the document and marks options whose condition rules fail
        /// validation against the GarbeRen XML.
        /// </summary>
        private void RefreshAll(Document doc)
        {
            Logger.LogDebug($"{nameof(BatchOptionBrowserHandler)}.{nameof(RefreshAll)}");
            // Rules can't be validated without the XML, so the refresh stops before replacing the
            // list and leaves the previous options shown alongside the message.
            if (string.IsNullOrEmpty(vBatchOptionBrowser.lspecFile) || !System.IO.File.Exists(vBatchOptionBrowser.lspecFile))
            {
                Logger.LogWarning("GarbeRen XML file not found during refresh");
                vBatchOptionBrowser.ErrorMessage = "GarbeRen XML file path is not set";
                return;
            }
            var optXdoc = GarbeRenXml.GetXdoc(vBatchOptionBrowser.lspecFile);
            // A new ObservableCollection replaces the old one on every refresh; each option is
            // then prepared against the current document.
            vBatchOptionBrowser.BatchPropertyOptions = new ObservableCollection<BatchPropertyOpt>(OptionTools.GetBatchPropertyOptions(doc));
            foreach (var r in vBatchOptionBrowser.BatchPropertyOptions)
            {
                r.PropertyOpt.PrepareForEdit(doc);
                r.GetAffectedElements(doc, true);
                foreach (var f in r.Filters)
                    f.PrepareForEdit(doc);
                try
                {
                    // A rule fails when ValidRule returns a non-null part. The first failing
                    // condition sets HasErrors and stops the check. For example, with conditions
                    // A, B and C where B fails, A passes, B marks the option, and C is never
                    // checked.
                    foreach (var cr in r.PropertyOpt.Conditions)
                    {
                        var opt = new OptRule(optXdoc, cr.Rule);
                        var part = opt.ValidRule(optXdoc);
                        if (part != null)
                        {
                            r.HasErrors = true;
                            break;
                        }
                    }
                }
                catch(Exception ex)
                {
                    // An exception while building or checking a rule also marks the option, and
                    // the loop continues with the next option instead of aborting the refresh.
                    r.HasErrors = true;
                    Logger.LogWarning(ex);
                }
            }
        }

        /// <summary>
        /// Adds BatchOptionGuid to the GUID list of each element the user picks, for the given
        /// schema; varPrompt only changes prompt and message text.
        /// </summary>
        private void AddExcludeInclude(UIDocument uidoc, SchemaDto schem, string varPrompt)
        {
            Logger.LogDebug($"{nameof(BatchOptionBrowserHandler)}.{nameof(AddExcludeInclude)}");
            vBatchOptionBrowser.ErrorMessage = "Select Object(s) :";
            var doc = uidoc.Document;
            SelElems = new List<Element>();
            SelElems = UserInput.SelectElems(uidoc, null, $"Select Object(s) to add Batch Option {varPrompt}");
            // A null or empty pick skips the transaction, the message and the refresh.
            if (SelElems != null)
            {
                if (SelElems.Count() > 0)
                {
                    using (Transaction trans = new Transaction(doc, $"Add Batch Option {varPrompt}")) //#4eb0b334-83e1-47a0-8acd-46d3c88f40c5
                    {
                        trans.Start();
                        foreach (var el in SelElems)
                        {
                            var dao = ElementDao.ElementDaoFactory.Create(el);
                            var ent = dao.GetEntity(schem);
                            IList<Guid> guids;
                            // An element without a valid entity of this schema gets a new entity
                            // and an empty list, so its first add creates the storage.
                            if (ent.IsValid())
                                guids = ent.Get<IList<Guid>>("GUIDS");
                            else
                            {
                                ent = EntityDao.EntityDaoFactory.CreateFromSchema(schem);
                                guids = new List<Guid>();
                            }
                            // The GUID is appended only if absent, so repeated adds leave one
                            // entry. For example, [X] with BatchOptionGuid X stays [X], while [Y]
                            // becomes [Y, X]; only changed elements are written back.
                            bool bFound = false; 
                            foreach (var id in guids)
                            {
                                if (id == BatchOptionGuid)
                                {
                                    bFound = true;
                                    break;
                                }
                            }

                            if (!bFound)
                            {
                                guids.Add(BatchOptionGuid);
                                ent.Set<IList<Guid>>("GUIDS", guids);
                                dao.SetEntity(ent);
                            }
                        }

                        trans.Commit();
                    }
                    // The count is every picked element, including those that already held the
                    // GUID.
                    MessageBox.Show($"Batch Option {varPrompt} added to ({SelElems.Count()}) objects.", "GarbeRen", MessageBoxButton.OK, MessageBoxImage.Information);
                    RefreshAll(doc);

                }
            }
        }

        /// <summary>
        /// Mirrors AddExcludeInclude, except that each picked element is passed to
        /// OptionTools.RemoveException inside a single transaction.
        /// </summary>
        private void RemoveExcludeInclude(UIDocument uidoc, SchemaDto schem, string varPrompt)
        {
            Logger.LogDebug($"{nameof(BatchOptionBrowserHandler)}.{nameof(RemoveExcludeInclude)}");
            vBatchOptionBrowser.ErrorMessage = "Select Object(s) :";
            var doc = uidoc.Document;
            SelElems = new List<Element>();
            SelElems = UserInput.SelectElems(uidoc, null, $"Select Object(s) to remove Batch Option {varPrompt}");
            if (SelElems != null)
            {
                if (SelElems.Count() > 0)
                {
                    using (Transaction trans = new Transaction(doc, $"Remove Batch Option Exception{varPrompt}")) //#1a7f1307-ec28-46cb-959d-655341e39a6a
                    {
                        trans.Start();
                        foreach (var el in SelElems)
                            OptionTools.RemoveException(el, BatchOptionGuid, schem);
                        trans.Commit();
                    }
                    // The count is the number of elements picked, not the number that actually
                    // held the GUID.
                    MessageBox.Show($"Batch Option {varPrompt} removed from ({SelElems.Count()}) objects.", "GarbeRen", MessageBoxButton.OK, MessageBoxImage.Information);
                    RefreshAll(doc);

                }
            }
        }
    }
}
