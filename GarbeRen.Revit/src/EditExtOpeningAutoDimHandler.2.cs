/*
 * Runs the exterior opening auto-dimension editor's requests inside Revit's API context. Execute
 * reads the request field and dispatches to saving, label refresh, closing, or picking another
 * door or window. SaveOption wraps the save and a label refresh in one transaction group, and
 * RefreshLabels redraws labels in its own transaction. State is shared through the form at
 * ExtApp.thisApp.EditExtOpeningAutoDim, whose EditOpt is the working copy and OriginalOpt a
 * separately read copy of the saved option.
 */
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;
using Autodesk.Revit.UI.Selection;
using GarbeRen.Revit.Views;
using Microsoft.VisualBasic.CompilerServices;
using System;
using System.Collections.Generic;
using System.Windows;
using System.Xml.Linq;

namespace GarbeRen.Revit;

public class EditExtOpeningAutoDimHandler : IExternalEventHandler
{

    /// <summary>
    /// Set before the external event is raised; Execute reads it to choose the action.
    /// </summary>
    public EditExtOpeningAutoDimRequest request;

    public GarbeRen.Revit.Models.ExtOpeningAutoDimCond cond = default;

    public EditExtOpeningAutoDimHandler()
    {
        // DO NOT do anything Revit-related in this method
    }

    public void Execute(UIApplication app)
    {
        Logger.LogInfo($"{nameof(EditExtOpeningAutoDimHandler)}.{request.ToString()}");
        var uidoc = app.ActiveUIDocument;
        var doc = uidoc.Document;
        try
        {
            if (request == EditExtOpeningAutoDimRequest.RefreshLabels)
            {
                var EditOpt = ExtApp.thisApp.EditExtOpeningAutoDim.EditOpt;
                RefreshLabels(doc, EditOpt);
            }
            else if (request == EditExtOpeningAutoDimRequest.Save)
                SaveOption(uidoc);
            else if (request == EditExtOpeningAutoDimRequest.Close)
            {
                ExtApp.thisApp.EditExtOpeningAutoDim.WaitingForRevit = false;
                ExtApp.thisApp.EditExtOpeningAutoDim.Close();
            }
            else if (request == EditExtOpeningAutoDimRequest.SaveAndClose)
            {
                // If the save throws, Close is skipped and the outer catch logs the error, so the
                // form stays open.
                SaveOption(uidoc);
                ExtApp.thisApp.EditExtOpeningAutoDim.WaitingForRevit = false;
                ExtApp.thisApp.EditExtOpeningAutoDim.Close();
            }
            else if (request == EditExtOpeningAutoDimRequest.PickAnotherExtOpeningAutoDimOpt)
            {
                var X = ExtApp.thisApp.EditExtOpeningAutoDim;
                // The handler and external event are stored on the option object, so they are
                // captured before EditOpt is replaced by a freshly read option and reattached at
                // the end.
                var _Handler = X.EditOpt.m_Handler;
                var _ExEvent = X.EditOpt.m_ExEvent;

                var OKtoPick = true;
                // A valid option with unsaved edits offers a save, and No drops the edits. An
                // invalid one only offers to discard them, and No there keeps the edits and skips
                // the pick.
                if (X.IsDirty)
                {
                    if (X.IsValid)
                    {
                        var result = MessageBox.Show("Save changes to Exterior Auto Dimension Option?", "Save?", MessageBoxButton.YesNo, MessageBoxImage.Question);
                        if (result == MessageBoxResult.Yes)
                            SaveOption(uidoc);
                    }
                    else
                    {
                        var result = MessageBox.Show("Discard changes to Exterior Auto Dimension Option?", "Discard?", MessageBoxButton.YesNo, MessageBoxImage.Question);
                        if (result == MessageBoxResult.No)
                            OKtoPick = false;
                    }
                }

                if (OKtoPick)
                {
                    // The form is hidden so the user can pick in the model view, and it is shown
                    // again whether or not the pick succeeds.
                    X.Visibility = Visibility.Collapsed;
                    try
                    {
                        ISelectionFilter selFilter = new SelDoorWindowFilter();
                        var msg = "Select Object to Add/Edit Exterior Auto Dimension Option";
                        // Only elements accepted by SelDoorWindowFilter can be picked. Cancelling
                        // throws, and the inner catch logs this as a warning with EditOpt
                        // unchanged.
                        var Ref = uidoc.Selection.PickObject(ObjectType.Element, selFilter, msg);
                        var elem = doc.GetElement(Ref);
                        var Ids = new List<ElementId>();
                        Ids.Add(elem.Id);
                        uidoc.Selection.SetElementIds(Ids);
                        uidoc.RefreshActiveView();

                        // OriginalOpt is built by a second, separate call in the same way, so the
                        // working and original copies are distinct objects.
                        X.EditOpt = AutoDimTools.GetExtOpeningAutoDim(doc, elem);
                        X.EditOpt.Elems.Add(elem);
                        X.EditOpt.PrepareForEdit(doc);

                        X.OriginalOpt = AutoDimTools.GetExtOpeningAutoDim(doc, X.EditOpt.Elem);
                        X.OriginalOpt.Elems.Add(elem);
                        X.OriginalOpt.PrepareForEdit(doc);

                        X.SelElemCount = X.EditOpt.Elems.Count;
                        X.SelCond = X.EditOpt.Conditions[0];

                        X.EditOpt.m_Handler = _Handler;
                        X.EditOpt.m_ExEvent = _ExEvent;
                    }
                    catch (Exception ex)
                    {
                        ProjectData.SetProjectError(ex);
                        var e = ex;
                        Logger.LogWarning(e);
                        ProjectData.ClearProjectError();
                    }
                    X.Visibility = Visibility.Visible;
                    // Labels are redrawn for whatever EditOpt now holds: the new option after a
                    // pick, or the previous one after a cancel.
                    RefreshLabels(doc, X.EditOpt);
                }
            }
        }
        catch (Exception ex)
        {
            ProjectData.SetProjectError(ex);
            var e = ex;
            Logger.LogCritical($"Error in {nameof(EditExtOpeningAutoDimHandler)}.Execute", e);
            ProjectData.ClearProjectError();
        }

        // This runs after success and after a caught failure, so an error still clears the form's
        // waiting state.
        if (ExtApp.thisApp.EditExtOpeningAutoDim is not null)
            ExtApp.thisApp.EditExtOpeningAutoDim.WaitingForRevit = false;
    }

