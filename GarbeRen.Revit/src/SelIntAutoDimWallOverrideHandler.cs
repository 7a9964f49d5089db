/*
 * Handles, as Revit's external event, the three requests raised by the selection view model for
 * interior auto-dimension wall override groups: resync after a selection change, remove a group,
 * or open its edit dialog. Execute reads the public request field and the view model at
 * ExtApp.thisApp.SelIntAutoDimWallOverride, rewriting its Opts list and SelOpt group.
 * RefreshSelection prunes dead elements and empty groups and updates the Revit selection before
 * RefreshLabels redraws the chosen group's labels. Each model-changing branch runs inside a
 * TransactionGroup assimilated into one undo step.
 */
using System.Collections.ObjectModel;
using System.IO;
using System.Linq;
using Autodesk.Revit.DB;
using Autodesk.Revit.DB.Analysis;
using Autodesk.Revit.DB.Structure;
using Autodesk.Revit.UI;
using GarbeRen.DataIsolation.DTOs;
using GarbeRen.DataIsolation.Interfaces;
using GarbeRen.Revit.Models;
using GarbeRen.Revit.Views;
using Room = GarbeRen.Revit.Models.Room;
using Level = Autodesk.Revit.DB.Level;
using LocationCurves = GarbeRen.Revit.Models.LocationCurves;
using GarbeRen.Common;
using static GarbeRen.Revit.Helpers.LibraryTools;

namespace GarbeRen.Revit;

/// <summary>
/// This RevitIdlingEvent starts to run after the current Revit function is complete.  It cannot be exited early and is irreversible
/// </summary>       
public class SelIntAutoDimWallOverrideHandler : IExternalEventHandler
{
    /// <summary>
    /// Selects the branch Execute runs. A value matching none of the three requests only logs and
    /// resets WaitingForRevit.
    /// </summary>
    public SelIntAutoDimWallOverrideRequest request = new();

    /// <summary>
    /// Schema of the per-instance override data. It is loaded once in the constructor and used by
    /// RemoveOpt to strip entities.
    /// </summary>
    SchemaDto schem;

    public SelIntAutoDimWallOverrideHandler()
    {
        schem = SchemaProvider.IntAutoDimWallInstanceOverridesSchema();
    }

    public void Execute(UIApplication app)
    {
        Logger.LogInfo($"{nameof(SelIntAutoDimWallOverrideHandler)}.{request.ToString()}");

        UIDocument uidoc = app.ActiveUIDocument;
        Document doc = uidoc.Document;
        try
        {
            if (request == SelIntAutoDimWallOverrideRequest.SelChanged)
            {
                using (TransactionGroup tg = new TransactionGroup(doc, "Select Interior Auto Dimension Wall Override"))
                {
                    tg.Start();
                    // The labels use the view model's SelOpt as it stands after RefreshSelection,
                    // because that call may replace it with Opts[0].
                    // Labels are redrawn only if some group still has elements. Otherwise
                    // RefreshSelection has already closed the view model.
                    if (RefreshSelection(uidoc)) RefreshLabels(doc, ExtApp.thisApp.SelIntAutoDimWallOverride.SelOpt);

                    tg.Assimilate();
                }
            }
            else if (request == SelIntAutoDimWallOverrideRequest.RemoveOpt)
            {
                // Held in a local because SelOpt is replaced with the holding group before this
                // group is removed from Opts.
                IntAutoDimWallOverride GroupOpt = ExtApp.thisApp.SelIntAutoDimWallOverride.SelOpt;
                using (TransactionGroup tg = new TransactionGroup(doc, "Remove Interior Auto Dimension Wall Override"))
                {
                    tg.Start();
                    using (Transaction tx = new Transaction(uidoc.Document, "Remove Interior Auto Dimension Wall Override"))
                    {
                        tx.Start();
                        foreach (var elem in GroupOpt.Elems)
                        {
                            var daoElem = ElementDaoFactory.Create(elem);
                            if (daoElem.GetEntity(schem).IsValid())
                            {
                                daoElem.DeleteEntity(schem);
                            }
                        }

                        tx.Commit();
                    }

                    // Locate or Create Holding Pattern Option belong to Document
                    var TmpOpts = ExtApp.thisApp.SelIntAutoDimWallOverride.Opts;
                    // Stays null when every group other than GroupOpt has at least one checked
                    // view.
                    IntAutoDimWallOverride? TmpOption = null;
                    // The holding group is the first group, other than the one being removed, with
                    // no checked view. A group with an empty Views list also qualifies.
                    foreach (var TmpOpt in TmpOpts)
                    {
                        bool Found = true;
                        foreach (ViewModel view in TmpOpt.Views)
                        {
                            // Only an IsChecked equal to true disqualifies the group. One such
                            // view is enough, so the scan stops.
                            if (view.IsChecked == true)
                            {
                                Found = false;
                                break;
                            }
                        }
                        // GroupOpt is skipped even when it has no checked view, since it is about
                        // to be removed.
                        if (Found && TmpOpt != GroupOpt)
                        {
                            TmpOption = TmpOpt;
                            break;
                        }
                    }
                    
                    if (TmpOption != null)
                    {
                        foreach (var elem in GroupOpt.Elems)
                        {
                            TmpOption.Elems.Add(elem);
                        }
                    }
                    else
                    {
                        // No holding group was found, so a new one is constructed from the removed
                        // group's Elem, given a copy of its elements and appended to Opts.
                        TmpOption = new(GroupOpt.Elem);
                        TmpOption.Elems = new ObservableCollection<Element>(GroupOpt.Elems.ToList());
                        ExtApp.thisApp.SelIntAutoDimWallOverride.Opts.Add(TmpOption);
                    }

                    // Remove the Option
                    ExtApp.thisApp.SelIntAutoDimWallOverride.SelOpt = TmpOption;
                    // SelOpt was moved to the holding group first, so the view model never points
                    // at a group no longer in Opts.
                    ExtApp.thisApp.SelIntAutoDimWallOverride.Opts.Remove(GroupOpt);

                    List<ElementId> TmpElemIds = new List<ElementId>();
                    // Deleted elements linger in Elems but fail IsValidObject, so only live ones
                    // go into the Revit selection.
                    foreach (Element tmp in TmpOption.Elems) { if (tmp.IsValidObject) TmpElemIds.Add(tmp.Id); }

                    uidoc.Selection.SetElementIds(TmpElemIds);
                    RefreshLabels(doc, TmpOption);

                    tg.Assimilate();
                }
            }
            else if (request == SelIntAutoDimWallOverrideRequest.ShowEditDialog)
            {
                IntAutoDimWallOverride SelOpt = ExtApp.thisApp.SelIntAutoDimWallOverride.SelOpt;
                // WaitingForRevit is cleared and the view model closed after the dialog call
                // returns.
                ExtApp.thisApp.ShowEditIntAutoDimWallOverrideDialog(app, SelOpt);

                ExtApp.thisApp.SelIntAutoDimWallOverride.WaitingForRevit = false;
                ExtApp.thisApp.SelIntAutoDimWallOverride.Close();
            }
        }
        catch (Exception ex)
        {
            // Exceptions inside the try are logged and not rethrown, so none reaches Revit. A
            // started TransactionGroup is disposed by its using block unassimilated.
            Logger.LogCritical($"Error in {nameof(SelIntAutoDimWallOverrideHandler)}.Execute", ex);
        }
        finally
        {
            if (ExtApp.thisApp.SelIntAutoDimWallOverride != null) ExtApp.thisApp.SelIntAutoDimWallOverride.WaitingForRevit = false;
        }

    }

