/*
 * Handles the interior auto-dimension wall-override panel's requests while Revit grants API
 * access. Execute switches on the request field to do one of three things: re-sync the selection
 * with the model, remove the selected override and move its walls into a default override, or open
 * the edit dialog for the selected override. The code shares state on
 * ExtApp.thisApp.SelIntAutoDimWallOverride: Opts, SelOpt, SelElemCount and WaitingForRevit.
 * RefreshSelection first drops dead elements and empty overrides and settles SelOpt; only then
 * does RefreshLabels redraw labels for that override. Failures are logged and not rethrown, and
 * WaitingForRevit is cleared afterwards in every case.
 */
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;
using GarbeRen.DataIsolation.Interfaces;
using GarbeRen.Revit.Models;
using GarbeRen.Revit.Views;
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq;

namespace GarbeRen.Revit;

public class SelIntAutoDimWallOverrideHandler : IExternalEventHandler
{
    /// <summary>
    /// Set before the external event is raised, since Execute reads it on each call; an unmatched
    /// value leads only to WaitingForRevit being reset.
    /// </summary>
    public SelIntAutoDimWallOverrideRequest request;
    /// <summary>
    /// Schema descriptor obtained once in the constructor; the RemoveOpt branch uses it to locate
    /// and delete each wall's override entity.
    /// </summary>
    private DataIsolation.DTOs.SchemaDto schem;

    public SelIntAutoDimWallOverrideHandler()
    {
        this.schem = SchemaProvider.IntAutoDimWallInstanceOverridesSchema();
    }

    public void Execute(UIApplication app)
    {
        Logger.LogInfo(string.Format("{0}.{1}", nameof(SelIntAutoDimWallOverrideHandler), this.request.ToString()));
        UIDocument uidoc = app.ActiveUIDocument;
        Document doc = uidoc.Document;
        try
        {
            // RefreshSelection can replace SelOpt with opts[0]; labels are redrawn for SelOpt as
            // it stands after that call.
            if (this.request == SelIntAutoDimWallOverrideRequest.SelChanged)
            {
                // Only RefreshLabels opens a transaction here; the group and its Assimilate make
                // that transaction a single named undo entry.
                using (TransactionGroup transactionGroup = new TransactionGroup(doc, "Select Interior Auto Dimension Wall Override"))
                {
                    transactionGroup.Start();
                    // False means every override ended up empty and the panel was closed, so no
                    // labels are redrawn.
                    if (this.RefreshSelection(uidoc))
                        this.RefreshLabels(doc, ExtApp.thisApp.SelIntAutoDimWallOverride.SelOpt);
                    transactionGroup.Assimilate();
                }
            }
            else if (this.request == SelIntAutoDimWallOverrideRequest.RemoveOpt)
            {
                // Held in a local because SelOpt is replaced later in this branch and the original
                // is still needed for removal.
                IntAutoDimWallOverride selOpt = ExtApp.thisApp.SelIntAutoDimWallOverride.SelOpt;
                using (TransactionGroup transactionGroup = new TransactionGroup(doc, "Remove Interior Auto Dimension Wall Override"))
                {
                    transactionGroup.Start();
                    using (Transaction transaction = new Transaction(uidoc.Document, "Remove Interior Auto Dimension Wall Override"))
                    {
                        transaction.Start();
                        // Deletes the override entity only where GetEntity returns a valid one, so
                        // walls that carry no override data are simply passed over.
                        foreach (Element elem in selOpt.Elems)
                        {
                            IElementDao schemaDao = ElementDaoFactory.Create(elem);
                            if (schemaDao.GetEntity(this.schem).IsValid())
                                schemaDao.DeleteEntity(this.schem);
                        }
                        transaction.Commit();
                    }
                    IntAutoDimWallOverride autoOptBase = null;
                    // Picks the first other override that has no view with IsChecked true; an
                    // override with no views at all qualifies. Example: Opts = [A (being removed),
                    // B (one checked view), C (views unchecked or null)] selects C.
                    foreach (IntAutoDimWallOverride intAutoDimWallOverride in (Collection<IntAutoDimWallOverride>)ExtApp.thisApp.SelIntAutoDimWallOverride.Opts)
                    {
                        bool flag = true;
                        // The removed option itself is skipped, so it is never picked as the
                        // default.
                        if ((object)intAutoDimWallOverride == (object)selOpt)
                            continue;
                        foreach (ViewModel viewModel in intAutoDimWallOverride.Views)
                        {
                            // GetValueOrDefault counts a null IsChecked as false, so a view in
                            // that state does not disqualify the override.
                            if (viewModel.IsChecked.GetValueOrDefault())
                            {
                                flag = false;
                                break;
                            }
                        }
                        if (flag)
                        {
                            autoOptBase = intAutoDimWallOverride;
                            break;
                        }
                    }
                    // When a default exists, the removed override's walls are appended after the
                    // walls it already holds.
                    if ((object)autoOptBase != null)
                    {
                        foreach (Element element in selOpt.Elems)
                            autoOptBase.Elems.Add(element);
                    }
                    else
                    {
                        // No qualifying override exists, so a new one is built from the removed
                        // override's Elem. It gets its own copied collection of walls rather than
                        // sharing the old one.
                        autoOptBase = new IntAutoDimWallOverride(selOpt.Elem);
                        autoOptBase.Elems = new ObservableCollection<Element>((IEnumerable<Element>)selOpt.Elems.ToList<Element>());
                        ExtApp.thisApp.SelIntAutoDimWallOverride.Opts.Add(autoOptBase);
                    }
                    // SelOpt moves to the receiving override before the old one is removed from
                    // Opts, so it never refers to a removed entry.
                    ExtApp.thisApp.SelIntAutoDimWallOverride.SelOpt = autoOptBase;
                    ExtApp.thisApp.SelIntAutoDimWallOverride.Opts.Remove(selOpt);
                    List<ElementId> elementIds = new List<ElementId>();
                    foreach (Element element in autoOptBase.Elems)
                    {
                        // Walls that are no longer valid objects are filtered out, so only live
                        // Ids are passed to SetElementIds.
                        if (element.IsValidObject)
                            elementIds.Add(element.Id);
                    }
                    uidoc.Selection.SetElementIds(elementIds);
                    // The label refresh runs inside the same group, so undoing reverts both the
                    // entity deletion and the new labels together.
                    this.RefreshLabels(doc, autoOptBase);
                    transactionGroup.Assimilate();
                }
            }
            else if (this.request == SelIntAutoDimWallOverrideRequest.ShowEditDialog)
            {
                IntAutoDimWallOverride selOpt = ExtApp.thisApp.SelIntAutoDimWallOverride.SelOpt;
                // When this returns, WaitingForRevit is cleared and the panel is closed.
                ExtApp.thisApp.ShowEditIntAutoDimWallOverrideDialog(app, selOpt);
                ExtApp.thisApp.SelIntAutoDimWallOverride.WaitingForRevit = false;
                ExtApp.thisApp.SelIntAutoDimWallOverride.Close();
            }
        }
        catch (Exception ex)
        {
            // Also catches an OverflowException thrown by RefreshSelection's checked sum; any
            // transaction or group that was left unfinished has already been disposed by its using
            // block.
            Logger.LogCritical(string.Format("Error in {0}.{1}", nameof(SelIntAutoDimWallOverrideHandler), nameof(Execute)), ex);
        }
        // Runs after both success and failure so the panel is not stuck waiting; the null check
        // protects against a missing panel reference.
        if (ExtApp.thisApp.SelIntAutoDimWallOverride != null)
            ExtApp.thisApp.SelIntAutoDimWallOverride.WaitingForRevit = false;
    }

