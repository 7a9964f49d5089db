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
	// Provides the handler for selecting object options.
    public class SelObjectOptHandler : IExternalEventHandler
    {
        #region Properties
        // Gets or sets the request for selecting object options.
        public SelObjectOptRequest request;
        //Gets or sets the schema dto for one option.
        SchemaDto schem;
        #endregion

        #region Methods
        // Initializes the handler.
        public SelObjectOptHandler()
        {
            // Object options use their own schema, apart from the one used for linked file
            // options.
            schem = SchemaProvider.ObjectOptionSchema();
        }

		/// <summary>
        /// Executes the object option handler.
        /// </summary>
        /// <param name="app">Provides the app to the handler.</param>
        public void Execute(UIApplication app)
        {
            Logger.LogInfo($"{nameof(SelObjectOptHandler)}.{request.ToString()}");
            UIDocument uidoc = app.ActiveUIDocument;
            Document doc = uidoc.Document;
            try
            {
                if (request == SelObjectOptRequest.SelChanged)
                {
                    // The group folds the label transaction into one undo step; when
                    // RefreshSelection closes the window, the group holds no transaction.
                    using (TransactionGroup tg = new TransactionGroup(doc, "Select Object Option"))
                    {
                        tg.Start();
                        // Read after RefreshSelection, so labels are drawn for the option that
                        // replaced an emptied one.
                        if (RefreshSelection(uidoc))
                            RefreshLabels(doc, ExtApp.thisApp.SelObjectOpt.SelOpt);

                        tg.Assimilate();
                    }
                }
                else if (request == SelObjectOptRequest.RemoveOpt)
                {
                    var TmpOpt = ExtApp.thisApp.SelObjectOpt.SelOpt;
                    using (TransactionGroup tg = new TransactionGroup(doc, "Remove Object Option"))
                    {
                        tg.Start();

                        using (Transaction t = new Transaction(uidoc.Document, "Remove Object Option"))
                        {
                            t.Start();
                            // Stored option data is stripped from every element of the removed
                            // option before the elements are merged.
                            foreach (var e in TmpOpt.Elems)
                            {
                                var m2 = ElementDaoFactory.Create(e);
                                if (m2.GetEntity(schem).IsValid())
                                    m2.DeleteEntity(schem);
                            }
                            t.Commit();
                        }

                        // Another option with an empty rule counts as the unruled option; when
                        // several match, the first receives the elements.
                        var foundOpts = ExtApp.thisApp.SelObjectOpt.Opts.Where(TmpOpt => string.IsNullOrEmpty(TmpOpt.Rule)).Where(o => o != TmpOpt).ToList();
                        ObjectOpt newOpt;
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
                            // With no unruled option left, a new one is built from copies of the
                            // removed option's elements.
                            newOpt = new ObjectOpt();
                            newOpt.Elems = new(TmpOpt.Elems.ToList());
                            ExtApp.thisApp.SelObjectOpt.Opts.Add(newOpt);
                        }

                        // Selection moves to the merged option before the removed one leaves the
                        // list.
                        ExtApp.thisApp.SelObjectOpt.SelOpt = newOpt;
                        ExtApp.thisApp.SelObjectOpt.Opts.Remove(TmpOpt);


                        var tmplist = new List<ElementId>();
                        foreach (var p in newOpt.Elems)
                        {
                            // Deleted elements are skipped, so the selection holds only live ids.
                            if (p.IsValidObject)
                                tmplist.Add(p.Id);
                        }

                        uidoc.Selection.SetElementIds(tmplist);

                        RefreshLabels(doc, newOpt);

                        tg.Assimilate();
                    }
                }
                else if (request == SelObjectOptRequest.ShowEditDialog)
                {
                    // Get the opt to config
                    var TmpOpt = ExtApp.thisApp.SelObjectOpt.SelOpt;

                    // Call the code to display the dialog

                    ExtApp.thisApp.ShowEditObjectOptDialog(app, TmpOpt);
                    // The dialog call comes first; the window is then released and closed.
                    ExtApp.thisApp.SelObjectOpt.WaitingForRevit = false;
                    ExtApp.thisApp.SelObjectOpt.Close();
                }
            }
            catch (Exception ex)
            {
                // Errors are logged and swallowed, so the flag reset below still runs.
                ProjectData.SetProjectError(ex);
                Exception ex2 = ex;
                Logger.LogCritical($"Error in {nameof(SelObjectOptHandler)}.Execute", ex2);
                ProjectData.ClearProjectError();
            }
            // The window may already be gone, as RefreshSelection can close it.
            if (ExtApp.thisApp.SelObjectOpt != null)
                ExtApp.thisApp.SelObjectOpt.WaitingForRevit = false;
        }

        /// <summary>
        /// Refreshes the object option label.
        /// </summary>
        /// <param name="doc">Provides the document.</param>
        /// <param name="SelOpt">Provides the selected option for refreshing.</param>
        void RefreshLabels(Autodesk.Revit.DB.Document doc, ObjectOpt SelOpt)
        {
            Logger.LogDebug($"{nameof(SelObjectOptHandler)}.RefreshLabels");
            var tmplist = new List<ObjectOpt>();
            tmplist.Add(SelOpt);
            using (Transaction t = new Transaction(doc, "Refresh Option Labels"))
            {
                t.Start();
                // Every object option label in the active view is cleared first, so only the
                // selected option's labels remain.
                OptionLabelTools.DeleteOptionLabels(doc, "ObjectOptionLabel", doc.ActiveView); // Delete all option labels in active view for objects
                OptionLabelTools.AddObjectOptionLabels(doc, tmplist);
                t.Commit();
            }
        }

        /// <summary>
        /// Refreshes the object option selection.
        /// </summary>
        /// <param name="uidoc">Provides the UI document.</param>
        /// <returns>True if any option is left to select.</returns>
        bool RefreshSelection(UIDocument uidoc)
        {
            Logger.LogDebug($"{nameof(SelObjectOptHandler)}.RefreshSelection");
            var win = ExtApp.thisApp.SelObjectOpt;
            var opts = win.Opts;
            var SelOpt = win.SelOpt;

            // Empty options are gathered first and removed after the loop, since the option list
            // cannot change while enumerated.
            var removes = new List<ObjectOptBase>();
            foreach (var o in opts)
            {
                // Find and remove invalid Opts
                var removers = new List<Element>();  //state saving, don't remove while enumerating
                foreach (var e in o.Elems)
                {
                    // Deleted or location-less elements drop out, and options left empty are
                    // removed.
                    if (!e.IsValidObject || e.Location is null)
                        removers.Add(e);
                }
                foreach (var r in removers)
                {
                    // Removal
                    o.Elems.Remove(r);
                }
                if (o.Elems.Count < 1)
                    removes.Add(o);
            }
            // Remove empty Opts
            foreach (var o in removes)
                opts.Remove((ObjectOpt)o);
            
            if(opts.Count > 0)
            {
                // Refresh the count
                var count = 0;
                foreach (var o in opts)
                    count += o.Elems.Count;
                // The count covers elements across all remaining options.
                win.SelElemCount = count;
            
                // March selection
                if(SelOpt.Elems.Count < 1) //Current selection is removed?
                {
                    SelOpt = opts[0];
                    win.SelOpt = SelOpt;
                }
                var tmplist = new List<ElementId>();
                foreach (var e in SelOpt.Elems)
                    tmplist.Add(e.Id);
                uidoc.Selection.SetElementIds(tmplist);
                uidoc.RefreshActiveView();
                return true;
            }
            else
            {
                // With no options left, the window closes and false tells the caller to skip the
                // label refresh.
                win.Close();
                return false;
            }
        }

        // Gets the name of the external event.
        public string GetName()
        {
            return null;
        }
        #endregion
    }
}