    /// <summary>
    /// Assimilate merges the inner transactions into a single undo step. If anything throws first,
    /// disposing the started group rolls them back.
    /// </summary>
    private void SaveOption(UIDocument uidoc)
    {
        Logger.LogDebug($"{nameof(EditExtOpeningAutoDimHandler)}.{nameof(SaveOption)}");
        var doc = uidoc.Document;
        var EditOpt = ExtApp.thisApp.EditExtOpeningAutoDim.EditOpt;

        using (var TransGrp = new TransactionGroup(doc, "Save Exterior Opening Auto Dim"))
        {
            TransGrp.Start();

            // Save current option
            AutoDimTools.SaveExtOpeningAutoDims(doc, EditOpt);

            foreach (var cond in EditOpt.Conditions)
                cond.ViewId = cond.SelView.Id;

            // OriginalOpt is read again from the document so it matches what was just saved.
            ExtApp.thisApp.EditExtOpeningAutoDim.OriginalOpt = AutoDimTools.GetExtOpeningAutoDim(doc, EditOpt.Elem);
            ExtApp.thisApp.EditExtOpeningAutoDim.OriginalOpt.PrepareForEdit(doc);

            // Select all the elements with this option set
            var Ids = new List<ElementId>();
            // Elements that are no longer valid, such as deleted ones, are left out of the
            // selection.
            foreach (var elem in EditOpt.Elems)
                if (elem.IsValidObject)
                    Ids.Add(elem.Id);
            uidoc.Selection.SetElementIds(Ids);
            RefreshLabels(doc, EditOpt);
            TransGrp.Assimilate();
        }
    }

    /// <summary>
    /// Removes every ExtOpeningAutoDimLabel label in the active view and adds labels for this
    /// single option, committing both steps together.
    /// </summary>
    private void RefreshLabels(Document doc, GarbeRen.Revit.Models.ExtOpeningAutoDim EditOpt)
    {
        Logger.LogDebug($"{nameof(EditExtOpeningAutoDimHandler)}.{nameof(RefreshLabels)}");
        var tmpList = new List<GarbeRen.Revit.Models.ExtOpeningAutoDim>();
        tmpList.Add(EditOpt);
        using (var trans = new Transaction(doc, "Refresh Exterior Opening Auto Dim Labels"))
        {
            trans.Start();
            OptionLabelTools.DeleteOptionLabels(doc, "ExtOpeningAutoDimLabel", doc.ActiveView);
            OptionLabelTools.AddExtOpeningAutoDimLabels(doc, tmpList);
            trans.Commit();
        }
    }

    // The external event handlers are supposed to implement IExternalEventHandler, so here it is.
    public string GetName()
    {
        return null;
    }


}
