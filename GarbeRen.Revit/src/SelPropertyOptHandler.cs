/*
 * Runs requests from the property-option selection window inside Revit's API context when the
 * external event fires. Execute branches on the request field. SelChanged prunes deleted or
 * unlocated elements and reselects. RemoveOpt strips the property-option schema entity from the
 * selected option's elements and moves them to a default option. ShowEditDialog opens the edit
 * dialog. The model-changing branches nest their transactions in a TransactionGroup that is
 * assimilated into one undo entry, and every branch reads or writes the shared
 * ExtApp.thisApp.SelPropertyOpt state (Opts, SelOpt, WaitingForRevit).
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
    public class SelPropertyOptHandler : IExternalEventHandler
    {
        /// <summary>
        /// Execute branches on this value. A value matching none of the three cases only logs and
        /// clears WaitingForRevit.
        /// </summary>
        public SelPropertyOptRequest request = new SelPropertyOptRequest();
        private DataIsolation.DTOs.SchemaDto schem;

        public SelPropertyOptHandler()
        {
            // The schema is resolved once per handler and reused for every GetEntity and
            // DeleteEntity call in RemoveOpt.
            schem =  SchemaProvider.PropertyOptionSchema();
        }

        public void Execute(UIApplication app)
        {
            Logger.LogInfo(nameof(SelPropertyOptHandler) + "." + request.ToString());
            var uidoc = app.ActiveUIDocument;
            Document doc = uidoc.Document;
            try
            {
                if (request == SelPropertyOptRequest.SelChanged)
                {
                    using (var tg = new TransactionGroup(doc, "Select Property Option"))
                    {
                        tg.Start();
                        // Labels are refreshed with the SelOpt read after RefreshSelection, so if
                        // that call replaced an emptied selected option, labels are drawn for the
                        // new one.
                        if (RefreshSelection(uidoc)) RefreshLabels(doc, ExtApp.thisApp.SelPropertyOpt.SelOpt);
                        // Assimilate merges the label transaction into a single undo entry. When
                        // RefreshSelection returns false, the group holds no transaction.
                        tg.Assimilate();
                    }
                }
                else if (request == SelPropertyOptRequest.RemoveOpt)
                {
                    // The old option is captured here because SelPropertyOpt.SelOpt is reassigned
                    // below, while its elements are still needed for entity removal and transfer.
                    PropertyOpt SelOpt = ExtApp.thisApp.SelPropertyOpt.SelOpt;
                    using (var tg = new TransactionGroup(doc, "Remove Property Option"))
                    {
                        tg.Start();

                        using (Transaction t = new Transaction(uidoc.Document, "Remove Property Option"))
                        {
                            t.Start();
                            {
                                foreach (Element elem in SelOpt.Elems)
                                {
                                    var dao = ElementDaoFactory.Create(elem);
                                    // Only elements that actually carry an entity of this schema
                                    // get DeleteEntity; the rest are skipped.
                                    if (dao.GetEntity(schem).IsValid())
                                        dao.DeleteEntity(schem);
                                }
                            }
                            t.Commit();
                        }
                        // The default option is the first other one of the same element type whose first
                        // condition has an empty rule. Options without conditions never qualify.
                        List<PropertyOpt> SelList = ExtApp.thisApp.SelPropertyOpt.Opts.Where(TmpOpt => TmpOpt != SelOpt && TmpOpt.Elem.GetType().Equals(SelOpt.Elem.GetType()) && TmpOpt.Conditions.Count > 0 && String.IsNullOrEmpty(TmpOpt.Conditions[0].Rule)).ToList();
                        PropertyOpt opt;
                        // Example: with A selected (wall), B (wall, first rule empty) and C
                        // (floor), SelList is [B] and A's elements are appended to B. If nothing
                        // matches, a new option copying A's Elem and elements is added to Opts.
                        if (SelList.Count > 0)
                        {
                            opt = SelList[0];
                            foreach (Element elem in SelOpt.Elems)
                            {
                                opt.Elems.Add(elem);
                            }
                        }
                        else
                        {
                            opt = new PropertyOpt();
                            opt.Elem = SelOpt.Elem;
                            opt.Elems = new ObservableCollection<Element>(SelOpt.Elems.ToList());
                            ExtApp.thisApp.SelPropertyOpt.Opts.Add(opt);
                        }
                        ExtApp.thisApp.SelPropertyOpt.SelOpt = opt;
                        // The old option is removed only after SelOpt points at its replacement,
                        // so SelOpt never refers to an option absent from Opts.
                        ExtApp.thisApp.SelPropertyOpt.Opts.Remove(SelOpt);

                        List<ElementId> ids = new List<ElementId>();
                        foreach (Element el in opt.Elems)
                        {
                            // Deleted elements are left out because reading Id from an invalid
                            // Revit object throws.
                            if (el.IsValidObject)
                                ids.Add(el.Id);
                        }

                        uidoc.Selection.SetElementIds(ids);
                        RefreshLabels(doc, opt);
                        tg.Assimilate();
                    }
                }
                else if (request == SelPropertyOptRequest.ShowEditDialog)
                {
                    PropertyOpt SelOpt = ExtApp.thisApp.SelPropertyOpt.SelOpt;
                    ExtApp.thisApp.ShowEditPropertyOptDialog(app, SelOpt);
                    // The flag is cleared before Close and again after the try block.
                    ExtApp.thisApp.SelPropertyOpt.WaitingForRevit = false;
                    ExtApp.thisApp.SelPropertyOpt.Close();
                }
            }
            catch (System.Exception ex)
            {
                // Exceptions are logged and swallowed. The using blocks dispose any open
                // transaction or group, which rolls back whatever was not committed or
                // assimilated.
                Logger.LogCritical($"Error in {nameof(SelPropertyOptHandler)}.Execute", ex);
            }
            // This runs on every path, including after an exception, so the window stops waiting.
            // The null check guards a null SelPropertyOpt.
            if (ExtApp.thisApp.SelPropertyOpt != null) ExtApp.thisApp.SelPropertyOpt.WaitingForRevit = false;
        }

        /// <summary>
        /// Deletes the "PropertyOptionLabel" labels in the active view, then draws labels for the
        /// given option only, all in one transaction.
        /// </summary>
        private void RefreshLabels(Document doc, PropertyOpt SelOpt)
        {
            Logger.LogDebug($"{nameof(SelPropertyOptHandler)}.{nameof(RefreshLabels)}");
            List<PropertyOpt> ItemList = new List<PropertyOpt>();
            ItemList.Add(SelOpt);
            using (Transaction t = new Transaction(doc, "Refresh Option Labels"))
            {
                t.Start();
                OptionLabelTools.DeleteOptionLabels(doc, "PropertyOptionLabel", doc.ActiveView);
                OptionLabelTools.AddPropertyOptionLabels(doc, ItemList);
                t.Commit();
            }
        }

        /// <summary>
        /// Returns false and closes the window when no option keeps any element. Otherwise it
        /// updates SelElemCount, replaces an emptied SelOpt with the first remaining option, and
        /// selects that option's elements.
        /// </summary>
        private bool RefreshSelection(UIDocument uidoc)
        {
            Logger.LogDebug($"{nameof(SelPropertyOptHandler)}.{nameof(RefreshSelection)}");
            SelPropertyOpt selPropertyOpt = ExtApp.thisApp.SelPropertyOpt;
            ObservableCollection<PropertyOpt> Opts = selPropertyOpt.Opts;
            PropertyOpt SelOpt = selPropertyOpt.SelOpt;
            List<ObjectOptBase> dead = new List<ObjectOptBase>();

            //// Remove non valid Elements: ////
            foreach (PropertyOpt TmpOpt in Opts)
            {
                // Dead elements are collected first and removed afterwards, because removing from
                // a collection while enumerating it throws.
                List<Element> thedead = new List<Element>();
                foreach (Element el in TmpOpt.Elems)
                {
                    // An element counts as dead if it was deleted or has no Location.
                    if (!el.IsValidObject || el.Location == null)
                        thedead.Add(el);
                }

                foreach (Element fn in thedead)
                    TmpOpt.Elems.Remove(fn);

                if (TmpOpt.Elems.Count < 1)
                    dead.Add(TmpOpt);
            }

            // Emptied options are removed after the loop over Opts for the same enumeration
            // reason.
            foreach (ObjectOptBase TmpOpt in dead)
                Opts.Remove((PropertyOpt)TmpOpt);

            //// count again: ////
            if (Opts.Count > 0)
            {
                int sum = 0;
                foreach (ObjectOptBase TmpOpt in Opts)
                {
                    sum = sum + TmpOpt.Elems.Count;
                }
                // Example: remaining options with 3 and 2 elements give SelElemCount 5.
                selPropertyOpt.SelElemCount = sum;
            }
            else
            {
                ExtApp.thisApp.SelPropertyOpt.Close();
                return false;
            }


            // SelOpt is empty only if all its elements were pruned above. It was then removed from
            // Opts, so Opts[0] is the first surviving option.
            if (SelOpt.Elems.Count < 1)
            {
                SelOpt = Opts[0];
                selPropertyOpt.SelOpt = SelOpt;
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

        public String GetName()
        {
            return null;
        }
    }
}
