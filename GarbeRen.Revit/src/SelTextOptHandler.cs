/*
 * Runs requests from the text-option selection window in Revit's API context. Execute branches on
 * the request field, shares state through ExtApp.thisApp.SelTextOpt, and nests transactions in a
 * TransactionGroup assimilated into one undo entry. SelChanged prunes invalid elements and
 * reselects. RemoveOpt deletes the text-option schema entity from the selected option's elements
 * and moves them to a default option. ShowEditDialog opens the edit dialog.
 */
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq;
using GarbeRen.DataIsolation;
using GarbeRen.DataIsolation.Interfaces;
using GarbeRen.Revit.Models;
using GarbeRen.Revit.Views;

namespace GarbeRen.Revit
{
    public class SelTextOptHandler : IExternalEventHandler
    {
        /// <summary>
        /// Execute acts on this value; anything outside the three cases only logs and clears
        /// WaitingForRevit.
        /// </summary>
        public SelTextOptRequest request = new SelTextOptRequest();
        private DataIsolation.DTOs.SchemaDto schem;
        public SelTextOptHandler()
        {
            // The text-option schema is fetched once and reused for every entity check and delete
            // in RemoveOpt.
            schem = SchemaProvider.TextOptionSchema();
        }
        
        public void Execute(UIApplication app)
        {
            Logger.LogInfo(nameof(SelTextOptHandler) + "." + request.ToString());
            var uidoc = app.ActiveUIDocument;
            Document doc = uidoc.Document;
            try
            {
                if (request == SelTextOptRequest.SelChanged)
                {
                    using (var tg = new TransactionGroup(doc, "Select Text Option"))
                    {
                        tg.Start();
                        // SelOpt is read after RefreshSelection, so labels follow the option that
                        // replaced an emptied one.
                        if (RefreshSelection(uidoc)) RefreshLabels(doc, ExtApp.thisApp.SelTextOpt.SelOpt);
                        // This is a single undo entry; it holds no transaction when
                        // RefreshSelection returned false.
                        tg.Assimilate();
                    }
                }
                else if (request == SelTextOptRequest.RemoveOpt)
                {
                    // Captured before SelTextOpt.SelOpt is reassigned, so its elements stay
                    // reachable for cleanup and transfer.
                    TextOpt SelOpt = ExtApp.thisApp.SelTextOpt.SelOpt;
                    using (var tg = new TransactionGroup(doc, "Remove Text Option"))
                    {
                        tg.Start();

                        using (Transaction t = new Transaction(uidoc.Document, "Remove Text Option"))
                        {
                            t.Start();
                            {
                                foreach (Element elem in SelOpt.Elems)
                                {
                                    var dao = ElementDaoFactory.Create(elem);
                                    // DeleteEntity runs only on elements that hold a valid entity
                                    // of this schema.
                                    if (dao.GetEntity(schem).IsValid())
                                        dao.DeleteEntity(schem);
                                }
                            }
                            t.Commit();
                        }
                        // Unlike the property handler, this ignores element type. Any other option
                        // whose first condition has an empty rule qualifies, and options without
                        // conditions never do.
                        List<TextOpt> SelList = ExtApp.thisApp.SelTextOpt.Opts.Where(TmpOpt => TmpOpt != SelOpt && TmpOpt.Conditions.Count > 0 && String.IsNullOrEmpty(TmpOpt.Conditions[0].Rule)).ToList();
                        TextOpt opt;
                        if (SelList.Count > 0)
                        {
                            // Example: with Opts [A selected, B rule "x", C rule ""], C receives
                            // A's elements. With no match, a new option copying A's Elem and
                            // elements is added.
                            opt = SelList[0];
                            foreach (Element elem in SelOpt.Elems)
                            {
                                opt.Elems.Add(elem);
                            }
                        }
                        else
                        {
                            opt = new TextOpt();
                            opt.Elem = SelOpt.Elem;
                            opt.Elems = new ObservableCollection<Element>(SelOpt.Elems.ToList());
                            ExtApp.thisApp.SelTextOpt.Opts.Add(opt);
                        }
                        ExtApp.thisApp.SelTextOpt.SelOpt = opt;
                        // Removal follows the SelOpt reassignment, so SelOpt always names an
                        // option still in Opts.
                        ExtApp.thisApp.SelTextOpt.Opts.Remove(SelOpt);

                        List<ElementId> ids = new List<ElementId>();
                        foreach (Element el in opt.Elems)
                        {
                            // Invalid elements are skipped because reading their Id throws.
                            if (el.IsValidObject)
                                ids.Add(el.Id);
                        }

                        uidoc.Selection.SetElementIds(ids);
                        RefreshLabels(doc, opt);
                        tg.Assimilate();
                    }
                }
                else if (request == SelTextOptRequest.ShowEditDialog)
                {
                    TextOpt SelOpt = ExtApp.thisApp.SelTextOpt.SelOpt;
                    ExtApp.thisApp.ShowEditTextOptDialog(app, SelOpt);
                    ExtApp.thisApp.SelTextOpt.WaitingForRevit = false;
                    ExtApp.thisApp.SelTextOpt.Close();

                }
            }
            catch (System.Exception ex)
            {
                // Logged and swallowed; disposing the unfinished transaction or group rolls its
                // changes back.
                Logger.LogCritical($"Error in {nameof(SelTextOptHandler)}.Execute", ex);
            }
            // This runs after success or failure, so the window is never left waiting; it is
            // skipped when SelTextOpt is null.
            if (ExtApp.thisApp.SelTextOpt != null) ExtApp.thisApp.SelTextOpt.WaitingForRevit = false;
        }

