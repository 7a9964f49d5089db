/*
 * Handles, as Revit's external event, the three requests raised by the selection view model for
 * exterior opening auto-dimension groups: resync after a selection change, remove a group, or open
 * its edit dialog. Execute reads the public request field and the view model at
 * ExtApp.thisApp.SelExtOpeningAutoDim, whose Opts list and SelOpt group it reads and rewrites.
 * RefreshSelection prunes dead elements and empty groups and sets the Revit selection, and
 * RefreshLabels then redraws one group's labels. Model changes sit in a TransactionGroup that is
 * assimilated into one undo step.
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
public class SelExtOpeningAutoDimHandler : IExternalEventHandler
{
    /// <summary>
    /// Execute branches on this field. Any other value only logs and then clears WaitingForRevit in
    /// the finally block.
    /// </summary>
    public SelExtOpeningAutoDimRequest request = new();

    /// <summary>
    /// Schema fetched once in the constructor. RemoveOpt deletes its entities from the removed
    /// group's elements.
    /// </summary>
    SchemaDto schem;

    public SelExtOpeningAutoDimHandler()
    {
        schem = SchemaProvider.ExtOpeningAutoDimSchema();
    }

    public void Execute(UIApplication app)
    {
        Logger.LogInfo($"{nameof(SelExtOpeningAutoDimHandler)}.{request.ToString()}");

        UIDocument uidoc = app.ActiveUIDocument;
        Document doc = uidoc.Document;
        try
        {
            if (request == SelExtOpeningAutoDimRequest.SelChanged)
            {
                using (TransactionGroup tg = new TransactionGroup(doc, "Select Exterior Opening Auto Dim"))
                {
                    tg.Start();
                    // The labels use the view model's SelOpt as it stands after RefreshSelection,
                    // because that call may replace it with Opts[0].
                    // Labels are redrawn only if some group still has elements. Otherwise
                    // RefreshSelection has already closed the view model.
                    if (RefreshSelection(uidoc)) RefreshLabels(doc, ExtApp.thisApp.SelExtOpeningAutoDim.SelOpt);

                    tg.Assimilate();
                }
            }
            else if (request == SelExtOpeningAutoDimRequest.RemoveOpt)
            {
                // Captured before SelOpt is reassigned below, so every later step refers to the
                // group being removed.
                ExtOpeningAutoDim GroupOpt = ExtApp.thisApp.SelExtOpeningAutoDim.SelOpt;

                using (TransactionGroup tg = new TransactionGroup(doc, "Remove Exterior Opening Auto Dim"))
                {
                    tg.Start();
                    using (Transaction tx = new Transaction(uidoc.Document, "Remove Exterior Opening Auto Dim"))
                    {
                        tx.Start();
                        foreach (var elem in GroupOpt.Elems)
                        {
                            var daoElem = ElementDaoFactory.Create(elem);
                            // Only elements that carry a valid entity of this schema have it
                            // deleted.
                            if (daoElem.GetEntity(schem).IsValid())
                            {
                                daoElem.DeleteEntity(schem);
                            }
                        }

                        tx.Commit();
                    }

                    // Locate or Create Holding Pattern Option belong to Document
                    var TmpOpts = ExtApp.thisApp.SelExtOpeningAutoDim.Opts;
                    // The holding group is the first group, other than the one being removed, whose
                    // first condition has no ViewId. A group with no conditions is never picked.
                    List<ExtOpeningAutoDim> ListTmpOpt = TmpOpts.Where(TmpOpt => TmpOpt != GroupOpt && TmpOpt.Conditions.Count > 0 && TmpOpt.Conditions[0].ViewId == null).ToList();
                    ExtOpeningAutoDim TmpOption;
                    if (ListTmpOpt.Count > 0)
                    {
                        TmpOption = ListTmpOpt[0];
                        foreach (var elem in GroupOpt.Elems)
                        {
                            TmpOption.Elems.Add(elem);
                        }
                    }
                    else
                    {
                        // No holding group exists, so a new one is built from the removed group's
                        // Elem and a copy of its elements, then appended to Opts.
                        TmpOption = new();
                        TmpOption.Elem = GroupOpt.Elem;
                        TmpOption.Elems = new ObservableCollection<Element>(GroupOpt.Elems.ToList());
                        ExtApp.thisApp.SelExtOpeningAutoDim.Opts.Add(TmpOption);
                    }

                    // Remove the Option
                    ExtApp.thisApp.SelExtOpeningAutoDim.SelOpt = TmpOption;
                    // SelOpt already points at the holding group, so the view model never refers
                    // to a group missing from Opts.
                    ExtApp.thisApp.SelExtOpeningAutoDim.Opts.Remove(GroupOpt);

                    List<ElementId> TmpElemIds = new List<ElementId>();
                    // Elements deleted from the model remain in Elems but fail IsValidObject, so
                    // they stay out of the selection.
                    foreach (Element tmp in TmpOption.Elems) { if (tmp.IsValidObject) TmpElemIds.Add(tmp.Id); }

                    uidoc.Selection.SetElementIds(TmpElemIds);
                    RefreshLabels(doc, TmpOption);

                    tg.Assimilate();
                }
            }
            else if (request == SelExtOpeningAutoDimRequest.ShowEditDialog)
            {
                ExtOpeningAutoDim SelOpt = ExtApp.thisApp.SelExtOpeningAutoDim.SelOpt;
                ExtApp.thisApp.ShowEditExtOpeningAutoDimDialog(app, SelOpt);

                ExtApp.thisApp.SelExtOpeningAutoDim.WaitingForRevit = false;
                ExtApp.thisApp.SelExtOpeningAutoDim.Close();
            }
        }
        catch (Exception ex)
        {
            // Exceptions inside the try are logged, not rethrown, so Revit gets none of them. An
            // open TransactionGroup is disposed by its using block without being assimilated.
            Logger.LogCritical($"Error in {nameof(SelExtOpeningAutoDimHandler)}.Execute", ex);
        }
        finally
        {
            // The null check covers a view model that no longer exists.
            if (ExtApp.thisApp.SelExtOpeningAutoDim != null) ExtApp.thisApp.SelExtOpeningAutoDim.WaitingForRevit = false;
        }

    }

    /// <summary>
    /// Deletes the active view's labels of the ExtOpeningAutoDimLabel kind, then adds labels for
    /// the given group only, passed as a one-item list. Its transaction sits inside the caller's
    /// TransactionGroup.
    /// </summary>
    void RefreshLabels(Document doc, ExtOpeningAutoDim SelOpt)
    {
        Logger.LogDebug($"{nameof(SelExtOpeningAutoDimHandler)}.{nameof(RefreshLabels)}");

        List<ExtOpeningAutoDim?> Opts = new List<ExtOpeningAutoDim?>();
        Opts.Add(SelOpt);

        using (Transaction tx = new Transaction(doc, "Refresh Option Labels"))
        {
            tx.Start();
            OptionLabelTools.DeleteOptionLabels(doc, nameof(ExtOpeningAutoDimLabel), doc.ActiveView);
            OptionLabelTools.AddExtOpeningAutoDimLabels(doc, Opts);
            tx.Commit();
        }
    }

    /// <summary>
    /// Brings the view model in line with the model. It drops elements that are no longer valid or
    /// have no Location, drops groups left empty, updates SelElemCount and selects SelOpt's
    /// elements in Revit. It returns false, after closing the view model, when no group remains.
    /// </summary>
    bool RefreshSelection(UIDocument uidoc)
    {
        Logger.LogDebug($"{nameof(SelExtOpeningAutoDimHandler)}.{nameof(RefreshSelection)}");

        var VM = ExtApp.thisApp.SelExtOpeningAutoDim;
        var Opts = VM.Opts;
        // Captured before pruning. If this group is emptied and removed from Opts, its Elems count
        // is 0 and the check below replaces it.
        var SelOpt = VM.SelOpt;

        List<ObjectOptBase> rem = new List<ObjectOptBase>();
        foreach (var tmp in Opts)
        {
            // Elements are gathered first and removed afterwards, because removing from Elems
            // while enumerating it throws.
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

        // Removed after the loop for the same reason. rem is typed by the base class, hence the
        // cast.
        foreach (var tmp in rem)
        {
            Opts.Remove((ExtOpeningAutoDim)tmp);
        }

        if (Opts.Count > 0)
        {
            // Counts all groups, not just SelOpt: groups of 3 and 2 elements give SelElemCount 5.
            int num = 0;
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
