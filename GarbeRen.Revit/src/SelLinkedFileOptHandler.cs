/*
 * Handles requests from the linked-file transform option window inside Revit's API context. The
 * window object on ExtApp.thisApp is the shared state it works on. Execute branches on the request
 * field. SelChanged prunes stale elements from every option, selects the current option's elements
 * and redraws its labels. RemoveOpt deletes each element's stored transform-schema entity, hands
 * the elements to a default option and selects them. ShowEditDialog closes the window. Model
 * changes run in transactions inside a TransactionGroup, and WaitingForRevit is cleared at the end
 * even after an error.
 */
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;
using GarbeRen.DataIsolation;
using GarbeRen.DataIsolation.DTOs;
using GarbeRen.DataIsolation.Interfaces;
using GarbeRen.Logging;
using GarbeRen.Revit.Models;
using GarbeRen.Revit.Views;
using System;
using System.Collections.Generic;
using System.Linq;
using WpfAnimatedGif;

namespace GarbeRen.Revit
{
    public class SelLinkedFileOptHandler : IExternalEventHandler
    {
        /// <summary>
        /// Chooses the branch Execute runs; a value matching none of the three handled requests
        /// only logs and clears WaitingForRevit.
        /// </summary>
        public SelLinkedFileOptRequest request;

        private SchemaDto schem;

        public SelLinkedFileOptHandler()
        {
            // Fetched once per handler instance and reused for every entity lookup and delete in
            // the RemoveOpt branch.
            schem = SchemaProvider.TransformOptionSchema();
        }

        public void Execute(UIApplication app)
        {
            Logger.LogInfo(nameof(SelLinkedFileOptHandler) + "." + request.ToString());

            UIDocument uidoc = app.ActiveUIDocument;
            Document doc = uidoc.Document;

            try
            {
                if (request == SelLinkedFileOptRequest.SelChanged)
                {
                    // Assimilate at the end merges the label transaction into a single undo entry
                    // named after this group.
                    using (TransactionGroup trans = new(doc, "Select Transform Option"))
                    {
                        trans.Start();

                        LinkedFileOpt SelOpt = ExtApp.thisApp.SelLinkedFileOpt.SelOpt;

                        // Labels are redrawn only when options remain; on false RefreshSelection
                        // has already closed the window. SelOpt is read again here because
                        // RefreshSelection may have replaced it.
                        if (RefreshSelection(uidoc))
                            RefreshLabels(doc, ExtApp.thisApp.SelLinkedFileOpt.SelOpt);

                        trans.Assimilate();
                    }
                }
                else if (request == SelLinkedFileOptRequest.RemoveOpt)
                {
                    LinkedFileOpt SelOpt = ExtApp.thisApp.SelLinkedFileOpt.SelOpt;

                    using (TransactionGroup trans = new(doc, "Remove Transform Option"))
                    {
                        trans.Start();

                        using (Transaction transaction = new(uidoc.Document, "Remove Transform Option"))
                        {
                            transaction.Start();

                            // Only elements that carry a valid entity for the transform schema
                            // have it deleted; elements without stored data are skipped.
                            foreach (Element elem in SelOpt.Elems)
                            {
                                IElementDao daoElem = ElementDaoFactory.Create(elem);

                                if (daoElem.GetEntity(schem).IsValid())
                                    daoElem.DeleteEntity(schem);
                            }

                            transaction.Commit();
                        }

                        // The default option is the first other one whose first condition has an empty
                        // rule. The Count check keeps Conditions[0] from throwing on options with
                        // no conditions.
                        List<LinkedFileOpt> OptList = ExtApp.thisApp.SelLinkedFileOpt.Opts.Where(TmpOpt => TmpOpt != SelOpt && TmpOpt.Conditions.Count > 0 && string.IsNullOrEmpty(TmpOpt.Conditions[0].Rule)).ToList();

                        LinkedFileOpt TmpSelOpt;

                        // With a default found, the removed option's elements are appended to it.
                        // Otherwise a new option takes over the removed option's Elem and a copy
                        // of its element list, so it does not share that collection, and is added
                        // to the window's list.
                        if (OptList.Count > 0)
                        {
                            TmpSelOpt = OptList[0];

                            foreach (Element elem in SelOpt.Elems)
                                TmpSelOpt.Elems.Add(elem);
                        }
                        else
                        {
                            TmpSelOpt = new LinkedFileOpt(null);
                            TmpSelOpt.Elem = SelOpt.Elem;
                            TmpSelOpt.Elems = new(SelOpt.Elems.ToList());
                            ExtApp.thisApp.SelLinkedFileOpt.Opts.Add(TmpSelOpt);
                        }

                        ExtApp.thisApp.SelLinkedFileOpt.SelOpt = TmpSelOpt;
                        ExtApp.thisApp.SelLinkedFileOpt.Opts.Remove(SelOpt);

                        List<ElementId> SelectedElemIDs = [];

                        // Elements deleted from the model are left out of the new UI selection.
                        foreach (Element elem in TmpSelOpt.Elems)
                        {
                            if (elem.IsValidObject)
                                SelectedElemIDs.Add(elem.Id);
                        }

                        uidoc.Selection.SetElementIds(SelectedElemIDs);
                        // Relabels only the option that now holds the elements; this inner
                        // transaction also joins the group before Assimilate.
                        RefreshLabels(doc, TmpSelOpt);

                        trans.Assimilate();
                    }
                }
                else if (request == SelLinkedFileOptRequest.ShowEditDialog)
                {
                    LinkedFileOpt SelOpt = ExtApp.thisApp.SelLinkedFileOpt.SelOpt;
                    string? SelLinkPath = ExtApp.thisApp.SelLinkedFileOpt.SelLinkPath;
                    var RevitLinks = ExtApp.thisApp.SelLinkedFileOpt.RevitLinks;
                    ExtApp.thisApp.SelLinkedFileOpt.WaitingForRevit = false;
                    ExtApp.thisApp.SelLinkedFileOpt.Close();
                }
            }
            catch (Exception ex)
            {
                Logger.LogCritical($"Error in {nameof(SelLinkedFileOptHandler)}.Execute", ex);
            }

            // Sits after the try/catch so the window stops waiting even when a branch threw; the
            // null check covers the case where no window is set.
            if (ExtApp.thisApp.SelLinkedFileOpt != null)
                ExtApp.thisApp.SelLinkedFileOpt.WaitingForRevit = false;
        }

