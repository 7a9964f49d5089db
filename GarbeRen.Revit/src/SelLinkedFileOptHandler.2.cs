/*
 * Handles Revit external-event requests for a window of linked-file transform options kept on
 * ExtApp.thisApp.SelLinkedFileOpt; the caller sets the request field before the event runs.
 * SelChanged drops elements that are gone or have no location, removes options left empty,
 * reselects elements and redraws labels for the selected option. RemoveOpt deletes the schema
 * entity from the selected option's elements, moves them into an option whose first condition has
 * an empty rule (or a new option), and selects that option. Each run ends by clearing the window's
 * WaitingForRevit flag, even after a logged exception.
 */
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;
using GarbeRen.DataIsolation.DTOs;
using GarbeRen.Logging;
using GarbeRen.Revit.Models;
using GarbeRen.Revit.Views;
using Microsoft.VisualBasic.CompilerServices;
using System;
using System.Collections.Generic;
using System.Linq;

namespace GarbeRen.Revit
{
	// Provides the handler for selecting linked file options.
    public class SelLinkedFileOptHandler : IExternalEventHandler
    {
        #region Properties
        // Gets or sets the request for selecting linked file options.
        public SelLinkedFileOptRequest request;
        //Gets or sets the schema dto for one option.
        SchemaDto schem;
        #endregion

        #region Methods
        // Initializes the handler.
        public SelLinkedFileOptHandler()
        {
            // The transform-option schema is read once here and reused for every entity lookup and
            // delete in RemoveOpt.
            schem = SchemaProvider.TransformOptionSchema();
        }

		/// <summary>
        /// Executes the linked file option handler.
        /// </summary>
        /// <param name="app">Provides the app to the handler.</param>
        public void Execute(UIApplication app)
        {
            // Reads request before anything else, so it must be set before the event is raised.
            Logger.LogInfo($"{nameof(SelLinkedFileOptHandler)}.{request.ToString()}");
            UIDocument uidoc = app.ActiveUIDocument;
            Document doc = uidoc.Document;
            try
            {
                // Only SelChanged, RemoveOpt and ShowEditDialog are handled; any other value only
                // clears WaitingForRevit below.
                if (request == SelLinkedFileOptRequest.SelChanged)
                {
                    // The group merges the label transaction into a single undo step through
                    // Assimilate.
                    using (TransactionGroup tg = new TransactionGroup(doc, "Select Transform Option"))
                    {
                        tg.Start();
                        // Read after RefreshSelection, so labels are drawn for the option that
                        // is selected once emptied options have been replaced.
                        if (RefreshSelection(uidoc))
                        {
                            var SelOpt = ExtApp.thisApp.SelLinkedFileOpt.SelOpt;
                            RefreshLabels(doc, SelOpt);
                        }

                        // Also reached when RefreshSelection closed the window, so an empty group
                        // is assimilated.
                        tg.Assimilate();
                    }
                }
                else if (request == SelLinkedFileOptRequest.RemoveOpt)
                {
                    // Captured before the group so it still refers to the removed option after
                    // SelOpt is reassigned.
                    var TmpOpt = ExtApp.thisApp.SelLinkedFileOpt.SelOpt;
                    using (TransactionGroup tg = new TransactionGroup(doc, "Remove Transform Option"))
                    {
                        tg.Start();

                        using (Transaction t = new Transaction(uidoc.Document, "Remove Transform Option"))
                        {
                            t.Start();
                            foreach (var e in TmpOpt.Elems)
                            {
                                var m2 = ElementDaoFactory.Create(e);
                                // Only elements that actually carry the entity are touched, so
                                // elements without stored option data pass through unchanged.
                                if (m2.GetEntity(schem).IsValid())
                                    m2.DeleteEntity(schem);
                            }
                            t.Commit();
                        }

                        // For example, with options A (first rule "x"), B (first rule empty) and
                        // removed option C, C's elements go to B. When several match, the first
                        // one receives them.
                        var foundOpts = ExtApp.thisApp.SelLinkedFileOpt.Opts.Where(TmpOpt => ((TmpOpt.Conditions.Count > 0) && string.IsNullOrEmpty(TmpOpt.Conditions[0].Rule))).Where(o => o != TmpOpt).ToList();
                        LinkedFileOpt newOpt;
                        if (foundOpts.Count > 0)
                        {
                            newOpt = foundOpts[0];
                            foreach (var e in TmpOpt.Elems)
                            {
                                newOpt.Elems.Add(e);
                            }
                        }
                        else
                        {
                            // No unruled option exists, so one is created with the removed
                            // option's Elem and elements.
                            newOpt = new LinkedFileOpt(null);
                            newOpt.Elem = TmpOpt.Elem;
                            // Builds a separate collection from a snapshot of the elements.
                            newOpt.Elems = new(TmpOpt.Elems.ToList());
                            ExtApp.thisApp.SelLinkedFileOpt.Opts.Add(newOpt);
                        }

                        ExtApp.thisApp.SelLinkedFileOpt.SelOpt = newOpt;
                        ExtApp.thisApp.SelLinkedFileOpt.Opts.Remove(TmpOpt);


                        var tmplist = new List<ElementId>();
                        foreach (var p in newOpt.Elems)
                        {
                            // Elements deleted from the model are skipped, so the selection holds
                            // only live elements.
                            if (p.IsValidObject)
                                tmplist.Add(p.Id);
                        }

                        // The selection shows every element of the receiving option, including
                        // those it held before the merge.
                        uidoc.Selection.SetElementIds(tmplist);

                        RefreshLabels(doc, newOpt);

                        tg.Assimilate();
                    }
                }
                else if (request == SelLinkedFileOptRequest.ShowEditDialog)
                {
                    // Get the opt to config
                    var TmpOpt = ExtApp.thisApp.SelLinkedFileOpt.SelOpt;
                    string selLinkPath = ExtApp.thisApp.SelLinkedFileOpt.SelLinkPath;
                    var revitLinks = ExtApp.thisApp.SelLinkedFileOpt.RevitLinks;

                    // Cleared before Close, as in the other branches.
                    ExtApp.thisApp.SelLinkedFileOpt.WaitingForRevit = false;
                    ExtApp.thisApp.SelLinkedFileOpt.Close();
                }
            }
            catch (Exception ex)
            {
                // The exception is logged and swallowed, so it never propagates back to Revit.
                ProjectData.SetProjectError(ex);
                Logger.LogCritical($"Error in {nameof(SelLinkedFileOptHandler)}.Execute", ex);
                ProjectData.ClearProjectError();
            }
            // Null-checked because the window may already be gone by the end of the run.
            if (ExtApp.thisApp.SelLinkedFileOpt != null)
                ExtApp.thisApp.SelLinkedFileOpt.WaitingForRevit = false;
        }

