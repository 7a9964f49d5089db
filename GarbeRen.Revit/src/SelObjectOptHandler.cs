/*
 * Handles requests from the object option window inside Revit's API context, reading and updating
 * the window object held on ExtApp.thisApp. SelChanged prunes stale elements, selects the current
 * option's elements and redraws their ObjectOptionLabel tags. RemoveOpt deletes each element's
 * object-schema entity and moves the elements to an option with no rule, creating one if none
 * exists. ShowEditDialog opens the edit dialog for the selected option and closes the window.
 * Model edits run in transactions grouped and assimilated into one undo step.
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
    public class SelObjectOptHandler : IExternalEventHandler
    {
        /// <summary>
        /// Selects the branch Execute takes; values other than the three handled ones only log and
        /// clear WaitingForRevit.
        /// </summary>
        public SelObjectOptRequest request;

        private SchemaDto schem;

        public SelObjectOptHandler()
        {
            // The object option schema is resolved once here and used by RemoveOpt for every
            // element.
            schem = SchemaProvider.ObjectOptionSchema();
        }

        public void Execute(UIApplication app)
        {
            Logger.LogInfo(nameof(SelObjectOptHandler) + "." + request.ToString());

            UIDocument uidoc = app.ActiveUIDocument;
            Document doc = uidoc.Document;

            try
            {
                if (request == SelObjectOptRequest.SelChanged)
                {
                    // Assimilate at the end folds the label transaction into one undo entry.
                    using (TransactionGroup trans = new(doc, "Select Object Option"))
                    {
                        trans.Start();

                        ObjectOpt SelOpt = ExtApp.thisApp.SelObjectOpt.SelOpt;

                        // RefreshSelection may swap the selected option, so it is read from the
                        // window again; on false the window is already closed and no labels are
                        // drawn.
                        if (RefreshSelection(uidoc))
                            RefreshLabels(doc, ExtApp.thisApp.SelObjectOpt.SelOpt);

                        trans.Assimilate();
                    }
                }
                else if (request == SelObjectOptRequest.RemoveOpt)
                {
                    ObjectOpt SelOpt = ExtApp.thisApp.SelObjectOpt.SelOpt;

                    using (TransactionGroup trans = new(doc, "Remove Object Option"))
                    {
                        trans.Start();

                        using (Transaction transaction = new(uidoc.Document, "Remove Object Option"))
                        {
                            transaction.Start();

                            foreach (Element elem in SelOpt.Elems)
                            {
                                IElementDao daoElem = ElementDaoFactory.Create(elem);

                                // Deletes the entity only where one is stored for this schema, so
                                // elements without option data are left alone.
                                if (daoElem.GetEntity(schem).IsValid())
                                    daoElem.DeleteEntity(schem);
                            }

                            transaction.Commit();
                        }

                        // The default option is the first other one with an empty or null rule.
                        List<ObjectOpt> OptList = ExtApp.thisApp.SelObjectOpt.Opts.Where(TmpOpt => TmpOpt != SelOpt && string.IsNullOrEmpty(TmpOpt.Rule)).ToList();

                        ObjectOpt TmpSelOpt;

                        // Elements move to the existing rule-less option if there is one;
                        // otherwise a new ObjectOpt gets a copy of the element list and is added
                        // to the window's options.
                        if (OptList.Count > 0)
                        {
                            TmpSelOpt = OptList[0];

                            foreach (Element elem in SelOpt.Elems)
                                TmpSelOpt.Elems.Add(elem);
                        }
                        else
                        {
                            TmpSelOpt = new ObjectOpt();
                            TmpSelOpt.Elems = new(SelOpt.Elems.ToList());
                            ExtApp.thisApp.SelObjectOpt.Opts.Add(TmpSelOpt);
                        }

                        ExtApp.thisApp.SelObjectOpt.SelOpt = TmpSelOpt;
                        ExtApp.thisApp.SelObjectOpt.Opts.Remove(SelOpt);

                        List<ElementId> SelectedElemIDs = [];

                        // Deleted elements are skipped so only valid Ids reach the selection.
                        foreach (Element elem in TmpSelOpt.Elems)
                        {
                            if (elem.IsValidObject)
                                SelectedElemIDs.Add(elem.Id);
                        }

                        uidoc.Selection.SetElementIds(SelectedElemIDs);
                        // Labels are redrawn for the option that now owns the elements.
                        RefreshLabels(doc, TmpSelOpt);

                        trans.Assimilate();
                    }
                }
                else if (request == SelObjectOptRequest.ShowEditDialog)
                {
                    ObjectOpt SelOpt = ExtApp.thisApp.SelObjectOpt.SelOpt;
                    // The dialog is shown first, and the window is closed only after that call
                    // returns.
                    ExtApp.thisApp.ShowEditObjectOptDialog(app, SelOpt);
                    ExtApp.thisApp.SelObjectOpt.WaitingForRevit = false;
                    ExtApp.thisApp.SelObjectOpt.Close();
                }
            }
            catch (Exception ex)
            {
                Logger.LogCritical($"Error in {nameof(SelObjectOptHandler)}.Execute", ex);
            }

            // Runs after the try/catch so an exception in any branch still releases the waiting
            // state, provided a window is set.
            if (ExtApp.thisApp.SelObjectOpt != null)
                ExtApp.thisApp.SelObjectOpt.WaitingForRevit = false;
        }

        /// <summary>
        /// Removes all ObjectOptionLabel annotations in the active view, then adds labels for the
        /// given option only, inside its own Transaction.
        /// </summary>
        private void RefreshLabels(Document doc, ObjectOpt SelOpt)
        {
            Logger.LogDebug($"{nameof(SelObjectOptHandler)}.{nameof(RefreshLabels)}", null);

            List<ObjectOpt> Opts = new();
            Opts.Add(SelOpt);

            using (Transaction transaction = new Transaction(doc, "Refresh Option Labels"))
            {
                transaction.Start();
                OptionLabelTools.DeleteOptionLabels(doc, "ObjectOptionLabel", doc.ActiveView, null);
                OptionLabelTools.AddObjectOptionLabels(doc, Opts);
                transaction.Commit();
            }
        }

        /// <summary>
        /// Removes invalid or location-less elements from every option and discards options left
        /// without elements. Example: options holding 4 and 1 elements, where the single one was
        /// deleted, leave one option and SelElemCount 4. If nothing remains the window closes and
        /// false is returned; otherwise the selected option's elements become the UI selection.
        /// </summary>
        private bool RefreshSelection(UIDocument uidoc)
        {
            Logger.LogDebug($"{nameof(SelObjectOptHandler)}.{nameof(RefreshSelection)}", null);

            SelObjectOpt winOpt = ExtApp.thisApp.SelObjectOpt;
            var totalOpts = winOpt.Opts;
            var SelOpt = winOpt.SelOpt;

            List<ObjectOptBase> ptRemovalList = new();

            foreach (ObjectOpt opt in totalOpts)
            {
                List<Element> RemoveList = new();

                foreach (Element el in opt.Elems)
                {
                    if (!el.IsValidObject || el.Location == null)
                        RemoveList.Add(el);
                }

                // Elements are removed after the scan rather than during it, so the collection is
                // not modified while being enumerated.
                foreach (Element el in RemoveList)
                    opt.Elems.Remove(el);

                if (opt.Elems.Count < 1)
                    ptRemovalList.Add(opt);
            }

            foreach (var opt in ptRemovalList)
                totalOpts.Remove((ObjectOpt)opt);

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

            // An emptied selected option was removed above, so the selection falls back to the
            // first option still listed.
            if (SelOpt.Elems.Count < 1)
            {
                SelOpt = totalOpts[0];
                winOpt.SelOpt = SelOpt;
            }

            List<ElementId> SelElemIds = new List<ElementId>();

            List<Element> OptElems = SelOpt.Elems.ToList();

            foreach (Element elem in OptElems)
                SelElemIds.Add(elem.Id);

            // Sets the UI selection to exactly these elements and refreshes the active view.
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