    /// <summary>
    /// Removes the active view's labels of the IntAutoDimWallOverrideLabel kind and adds labels for
    /// SelOpt alone, passed as a one-item list. Its transaction joins the caller's
    /// TransactionGroup.
    /// </summary>
    void RefreshLabels(Document doc, IntAutoDimWallOverride SelOpt)
    {
        Logger.LogDebug($"{nameof(SelIntAutoDimWallOverrideHandler)}.{nameof(RefreshLabels)}");

        List<IntAutoDimWallOverride?> Opts = new List<IntAutoDimWallOverride?>();
        Opts.Add(SelOpt);

        using (Transaction tx = new Transaction(doc, "Refresh Option Labels"))
        {
            tx.Start();
            OptionLabelTools.DeleteOptionLabels(doc, nameof(IntAutoDimWallOverrideLabel), doc.ActiveView);
            OptionLabelTools.AddIntAutoDimWallOverrideLabels(doc, Opts);
            tx.Commit();
        }
    }

    /// <summary>
    /// Resyncs the view model with the model. It strips elements that are invalid or lack a
    /// Location, removes groups that end up empty, totals SelElemCount and selects SelOpt's
    /// elements in Revit. It closes the view model and returns false when no group is left.
    /// </summary>
    bool RefreshSelection(UIDocument uidoc)
    {
        Logger.LogDebug($"{nameof(SelIntAutoDimWallOverrideHandler)}.{nameof(RefreshSelection)}");

        var VM = ExtApp.thisApp.SelIntAutoDimWallOverride;
        var Opts = VM.Opts;
        // Read before pruning. If this group empties and leaves Opts, its zero count below
        // triggers the fallback to Opts[0].
        var SelOpt = VM.SelOpt;

        List<ObjectOptBase> rem = new List<ObjectOptBase>();
        foreach (var tmp in Opts)
        {
            // Collected first, then removed, since changing Elems during its own enumeration
            // throws.
            List<Element> lst = new List<Element>();
            foreach (var elem in tmp.Elems)
            {
                if (!elem.IsValidObject || elem.Location == null)
                {
                    lst.Add(elem);
                }
            }
            foreach (var elem in lst)
            {
                tmp.Elems.Remove(elem);
            }
            if (tmp.Elems.Count < 1)
            {
                rem.Add(tmp);
            }
        }

        // Removed after the loop for the same reason. The cast undoes rem's base type.
        foreach (var tmp in rem)
        {
            Opts.Remove((IntAutoDimWallOverride)tmp);
        }

        if (Opts.Count > 0)
        {
            int num = 0;
            // Sums every group's count: groups holding 4 and 1 elements give SelElemCount 5.
            foreach (var ctrl in Opts)
            {
                num += ctrl.Elems.Count;
            }
            VM.SelElemCount = num;
        }
        else
        {
            VM.Close();
            return false;
        }

        if (SelOpt.Elems.Count < 1)
        {
            SelOpt = Opts[0];
            VM.SelOpt = SelOpt;
        }

        List<ElementId> TmpList = new List<ElementId>();
        foreach (var elem in SelOpt.Elems)
        {
            TmpList.Add(elem.Id);
        }
        uidoc.Selection.SetElementIds(TmpList);
        uidoc.RefreshActiveView();
        return true;
    }

    public string GetName()
    {
        return null;
    }
}