        /// <summary>
        /// Refreshes the linked file option label.
        /// </summary>
        /// <param name="doc">Provides the document.</param>
        /// <param name="SelOpt">Provides the selected option for refreshing.</param>
        void RefreshLabels(Document doc, LinkedFileOpt SelOpt)
        {
            Logger.LogDebug($"{nameof(SelLinkedFileOptHandler)}.RefreshLabels");
            // A one-item list, so labels are drawn only for the given option.
            var tmplist = new List<LinkedFileOpt>();
            tmplist.Add(SelOpt);
            using (Transaction t = new Transaction(doc, "Refresh Option Labels"))
            {
                t.Start();
                // Old labels are deleted in the same transaction that adds new ones, so the view
                // never commits without labels.
                OptionLabelTools.DeleteOptionLabels(doc, "TransformOptionLabel", doc.ActiveView); // Delete all option labels in active view for files
                OptionLabelTools.AddLinkedFileOptionLabels(doc, tmplist);
                t.Commit();
            }
        }

        /// <summary>
        /// Refreshes the linked file option selection.
        /// </summary>
        /// <param name="uidoc">Provides the UI document.</param>
        /// <returns>True if any option is left to select.</returns>
        bool RefreshSelection(UIDocument uidoc)
        {
            Logger.LogDebug($"{nameof(SelLinkedFileOptHandler)}.RefreshSelection");
            var win = ExtApp.thisApp.SelLinkedFileOpt;
            var opts = win.Opts;
            var SelOpt = win.SelOpt;

            // Empty options are collected first and removed after the loop, since opts cannot
            // change while it is enumerated.
            var removes = new List<ObjectOptBase>();
            foreach (var o in opts)
            {
                // Find and remove invalid Opts
                var removers = new List<Element>();  //state saving, don't remove while enumerating
                foreach (var e in o.Elems)
                {
                    // An element counts as gone when it is invalid or has no Location; for
                    // example, an option with 3 elements, 2 of them deleted, keeps 1.
                    if (!e.IsValidObject || e.Location is null)
                        removers.Add(e);
                }
                foreach (var r in removers)
                {
                    // Removal
                    o.Elems.Remove(r);
                }
                // An option whose elements were all dropped is queued for removal.
                if (o.Elems.Count < 1)
                    removes.Add(o);
            }
            // Remove empty Opts
            foreach (var o in removes)
                opts.Remove((LinkedFileOpt)o);

            if (opts.Count > 0)
            {
                // Refresh the count
                var count = 0;
                foreach (var o in opts)
                    count += o.Elems.Count;
                // Totals elements over all remaining options; options with 3 and 4 elements give
                // 7.
                win.SelElemCount = count;

                // March selection
                if (SelOpt.Elems.Count < 1) //Current selection is removed?
                {
                    // An emptied selected option has just been removed from opts, so selection
                    // falls back to the first remaining option.
                    SelOpt = opts[0];
                    win.SelOpt = SelOpt;
                }
                var tmplist = new List<ElementId>();
                foreach (var e in SelOpt.Elems)
                    tmplist.Add(e.Id);
                // Replaces the Revit selection with the selected option's surviving elements.
                uidoc.Selection.SetElementIds(tmplist);
                uidoc.RefreshActiveView();
                return true;
            }
            else
            {
                // No options remain, so the window closes and the false result makes Execute skip
                // the label redraw.
                win.Close();
                return false;
            }
        }

        // Gets the name of the external event.
        public string GetName()
        {
            // Returns null as the external event's name.
            return null;
        }
        #endregion
    }
}
