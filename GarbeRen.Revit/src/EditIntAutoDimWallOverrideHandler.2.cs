/*
 * Carries out the interior auto-dimension wall override editor's requests in Revit's API context.
 * Execute dispatches on the request to saving, refreshing labels or closing the form at
 * ExtApp.thisApp.EditIntAutoDimWallOverride, and clears the form's WaitingForRevit flag at the
 * end, even after a logged failure. SaveOption writes the override, reads back the saved copy,
 * updates each view's display mode, and refreshes selection and labels inside one transaction
 * group.
 */
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;
using GarbeRen.Revit.Views;
using Microsoft.VisualBasic.CompilerServices;
using System;
using System.Collections.Generic;
using System.Windows;

namespace GarbeRen.Revit;

public class EditIntAutoDimWallOverrideHandler : IExternalEventHandler
{

    public EditIntAutoDimWallOverrideRequest request;

    public EditIntAutoDimWallOverrideHandler()
    {
        // DO NOT do anything Revit-related in this method
    }

    public void Execute(UIApplication app)
    {
        Logger.LogInfo($"{nameof(EditIntAutoDimWallOverrideHandler)}.{request.ToString()}");
        var uidoc = app.ActiveUIDocument;
        var doc = uidoc.Document;
        try
        {
            if (request == EditIntAutoDimWallOverrideRequest.RefreshLabels)
            {
                var EditOpt = ExtApp.thisApp.EditIntAutoDimWallOverride.IntAutoDimWallOverride;
                RefreshLabels(doc, EditOpt);
            }
            else if (request == EditIntAutoDimWallOverrideRequest.Save)
                SaveOption(uidoc);
            else if (request == EditIntAutoDimWallOverrideRequest.Close)
            {
                ExtApp.thisApp.EditIntAutoDimWallOverride.WaitingForRevit = false;
                ExtApp.thisApp.EditIntAutoDimWallOverride.Close();
            }
            else if (request == EditIntAutoDimWallOverrideRequest.SaveAndClose)
            {
                // If the save throws, Close is skipped and the outer catch logs the error, so the
                // form stays open.
                SaveOption(uidoc);
                ExtApp.thisApp.EditIntAutoDimWallOverride.WaitingForRevit = false;
                ExtApp.thisApp.EditIntAutoDimWallOverride.Close();
            }
        }
        catch (Exception ex)
        {
            ProjectData.SetProjectError(ex);
            var e = ex;
            Logger.LogCritical($"Error in {nameof(EditIntAutoDimWallOverrideHandler)}.Execute", e);
            ProjectData.ClearProjectError();
        }

        if (ExtApp.thisApp.EditIntAutoDimWallOverride is not null)
            ExtApp.thisApp.EditIntAutoDimWallOverride.WaitingForRevit = false;
    }

    private void SaveOption(UIDocument uidoc)
    {
        Logger.LogDebug($"{nameof(EditIntAutoDimWallOverrideHandler)}.{nameof(SaveOption)}");
        var doc = uidoc.Document;
        var EditOpt = ExtApp.thisApp.EditIntAutoDimWallOverride.IntAutoDimWallOverride;

        using (var TransGrp = new TransactionGroup(doc, "Save Interior Auto Dimension Wall Override"))
        {
            TransGrp.Start();

            AutoDimTools.SaveIntAutoDimWallOverrides(doc, EditOpt);

            // The override is read again from its element so the form's original copy matches what
            // was saved. Its Description is then copied into the edited copy, and each of its
            // views gets a new wall instance dimension mode built from the project mode, wall
            // types, view groups and modes held by the form.
            ExtApp.thisApp.EditIntAutoDimWallOverride.OriginalIntAutoDimWallOverride = AutoDimTools.GetIntAutoDimWallOverride(EditOpt.Elem);
            EditOpt.Description = ExtApp.thisApp.EditIntAutoDimWallOverride.OriginalIntAutoDimWallOverride.Description;

            // Update 'Intents' Display Mode for each view
            foreach (var mode in ExtApp.thisApp.EditIntAutoDimWallOverride.OriginalIntAutoDimWallOverride.Views)
                mode.UpdateWallInstanceDimMode(EditOpt.Elem, ExtApp.thisApp.EditIntAutoDimWallOverride.ProjIntAutoDimWallMode, ExtApp.thisApp.EditIntAutoDimWallOverride.ProjIntAutoDimWallTypes, ExtApp.thisApp.EditIntAutoDimWallOverride.IntAutoDimViewGroups, EnumerableExtensions.ToList<GarbeRen.Revit.Models.EnumModel>(ExtApp.thisApp.EditIntAutoDimWallOverride.IntAutoDimWallModes));

            // Selection and labels are only changed when the override's element is not the active
            // view itself. Otherwise only the save and the mode updates happen.
            if (EditOpt.Elem.Id.Value != doc.ActiveView.Id.Value)
            {
                var Ids = new List<ElementId>();
                foreach (var elem in EditOpt.Elems)
                    if (elem.IsValidObject)
                        Ids.Add(elem.Id);
                uidoc.Selection.SetElementIds(Ids);
                RefreshLabels(doc, EditOpt);
            }
            // Assimilate merges the group's transactions into one undo step. If an earlier step
            // throws, disposing the started group rolls them all back.
            TransGrp.Assimilate();
        }
    }

    /// <summary>
    /// Replaces the IntAutoDimWallOverrideLabel labels in the active view with labels for this one
    /// override in a single transaction. It does nothing when the override's element is the active
    /// view.
    /// </summary>
    private void RefreshLabels(Document doc, GarbeRen.Revit.Models.IntAutoDimWallOverride EditOpt)
    {
        Logger.LogDebug($"{nameof(EditIntAutoDimWallOverrideHandler)}.{nameof(RefreshLabels)}");
        // Refresh Labels
        if (EditOpt.Elem.Id.Value != doc.ActiveView.Id.Value)
        {
            // The project settings are read from the document's stored XML before the transaction
            // starts.
            var xml = GarbeRenDefaults.GetGarbeRenXML(doc);
            var ProjSettings = GarbeRen.Common.GarbeRenXml.GetProjectSettings(xml);
            var tmpList = new List<GarbeRen.Revit.Models.IntAutoDimWallOverride>();
            tmpList.Add(EditOpt);
            using (var trans = new Transaction(doc, "Refresh Option Labels"))
            {
                trans.Start();
                OptionLabelTools.DeleteOptionLabels(doc, "IntAutoDimWallOverrideLabel", doc.ActiveView);
                OptionLabelTools.AddIntAutoDimWallOverrideLabels(doc, tmpList);
                trans.Commit();
            }
        }
    }

    // The external event handlers are supposed to implement IExternalEventHandler, so here it is.
    public string GetName()
    {
        return null;
    }


}