    /// <summary>
    /// Needs no other transaction open, since it starts its own. It removes every
    /// "IntAutoDimWallOverrideLabel" label in the active view and then adds labels for the single
    /// override passed in.
    /// </summary>
    private void RefreshLabels(Document doc, IntAutoDimWallOverride SelOpt)
    {
        Logger.LogDebug(string.Format("{0}.{1}", nameof(SelIntAutoDimWallOverrideHandler), nameof(RefreshLabels)));
        List<IntAutoDimWallOverride> optList = new List<IntAutoDimWallOverride>();
        optList.Add(SelOpt);
        using (Transaction transaction = new Transaction(doc, "Refresh Option Labels"))
        {
            transaction.Start();
            OptionLabelTools.DeleteOptionLabels(doc, "IntAutoDimWallOverrideLabel", doc.ActiveView, null);
            OptionLabelTools.AddIntAutoDimWallOverrideLabels(doc, optList);
            transaction.Commit();
        }
    }

    /// <summary>
    /// Closes the panel and returns false when pruning leaves no override. Otherwise it ensures
    /// SelOpt has walls, makes them Revit's selection and returns true.
    /// </summary>
    private bool RefreshSelection(UIDocument uidoc)
    {
        Logger.LogDebug(string.Format("{0}.{1}", nameof(SelIntAutoDimWallOverrideHandler), nameof(RefreshSelection)));
        SelIntAutoDimWallOverride autoDimWallOverride = ExtApp.thisApp.SelIntAutoDimWallOverride;
        ObservableCollection<IntAutoDimWallOverride> opts = autoDimWallOverride.Opts;
        IntAutoDimWallOverride selOpt = autoDimWallOverride.SelOpt;
        List<ObjectOptBase> objectOptBaseList1 = new List<ObjectOptBase>();
        foreach (ObjectOptBase elementOpter in (Collection<IntAutoDimWallOverride>)opts)
        {
            // Walls that are invalid or have no Location are gathered first and removed
            // afterwards, because removing items from Elems during its own enumeration would
            // throw.
            List<Element> elementList = new List<Element>();
            foreach (Element elem in elementOpter.Elems)
            {
                if (!elem.IsValidObject || elem.Location == null)
                    elementList.Add(elem);
            }
            foreach (Element element in elementList)
                elementOpter.Elems.Remove(element);
            if (elementOpter.Elems.Count < 1)
                objectOptBaseList1.Add(elementOpter);
        }
        // Empty overrides are removed only after the loop over Opts finishes, for the same reason.
        foreach (ObjectOptBase objectOptBase in objectOptBaseList1)
            opts.Remove((IntAutoDimWallOverride)objectOptBase);
        if (opts.Count > 0)
        {
            int num = 0;
            foreach (ObjectOptBase objectOptBase in (Collection<IntAutoDimWallOverride>)opts)
                num = checked(num + objectOptBase.Elems.Count);
            autoDimWallOverride.SelElemCount = num;
        }
        else
        {
            autoDimWallOverride.Close();
            return false;
        }
        // An empty SelOpt was just dropped from Opts, so opts[0], which is guaranteed to exist
        // here, becomes the selection.
        if (selOpt.Elems.Count < 1)
        {
            selOpt = opts[0];
            autoDimWallOverride.SelOpt = selOpt;
        }
        List<ElementId> elementIds = new List<ElementId>();
        foreach (Element element in selOpt.Elems)
            elementIds.Add(element.Id);
        // Overwrites the user's Revit selection with the override's walls, then refreshes the
        // active view so the change is visible.
        uidoc.Selection.SetElementIds(elementIds);
        uidoc.RefreshActiveView();
        return true;
    }

    public string GetName()
    {
        return null;
    }
}