        /// <summary>
        /// Clears the "TextOptionLabel" labels of the active view and draws labels for this one
        /// option, inside a single transaction.
        /// </summary>
        private void RefreshLabels(Document doc, TextOpt SelOpt)
        {
            Logger.LogDebug($"{nameof(SelTextOptHandler)}.{nameof(RefreshLabels)}");
            List<TextOpt> ItemList = new List<TextOpt>();
            ItemList.Add(SelOpt);
            using (Transaction t = new Transaction(doc, "Refresh Option Labels"))
            {
                t.Start();
                OptionLabelTools.DeleteOptionLabels(doc, "TextOptionLabel", doc.ActiveView);
                OptionLabelTools.AddTextOptionLabels(doc, ItemList);
                t.Commit();
            }
        }

        /// <summary>
        /// Prunes deleted or unlocated elements and drops emptied options. It closes the window and
        /// returns false when none remain; otherwise it sets SelElemCount, falls back to Opts[0]
        /// for an emptied SelOpt, and selects its elements.
        /// </summary>
        private bool RefreshSelection(UIDocument uidoc)
        {
            Logger.LogDebug($"{nameof(SelTextOptHandler)}.{nameof(RefreshSelection)}");
            SelTextOpt selTextOpt = ExtApp.thisApp.SelTextOpt;
            ObservableCollection<TextOpt> Opts = selTextOpt.Opts;
            TextOpt SelOpt = selTextOpt.SelOpt;
            List<ObjectOptBase> dead = new List<ObjectOptBase>();

            //// Remove non valid Elements: ////
            foreach (TextOpt TmpOpt in Opts)
            {
                // Removal is deferred to avoid changing Elems while it is being enumerated.
                List<Element> thedead = new List<Element>();
                foreach (Element el in TmpOpt.Elems)
                {
                    if (!el.IsValidObject || el.Location == null)
                        thedead.Add(el);
                }

                foreach (Element fn in thedead)
                    TmpOpt.Elems.Remove(fn);

                if (TmpOpt.Elems.Count < 1)
                    dead.Add(TmpOpt);
            }

            // Emptied options leave Opts only after the enumeration has finished.
            foreach (ObjectOptBase TmpOpt in dead)
                Opts.Remove((TextOpt)TmpOpt);

            //// count again: ////
            if (Opts.Count > 0)
            {
                int sum = 0;
                foreach (ObjectOptBase TmpOpt in Opts)
                {
                    sum = sum + TmpOpt.Elems.Count;
                }
                // For example, three options holding 1, 4 and 2 elements give 7.
                selTextOpt.SelElemCount = sum;
            }
            else
            {
                ExtApp.thisApp.SelTextOpt.Close();
                return false;
            }


            // An emptied SelOpt is no longer in Opts, so the first survivor replaces it.
            if (SelOpt.Elems.Count < 1)
            {
                SelOpt = Opts[0];
                selTextOpt.SelOpt = SelOpt;
            }

            // Reselect:
            List<ElementId> elemIds = new List<ElementId>();
            foreach (Element elem in SelOpt.Elems)
            {
                elemIds.Add(elem.Id);
            }
            uidoc.Selection.SetElementIds(elemIds);
            uidoc.RefreshActiveView();
            return true;
        }

        public string GetName()
        {
            return null;
        }
    }
}
