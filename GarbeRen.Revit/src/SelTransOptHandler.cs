using System.Runtime.CompilerServices;

namespace GarbeRen.Revit;

/// <summary>
/// Runs the request from the options window inside Revit's API context. Set request before raising
/// the event.
/// </summary>
public class SelTransOptHandler : IExternalEventHandler {
    public SelTransOptRequest request;
    private SchemaDto schem = SchemaProvider.TransformOptionSchema();

    public void Execute(UIApplication app) {
        Logger.LogInfo($"{nameof(SelTransOptHandler)}.{request.ToString()}", null);
        var uidoc = app.ActiveUIDocument;
        var doc = uidoc.Document;
        try {
            switch (request) {
                case SelTransOptRequest.SelChanged: {
                        // Assimilate merges the inner transactions into a single undo entry.
                        using var tg = new TransactionGroup(doc, "Select Transform Option");
                        tg.Start();
                        // A false result means every option was empty and the window was closed,
                        // so there is nothing to label.
                        if (RefreshSelection(uidoc)) this.RefreshLabels(doc, ExtApp.thisApp.SelTransformOpt.SelOpt);

                        tg.Assimilate();
                        break;
                    }
                case SelTransOptRequest.RemoveOpt: {
                        TransformOpt selOpt = ExtApp.thisApp.SelTransformOpt.SelOpt;
                        using (var tg = new TransactionGroup(doc, "Remove Transform Option")) {
                            tg.Start();
                            using (var trans = new Transaction(uidoc.Document, "Remove Transform Option")) {
                                trans.Start();
                                //remove schema from element(s)
                                foreach (Element elem in selOpt.Elems) {
                                    var dao = ElementDaoFactory.Create(elem);
                                    // Elements that carry no entity of this schema are skipped.
                                    if (dao.GetEntity(schem).IsValid()) dao.DeleteEntity(schem);
                                }

                                trans.Commit();
                            }

                            // does another option with an empty ElemFilter exist?
                            List<TransformOpt> lstNullFilter = ExtApp.thisApp.SelTransformOpt.Opts
                                .Where(TmpOpt => TmpOpt != selOpt && TmpOpt.Conditions.Count > 0 && String.IsNullOrEmpty(TmpOpt.Conditions[0].Rule))
                                .ToList();
                            // The match is the first option, other than the one being removed,
                            // whose first condition has an empty rule. Options without conditions never qualify.
                            TransformOpt TmpOpt;
                            if (lstNullFilter.Count > 0) {
                                TmpOpt = lstNullFilter[0];
                                foreach (Element elem in selOpt.Elems) TmpOpt.Elems.Add(elem);
                            }
                            else {
                                // create a new option
                                TmpOpt = new TransformOpt(doc);
                                TmpOpt.Elem = selOpt.Elem;
                                // A new collection is made so the new option does not share its
                                // element list with the option being removed.
                                TmpOpt.Elems = new ObservableCollection<Element>(selOpt.Elems.ToList());
                                ExtApp.thisApp.SelTransformOpt.Opts.Add(TmpOpt);
                            }

                            // The selection moves to the target before the old option leaves Opts.
                            ExtApp.thisApp.SelTransformOpt.SelOpt = TmpOpt;
                            ExtApp.thisApp.SelTransformOpt.Opts.Remove(selOpt);

                            //select the elements of the new option
                            var ids = new List<ElementId>();
                            // Deleted elements are left out of the new selection.
                            foreach (Element ae in TmpOpt.Elems)
                                if (ae.IsValidObject)
                                    ids.Add(ae.Id);
                            uidoc.Selection.SetElementIds(ids);

                            this.RefreshLabels(doc, TmpOpt);
                            tg.Assimilate();
                        }

                        break;
                    }
                case SelTransOptRequest.ShowEditDialog: {
                        TransformOpt selOpt = ExtApp.thisApp.SelTransformOpt.SelOpt;
                        ExtApp.thisApp.ShowEditTransOptDialog(app, selOpt);

                        ExtApp.thisApp.SelTransformOpt.WaitingForRevit = false;
                        ExtApp.thisApp.SelTransformOpt.Close();
                        break;
                    }
            }
        }
        catch (Exception ex) {
            Logger.LogCritical($"Error in {nameof(SelTransOptHandler)}.Execute", ex);
        }

        // Runs on every path, including after a caught exception, so the window stops waiting for
        // Revit. SelTransformOpt may already be null here.
        if (ExtApp.thisApp.SelTransformOpt != null) ExtApp.thisApp.SelTransformOpt.WaitingForRevit = false;
    }

    private void RefreshLabels(Document doc, TransformOpt SelOpt) {
        Logger.LogDebug($"{nameof(SelTransOptHandler)}.{"RefreshLabels"}");

        // create a list holding SelOpt
        var tmpColl = new List<TransformOpt>();
        tmpColl.Add(SelOpt);
        using var trans = new Transaction(doc, "Refresh Option Labels");
        trans.Start();
        // This clears every "TransformOptionLabel" in the active view and then labels only the
        // given option, so just one option is ever labelled.
        OptionLabelTools.DeleteOptionLabels(doc, "TransformOptionLabel", doc.ActiveView);
        OptionLabelTools.AddTransformOptionLabels(doc, tmpColl);
        trans.Commit();
    }

    // Valid elements are no longer in the document if returns False
    private bool RefreshSelection(UIDocument uidoc) {
        Logger.LogDebug($"{nameof(SelTransOptHandler)}.{"RefreshSelection"}");
        var sto = ExtApp.thisApp.SelTransformOpt;

        ObservableCollection<TransformOpt> Opts = sto.Opts;
        TransformOpt SelOpt = sto.SelOpt;

        // -----ERROR-CHECK TO FIND NULL ELEMENTS-----
        List<ObjectOptBase> OptsToRemove = new List<ObjectOptBase>();

        foreach (TransformOpt opt in Opts) {
            var ElemsToRemove = new List<Element>();
            // find null elements
            foreach (Element elem in opt.Elems) {
                // Deleted elements and elements without a Location are dropped. They are collected
                // first and removed afterwards because the collection cannot change while it is
                // being enumerated.
                if (!elem.IsValidObject || elem.Location == null) ElemsToRemove.Add(elem);
            }

            // clean up null elements
            foreach (Element elem in ElemsToRemove) opt.Elems.Remove(elem);
            // if empty, add option to removal list
            if (opt.Elems.Count < 1) OptsToRemove.Add(opt);
        }

        // remove all empty options from the collection
        foreach (TransformOpt opt in OptsToRemove) Opts.Remove(opt);

        // ----- CLOSE THE COLLECTION IF ALL ARE EMPTY -----
        if (Opts.Count > 0) {
            int count = 0;
            foreach (TransformOpt opt in Opts) {
                // add the number of elements in each option together
                count += opt.Elems.Count;
            }

            // The count is summed across all options, e.g. options with 3 and 2 elements give 5.
            sto.SelElemCount = count;
            // refresh the title bar with the number of selected elements
        }
        else {
            // close the collection
            sto.Close();
            return false;
        }

        // set SelOpt to the first in the collection of no original value is selected
        if (SelOpt.Elems.Count < 1) {
            // The selected option was emptied and removed, so the first remaining one is used.
            // Opts holds at least one here.
            SelOpt = Opts[0];
            sto.SelOpt = SelOpt;
        }

        var ids = new List<ElementId>();
        foreach (Element elem in SelOpt.Elems) ids.Add(elem.Id);
        uidoc.Selection.SetElementIds(ids);
        uidoc.RefreshActiveView();

        return true;
    }

    public string GetName() {
        return null;
    }
}
