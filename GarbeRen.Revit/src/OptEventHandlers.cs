/*
 * Two Revit external-event handlers run requests from the property-option and text-option windows
 * inside Revit's API context. Each reads its `request` field and works on shared state under
 * `ExtApp.thisApp` (`Opts`, `SelOpt`, `SelElemCount`, `WaitingForRevit`, `Close`). A selection
 * change prunes stale elements and reselects. A removal strips the schema entity from the option's
 * elements, merges them into a rule-less option and redraws labels. An edit request opens the edit
 * dialog and closes the window. Each `Execute` clears `WaitingForRevit` on exit, even after an
 * error.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq;
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;

namespace GarbeRen.Revit;

/// <summary>
/// Handles property options; the caller must set `request` before raising the event, and `Execute`
/// reads it once per call.
/// </summary>
public class SelPropertyOptHandler : IExternalEventHandler
{
    public SelPropertyOptRequest request;
    /// <summary>
    /// Loaded once in the constructor and passed to every `GetEntity` and `DeleteEntity` call.
    /// </summary>
    private DataIsolation.DTOs.SchemaDto schem;



    public SelPropertyOptHandler()
    {
        schem = SchemaProvider.PropertyOptionSchema();
    }



    public void Execute(UIApplication app)
    {
        Logger.LogInfo($"{nameof(SelPropertyOptHandler)}.{request}");
        UIDocument uiDoc = app.ActiveUIDocument;
        Document doc = uiDoc.Document;
        try
        {
            if (request == SelPropertyOptRequest.SelChanged)
            {
                // The group bundles the selection refresh and the label transaction into one undo
                // step through `Assimilate`.
                using (TransactionGroup tg = new TransactionGroup(doc, "Select Property Option"))
                {
                    tg.Start();
                    // Captured before `RefreshSelection`, which may switch `SelOpt` to `Opts[0]`;
                    // labels are drawn for this captured option.
                    Models.PropertyOpt SelOpt = ExtApp.thisApp.SelPropertyOpt.SelOpt;
                    // Returns false when every option ended up empty and the window was closed, so
                    // no labels are redrawn.
                    var Ok = RefreshSelection(uiDoc);
                    if (Ok)
                        RefreshLabels(doc, SelOpt);

                    tg.Assimilate();
                }
            }
            else if (request == SelPropertyOptRequest.RemoveOpt)
            {
                // Held here because `SelOpt` is overwritten with the merge target further down.
                var RemOpt = ExtApp.thisApp.SelPropertyOpt.SelOpt;
                using (TransactionGroup tg = new TransactionGroup(doc, "Remove Property Option"))
                {
                    tg.Start();

                    using (Transaction tran = new Transaction(uiDoc.Document, "Remove Property Option"))
                    {
                        tran.Start();
                        foreach (var item in RemOpt.Elems)
                        {
                            var dao = ElementDaoFactory.Create(item);
                            // Only elements that actually carry an entity under this schema get a
                            // delete.
                            if(dao.GetEntity(schem).IsValid())
                                dao.DeleteEntity(schem);
                        }
                        tran.Commit();
                    }

                    Models.PropertyOpt NewOpt;
                    // The merge target is another option on the same element type whose first
                    // condition has an empty rule. Say `Opts` holds a removed wall option W1 and a
                    // wall option W2 whose first rule is `""`: W1's elements join W2.
                    var existOpts = ExtApp.thisApp.SelPropertyOpt.Opts.Where(TmpOpt => !ReferenceEquals(TmpOpt, RemOpt) && TmpOpt.Elem.GetType().Equals(RemOpt.Elem.GetType()) && TmpOpt.Conditions.Count > 0 && string.IsNullOrEmpty(TmpOpt.Conditions[0].Rule)).ToList();

                    if (existOpts.Count > 0)
                    {
                        NewOpt = existOpts[0];
                        foreach (var item in RemOpt.Elems)
                        {
                            NewOpt.Elems.Add(item);
                        }
                    }
                    else
                    {
                        // No such target exists, so a fresh option takes a copy of the removed
                        // option's element list and is appended to `Opts`.
                        NewOpt = new Models.PropertyOpt(null);
                        NewOpt.Elem = RemOpt.Elem;
                        NewOpt.Elems = new ObservableCollection<Element>(RemOpt.Elems.ToList());
                        ExtApp.thisApp.SelPropertyOpt.Opts.Add(NewOpt);
                    }

                    // `SelOpt` moves to the target before `RemOpt` leaves `Opts`, so the selection
                    // never points at a dropped option.
                    ExtApp.thisApp.SelPropertyOpt.SelOpt = NewOpt;

                    ExtApp.thisApp.SelPropertyOpt.Opts.Remove(RemOpt);
                    List<ElementId> elemIdList = new List<ElementId>();

                    foreach (Element elem in NewOpt.Elems)
                    {
                        // Removed elements may have been deleted from the model; only live ones
                        // are selected.
                        if (elem.IsValidObject)
                            elemIdList.Add(elem.Id);
                    }

                    uiDoc.Selection.SetElementIds(elemIdList);

                    RefreshLabels(doc, NewOpt);

                    tg.Assimilate();
                }
            }
            else if (request == SelPropertyOptRequest.ShowEditDialog)
            {
                Models.PropertyOpt SelOpt = ExtApp.thisApp.SelPropertyOpt.SelOpt;
                // After the dialog returns, the window's waiting flag is cleared and the window is
                // closed.
                ExtApp.thisApp.ShowEditPropertyOptDialog(app, SelOpt);
                //Sometimes is needed and sometimes not, so better safe than sorry.
                ExtApp.thisApp.SelPropertyOpt.WaitingForRevit = false;
                ExtApp.thisApp.SelPropertyOpt.Close();
            }
        }
        catch (Exception ex)
        { Logger.LogCritical($"Error in {nameof(SelPropertyOptHandler)}.{nameof(Execute)}", ex); }
        // Runs whether or not a branch threw, so the window never stays waiting on Revit; the null
        // check covers an absent window.
        if (ExtApp.thisApp.SelPropertyOpt != null)
            ExtApp.thisApp.SelPropertyOpt.WaitingForRevit = false;
    }


    /// <summary>
    /// Clears every `PropertyOptionLabel` in the active view and labels only the given option, in a
    /// transaction of its own as Revit requires for model changes.
    /// </summary>
    private void RefreshLabels(Document doc, Models.PropertyOpt SelOpt)
    {
        Logger.LogDebug($"{nameof(SelPropertyOptHandler)}.{nameof(RefreshLabels)}");
        List<Models.PropertyOpt> SelOptList = new List<Models.PropertyOpt>();
        SelOptList.Add(SelOpt);
        using (Transaction tran = new Transaction(doc, "Refresh Option Labels"))
        {
            tran.Start();
            OptionLabelTools.DeleteOptionLabels(doc, "PropertyOptionLabel", doc.ActiveView);
            OptionLabelTools.AddPropertyOptionLabels(doc, SelOptList);
            tran.Commit();
        }
    }

    /// <summary>
    /// Drops elements that are no longer valid or have no `Location`, then drops options left
    /// empty. It updates `SelElemCount` and selects the chosen option's elements, or closes the
    /// window and returns false if no option remains.
    /// </summary>
    private bool RefreshSelection(UIDocument uidoc)
    {
        Logger.LogDebug($"{nameof(SelPropertyOptHandler)}.{nameof(RefreshSelection)}");

        var Father = ExtApp.thisApp.SelPropertyOpt;
        var Opts = Father.Opts;
        var Opt = Father.SelOpt;

        List<Models.ObjectOptBase> TakeOut = new List<Models.ObjectOptBase>();
        foreach (var item in Opts)
        {
            List<Element> Sweep = new List<Element>();
            foreach (var elem in item.Elems)
            {
                var IsOnView = elem.IsValidObject && elem.Location != null;

                if (!IsOnView)
                    Sweep.Add(elem);
            }
            // Removal runs after the scan because changing `Elems` while enumerating it would
            // throw.
            foreach (var elem in Sweep)
            {
                item.Elems.Remove(elem);
            }
            if (item.Elems.Count < 1)
                TakeOut.Add(item);
        }

        foreach (var item in TakeOut)
        {
            // `TakeOut` is typed as the base class, so each entry is cast back for the typed
            // `Opts` collection.
            Opts.Remove((Models.PropertyOpt)item);
        }

        // `SelElemCount` is the total over all remaining options. Options with 3 and 2 valid
        // elements give 5.
        if (Opts.Count > 0)
        {
            int Count = 0;
            foreach (var item in Opts)
            {
                Count += item.Elems.Count;
            }
            Father.SelElemCount = Count;
        }
        else
        {
            Father.Close();
            return false;
        }

        // If the selected option lost all its elements, it was just removed from `Opts`, so the
        // first remaining option becomes selected. Say the selected option B held one deleted
        // element and option A still has one: B is dropped, A is selected, and the count is 1.
        if (Opt.Elems.Count < 1)
        {
            Opt = Opts[0];
            Father.SelOpt = Opt;
        }


        List<ElementId> elemIdList = new List<ElementId>();

        foreach (Element elem in Opt.Elems)
        {
            // No validity check is needed here, since the sweep above already removed invalid
            // elements.
            elemIdList.Add(elem.Id);
        }

        uidoc.Selection.SetElementIds(elemIdList);
        uidoc.RefreshActiveView();

        return true;
    }

    /// <summary>
    /// No display name is supplied for this handler.
    /// </summary>
    public string GetName()
    {
        return null;
    }
}

/// <summary>
/// Text-option counterpart of the property handler, with the same request flow, using the text
/// option schema and `TextOptionLabel` labels.
/// </summary>
public class SelTextOptHandler : IExternalEventHandler
{
    public SelTextOptRequest request;
    private DataIsolation.DTOs.SchemaDto schem;



    public SelTextOptHandler()
    {
        schem = SchemaProvider.TextOptionSchema();
    }




    public void Execute(UIApplication app)
    {
        Logger.LogInfo($"{nameof(SelTextOptHandler)}.{request}");
        UIDocument uiDoc = app.ActiveUIDocument;
        Document doc = uiDoc.Document;
        try
        {
            if (request == SelTextOptRequest.SelChanged)
            {
                using (TransactionGroup tg = new TransactionGroup(doc, "Select Text Option"))
                {
                    tg.Start();
                    Models.TextOpt SelOpt = ExtApp.thisApp.SelTextOpt.SelOpt;
                    var Ok = RefreshSelection(uiDoc);
                    // As with properties, labels go to the option captured before the refresh, and
                    // only when some option survived.
                    if (Ok)
                        RefreshLabels(doc, SelOpt);

                    tg.Assimilate();
                }
            }
            else if (request == SelTextOptRequest.RemoveOpt)
            {
                var RemOpt = ExtApp.thisApp.SelTextOpt.SelOpt;
                using (TransactionGroup tg = new TransactionGroup(doc, "Remove Text Option"))
                {
                    tg.Start();

                    using (Transaction tran = new Transaction(uiDoc.Document, "Remove Text Option"))
                    {
                        tran.Start();
                        foreach (var item in RemOpt.Elems)
                        {
                            var dao = ElementDaoFactory.Create(item);
                            if(dao.GetEntity(schem).IsValid())
                                dao.DeleteEntity(schem);
                        }
                        tran.Commit();
                    }

                    Models.TextOpt NewOpt;
                    // Unlike the property handler, any other option whose first condition has an
                    // empty rule qualifies as the merge target, whatever its element type.
                    var existOpts = ExtApp.thisApp.SelTextOpt.Opts.Where(TmpOpt => !ReferenceEquals(TmpOpt, RemOpt) && TmpOpt.Conditions.Count > 0 && string.IsNullOrEmpty(TmpOpt.Conditions[0].Rule)).ToList();

                    if (existOpts.Count > 0)
                    {
                        NewOpt = existOpts[0];
                        foreach (var item in RemOpt.Elems)
                        {
                            NewOpt.Elems.Add(item);
                        }
                    }
                    else
                    {
                        // Without a target, a new option copies the removed option's elements and
                        // is added to `Opts`.
                        NewOpt = new Models.TextOpt(null);
                        NewOpt.Elem = RemOpt.Elem;
                        NewOpt.Elems = new ObservableCollection<Element>(RemOpt.Elems.ToList());
                        ExtApp.thisApp.SelTextOpt.Opts.Add(NewOpt);
                    }

                    // Switched before the removal below, as in the property branch.
                    ExtApp.thisApp.SelTextOpt.SelOpt = NewOpt;

                    ExtApp.thisApp.SelTextOpt.Opts.Remove(RemOpt);
                    List<ElementId> elemIdList = new List<ElementId>();

                    foreach (Element elem in NewOpt.Elems)
                    {
                        // Skips elements deleted from the model since they joined the option.
                        if (elem.IsValidObject)
                            elemIdList.Add(elem.Id);
                    }

                    uiDoc.Selection.SetElementIds(elemIdList);

                    RefreshLabels(doc, NewOpt);

                    tg.Assimilate();
                }
            }
            else if (request == SelTextOptRequest.ShowEditDialog)
            {
                Models.TextOpt SelOpt = ExtApp.thisApp.SelTextOpt.SelOpt;
                ExtApp.thisApp.ShowEditTextOptDialog(app, SelOpt);
                //Sometimes is needed and sometimes not, so better safe than sorry.
                ExtApp.thisApp.SelTextOpt.WaitingForRevit = false;
                ExtApp.thisApp.SelTextOpt.Close();
            }
        }
        catch (Exception ex)
        { Logger.LogCritical($"Error in {nameof(SelTextOptHandler)}.{nameof(Execute)}", ex); }
        // Clears the flag after every request, including failed ones.
        if (ExtApp.thisApp.SelTextOpt != null)
            ExtApp.thisApp.SelTextOpt.WaitingForRevit = false;
    }


    /// <summary>
    /// Deletes all `TextOptionLabel` labels in the active view, then labels only the given option.
    /// </summary>
    private void RefreshLabels(Document doc, Models.TextOpt SelOpt)
    {
        Logger.LogDebug($"{nameof(SelTextOptHandler)}.{nameof(RefreshLabels)}");
        List<Models.TextOpt> SelOptList = new List<Models.TextOpt>();
        SelOptList.Add(SelOpt);
        using (Transaction tran = new Transaction(doc, "Refresh Option Labels"))
        {
            tran.Start();
            OptionLabelTools.DeleteOptionLabels(doc, "TextOptionLabel", doc.ActiveView);
            OptionLabelTools.AddTextOptionLabels(doc, SelOptList);
            tran.Commit();
        }
    }

    /// <summary>
    /// Prunes invalid or location-less elements and empty options, recomputes `SelElemCount`, and
    /// reselects. It returns false after closing the window when nothing remains.
    /// </summary>
    private bool RefreshSelection(UIDocument uidoc)
    {
        Logger.LogDebug($"{nameof(SelTextOptHandler)}.{nameof(RefreshSelection)}");

        var Father = ExtApp.thisApp.SelTextOpt;
        var Opts = Father.Opts;
        var Opt = Father.SelOpt;

        List<Models.ObjectOptBase> TakeOut = new List<Models.ObjectOptBase>();
        foreach (var item in Opts)
        {
            List<Element> Sweep = new List<Element>();
            foreach (var elem in item.Elems)
            {
                // An element counts as present only if it is still valid and has a `Location`; all
                // others are swept out.
                var IsOnView = elem.IsValidObject && elem.Location != null;

                if (!IsOnView)
                    Sweep.Add(elem);
            }
            foreach (var elem in Sweep)
            {
                item.Elems.Remove(elem);
            }
            if (item.Elems.Count < 1)
                TakeOut.Add(item);
        }

        foreach (var item in TakeOut)
        {
            Opts.Remove((Models.TextOpt)item);
        }

        if (Opts.Count > 0)
        {
            int Count = 0;
            foreach (var item in Opts)
            {
                Count += item.Elems.Count;
            }
            Father.SelElemCount = Count;
        }
        else
        {
            Father.Close();
            return false;
        }

        // An emptied selected option has already left `Opts`, so selection falls back to the first
        // remaining option.
        if (Opt.Elems.Count < 1)
        {
            Opt = Opts[0];
            Father.SelOpt = Opt;
        }


        List<ElementId> elemIdList = new List<ElementId>();

        foreach (Element elem in Opt.Elems)
        {
            elemIdList.Add(elem.Id);
        }

        uidoc.Selection.SetElementIds(elemIdList);
        uidoc.RefreshActiveView();

        return true;
    }

    /// <summary>
    /// No display name is supplied for this handler.
    /// </summary>
    public string GetName()
    {
        return null;
    }
}
