/*
 * Carries out the exterior-opening auto-dimension panel's requests inside Revit's API context.
 * Execute switches on the request field: it can re-sync the selection, remove the selected option
 * and merge its elements into a default option, or open the option's edit dialog. All three paths
 * read and change shared state on ExtApp.thisApp.SelExtOpeningAutoDim (Opts, SelOpt, SelElemCount,
 * WaitingForRevit). RefreshSelection prunes elements and options and settles SelOpt before
 * RefreshLabels draws labels for that one option, so they must run in that order. Exceptions are
 * logged rather than rethrown, and WaitingForRevit is cleared afterwards in every case.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq;
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;
using GarbeRen.DataIsolation.Interfaces;
using GarbeRen.Revit.Models;
using GarbeRen.Revit.Views;

namespace GarbeRen.Revit;

public class SelExtOpeningAutoDimHandler : IExternalEventHandler
{

    /// <summary>
    /// Execute reads this on each call, so it must be set before the event is raised; a value
    /// matching none of the three branches only clears WaitingForRevit.
    /// </summary>
    public SelExtOpeningAutoDimRequest request;

    /// <summary>
    /// Fetched once in the constructor; the RemoveOpt branch uses it to find and delete the entity
    /// stored on each element.
    /// </summary>
    private DataIsolation.DTOs.SchemaDto schem;

    public SelExtOpeningAutoDimHandler()
    {
        this.schem = SchemaProvider.ExtOpeningAutoDimSchema();
    }

    public void Execute(UIApplication app)
    {
        Logger.LogInfo(string.Format("{0}.{1}", nameof(SelExtOpeningAutoDimHandler), this.request.ToString()));
        UIDocument uidoc = app.ActiveUIDocument;
        Document doc = uidoc.Document;
        try
        {
            // RefreshSelection may swap the panel's SelOpt to opts[0]; the labels are then drawn
            // for the panel's SelOpt as it stands after that call.
            if (this.request == SelExtOpeningAutoDimRequest.SelChanged)
            {
                // RefreshSelection opens no transaction of its own, so the group holds only
                // RefreshLabels' transaction, and Assimilate turns it into a single undo entry.
                using (TransactionGroup transactionGroup = new TransactionGroup(doc, "Select Exterior Opening Auto Dim"))
                {
                    transactionGroup.Start();
                    // On false the panel has already been closed and no labels are redrawn, but
                    // the group is still assimilated.
                    if (this.RefreshSelection(uidoc))
                        this.RefreshLabels(doc, ExtApp.thisApp.SelExtOpeningAutoDim.SelOpt);
                    transactionGroup.Assimilate();
                }
            }
            else if (this.request == SelExtOpeningAutoDimRequest.RemoveOpt)
            {
                // Captured up front because SelOpt is reassigned further down in this branch.
                ExtOpeningAutoDim selOpt = ExtApp.thisApp.SelExtOpeningAutoDim.SelOpt;
                using (TransactionGroup transactionGroup = new TransactionGroup(doc, "Remove Exterior Opening Auto Dim"))
                {
                    transactionGroup.Start();
                    using (Transaction transaction = new Transaction(uidoc.Document, "Remove Exterior Opening Auto Dim"))
                    {
                        transaction.Start();
                        // Only elements whose GetEntity result is valid have the entity deleted,
                        // so elements with no stored data are skipped without error.
                        foreach (Element elem in selOpt.Elems)
                        {
                            IElementDao schemaDao = ElementDaoFactory.Create(elem);
                            if (schemaDao.GetEntity(this.schem).IsValid())
                                schemaDao.DeleteEntity(this.schem);
                        }
                        transaction.Commit();
                    }
                    ObservableCollection<ExtOpeningAutoDim> optsAll = ExtApp.thisApp.SelExtOpeningAutoDim.Opts;
                    // The default option is the first one, other than the removed option, whose
                    // first condition has no ViewId. Options with no conditions never qualify.
                    List<ExtOpeningAutoDim> list = optsAll.Where(TmpOpt => TmpOpt != selOpt && TmpOpt.Conditions.Count > 0 && TmpOpt.Conditions[0].ViewId is null).ToList<ExtOpeningAutoDim>();
                    ExtOpeningAutoDim extOpeningAutoDim;
                    if (list.Count > 0)
                    {
                        extOpeningAutoDim = list[0];
                        // The moved elements are appended after the default option's existing
                        // elements.
                        foreach (Element current in selOpt.Elems)
                            extOpeningAutoDim.Elems.Add(current);
                    }
                    else
                    {
                        extOpeningAutoDim = new ExtOpeningAutoDim();
                        extOpeningAutoDim.Elem = selOpt.Elem;
                        // With no default available, a new option copies Elem and takes a fresh
                        // collection built from a snapshot of the elements, so it shares no
                        // collection with the option being removed.
                        extOpeningAutoDim.Elems = new ObservableCollection<Element>((IEnumerable<Element>)selOpt.Elems.ToList<Element>());
                        ExtApp.thisApp.SelExtOpeningAutoDim.Opts.Add(extOpeningAutoDim);
                    }
                    // SelOpt is switched before the old option leaves Opts, so it is never left
                    // pointing at the removed option.
                    ExtApp.thisApp.SelExtOpeningAutoDim.SelOpt = extOpeningAutoDim;
                    ExtApp.thisApp.SelExtOpeningAutoDim.Opts.Remove(selOpt);
                    List<ElementId> elementIds = new List<ElementId>();
                    foreach (Element current in extOpeningAutoDim.Elems)
                    {
                        // Elements that are no longer valid in the model are left out, so only
                        // live Ids go to SetElementIds.
                        if (current.IsValidObject)
                            elementIds.Add(current.Id);
                    }
                    uidoc.Selection.SetElementIds(elementIds);
                    // Labels are redrawn for the option that received the elements, inside the
                    // same group, so removal and relabelling undo as one step.
                    this.RefreshLabels(doc, extOpeningAutoDim);
                    transactionGroup.Assimilate();
                }
            }
            else if (this.request == SelExtOpeningAutoDimRequest.ShowEditDialog)
            {
                ExtOpeningAutoDim selOpt = ExtApp.thisApp.SelExtOpeningAutoDim.SelOpt;
                // Once this call returns, the panel stops waiting and is closed.
                ExtApp.thisApp.ShowEditExtOpeningAutoDimDialog(app, selOpt);
                ExtApp.thisApp.SelExtOpeningAutoDim.WaitingForRevit = false;
                ExtApp.thisApp.SelExtOpeningAutoDim.Close();
            }
        }
        catch (Exception ex)
        {
            // This also catches an OverflowException from RefreshSelection's checked sum; the
            // using blocks have already disposed any transaction or group left unfinished.
            Logger.LogCritical(string.Format("Error in {0}.{1}", nameof(SelExtOpeningAutoDimHandler), nameof(Execute)), ex);
        }
        // Runs after both success and failure so the panel does not stay waiting; the null check
        // covers the case where the panel reference is null.
        if (ExtApp.thisApp.SelExtOpeningAutoDim != null)
            ExtApp.thisApp.SelExtOpeningAutoDim.WaitingForRevit = false;
    }

    /// <summary>
    /// Opens its own transaction, so no other transaction may be open when it is called. It deletes
    /// every "ExtOpeningAutoDimLabel" label in the active view and then adds labels for the single
    /// given option, so only that option is labelled afterwards.
    /// </summary>
    private void RefreshLabels(Document doc, ExtOpeningAutoDim SelOpt)
    {
        Logger.LogDebug(string.Format("{0}.{1}", nameof(SelExtOpeningAutoDimHandler), nameof(RefreshLabels)));
        List<ExtOpeningAutoDim> optList = new List<ExtOpeningAutoDim>();
        optList.Add(SelOpt);
        using (Transaction transaction = new Transaction(doc, "Refresh Option Labels"))
        {
            transaction.Start();
            OptionLabelTools.DeleteOptionLabels(doc, "ExtOpeningAutoDimLabel", doc.ActiveView, null);
            OptionLabelTools.AddExtOpeningAutoDimLabels(doc, optList);
            transaction.Commit();
        }
    }

    /// <summary>
    /// Returns false after closing the panel when no option survives pruning. Otherwise it makes
    /// sure SelOpt still has elements, selects those elements in Revit and returns true.
    /// </summary>
    private bool RefreshSelection(UIDocument uidoc)
    {
        Logger.LogDebug(string.Format("{0}.{1}", nameof(SelExtOpeningAutoDimHandler), nameof(RefreshSelection)));
        SelExtOpeningAutoDim selExtOpeningAutoDim = ExtApp.thisApp.SelExtOpeningAutoDim;
        ObservableCollection<ExtOpeningAutoDim> opts = selExtOpeningAutoDim.Opts;
        ExtOpeningAutoDim selOpt = selExtOpeningAutoDim.SelOpt;
        List<ObjectOptBase> objectOptBaseList1 = new List<ObjectOptBase>();
        foreach (ObjectOptBase elementOpter in (Collection<ExtOpeningAutoDim>)opts)
        {
            // Elements that are invalid or have no Location are collected first and removed
            // afterwards, because removing from Elems while enumerating it would throw.
            List<Element> elementList = new List<Element>();
            foreach (Element elem in elementOpter.Elems)
            {
                if (!elem.IsValidObject || elem.Location == null)
                    elementList.Add(elem);
            }
            foreach (Element element in elementList)
                _ = elementOpter.Elems.Remove(element);
            // An option left with no elements is marked for removal; the same two-pass approach is
            // used because Opts is being enumerated here.
            if (elementOpter.Elems.Count < 1)
                objectOptBaseList1.Add(elementOpter);
        }
        foreach (ObjectOptBase objectOptBase in objectOptBaseList1)
            _ = opts.Remove((ExtOpeningAutoDim)objectOptBase);
        if (opts.Count > 0)
        {
            int num = 0;
            foreach (ObjectOptBase objectOptBase in (Collection<ExtOpeningAutoDim>)opts)
                num = checked(num + objectOptBase.Elems.Count);
            selExtOpeningAutoDim.SelElemCount = num;
        }
        else
        {
            selExtOpeningAutoDim.Close();
            return false;
        }
        // An empty SelOpt has just been removed from Opts, so the first remaining option takes
        // over as the selection.
        if (selOpt.Elems.Count < 1)
        {
            selOpt = opts[0];
            selExtOpeningAutoDim.SelOpt = selOpt;
        }
        List<ElementId> elementIds = new List<ElementId>();
        foreach (Element element in selOpt.Elems)
            elementIds.Add(element.Id);
        // Replaces the user's current Revit selection with the option's elements, then redraws the
        // active view so the change shows.
        uidoc.Selection.SetElementIds(elementIds);
        uidoc.RefreshActiveView();
        return true;
    }

    public string GetName()
    {
        return null;
    }
}