        /// <summary>
        /// Deletes every TransformOptionLabel in the active view and adds labels for the given
        /// option alone, so only the selected option is labelled. It starts its own Transaction, so
        /// callers must not have one open.
        /// </summary>
        private void RefreshLabels(Document doc, LinkedFileOpt SelOpt)
        {
            Logger.LogDebug($"{nameof(SelLinkedFileOptHandler)}.{nameof(RefreshLabels)}", null);

            List<LinkedFileOpt> Opts = new();
            Opts.Add(SelOpt);

            using (Transaction transaction = new Transaction(doc, "Refresh Option Labels"))
            {
                transaction.Start();
                OptionLabelTools.DeleteOptionLabels(doc, "TransformOptionLabel", doc.ActiveView, null);
                OptionLabelTools.AddLinkedFileOptionLabels(doc, Opts);
                transaction.Commit();
            }
        }

        /// <summary>
        /// Drops from every option the elements that are no longer valid or have no Location, then
        /// removes options left empty. Example: A holds three elements, one deleted, and B holds
        /// one element with no Location; A keeps two, B is removed and SelElemCount becomes 2. With
        /// no options left it closes the window and returns false. Otherwise it selects the current
        /// option's elements and returns true.
        /// </summary>
        private bool RefreshSelection(UIDocument uidoc)
        {
            Logger.LogDebug($"{nameof(SelLinkedFileOptHandler)}.{nameof(RefreshSelection)}", null);

            SelLinkedFileOpt winOpt = ExtApp.thisApp.SelLinkedFileOpt;
            var totalOpts = winOpt.Opts;
            var SelOpt = winOpt.SelOpt;

            List<ObjectOptBase> ptRemovalList = new();

            foreach (LinkedFileOpt opt in totalOpts)
            {
                List<Element> RemoveList = new();

                foreach (Element el in opt.Elems)
                {
                    if (!el.IsValidObject || el.Location == null)
                        RemoveList.Add(el);
                }

                // Removal happens in a second loop so opt.Elems is not changed while the loop
                // above enumerates it; empty options are dropped the same way after the outer
                // loop.
                foreach (Element el in RemoveList)
                    opt.Elems.Remove(el);

                if (opt.Elems.Count < 1)
                    ptRemovalList.Add(opt);
            }

            foreach (var opt in ptRemovalList)
                totalOpts.Remove((LinkedFileOpt)opt);

            if (totalOpts.Count > 0)
            {
                int elemCount = 0;

                foreach (var opt in totalOpts)
                    elemCount += opt.Elems.Count;

                winOpt.SelElemCount = elemCount;
            }
            else
            {
                winOpt.Close();
                return false;
            }

            // If the selected option was emptied, and so removed above, the first remaining option
            // becomes the selection.
            if (SelOpt.Elems.Count < 1)
            {
                SelOpt = totalOpts[0];
                winOpt.SelOpt = SelOpt;
            }

            List<ElementId> SelElemIds = new List<ElementId>();

            List<Element> OptElems = SelOpt.Elems.ToList();

            foreach (Element elem in OptElems)
                SelElemIds.Add(elem.Id);

            // Replaces the whole UI selection with the option's elements, then redraws the view so
            // the change shows.
            uidoc.Selection.SetElementIds(SelElemIds);
            uidoc.RefreshActiveView();

            return true;
        }

        public string GetName()
        {
            return null;
        }
    }
}
