/*
 * Holds the save and label-refresh steps of the interior auto-dimension line editor, working on
 * the form at ExtApp.thisApp.EditIntAutoDimLine.
 */
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;
using GarbeRen.Revit.Views;
using Microsoft.VisualBasic.CompilerServices;
using System;
using System.Collections.Generic;
using System.Windows;
using System.Xml.Linq;

namespace GarbeRen.Revit;

public partial class EditIntAutoDimLineHandler : IExternalEventHandler
{

    /// <summary>
    /// Set before the external event is raised to select the action to run.
    /// </summary>
    public EditIntAutoDimLineRequest request;

    public EditIntAutoDimLineHandler()
    {
        // DO NOT do anything Revit-related in this method
    }

    /// <summary>
    /// Saves the edited line against the form's original copy. It then reads both copies again from
    /// the dimension line element, using one call for each, so the edited and original copies match
    /// afterwards. Passing false skips the label refresh.
    /// </summary>
    private void SaveOption(UIDocument uidoc, bool _RefreshLabels = true)
    {
        Logger.LogDebug($"{nameof(EditIntAutoDimLineHandler)}.{nameof(SaveOption)}");
        var doc = uidoc.Document;
        var X = ExtApp.thisApp.EditIntAutoDimLine;
        var EditOpt = X.IntAutoDimLine;

        AutoDimTools.SaveIntAutoDimLine(doc, EditOpt, X.OriginalIntAutoDimLine, false);

        X.IntAutoDimLine = AutoDimTools.GetIntAutoDimLine(doc.GetElement(EditOpt.DimensionLineId), false);
        X.OriginalIntAutoDimLine = AutoDimTools.GetIntAutoDimLine(doc.GetElement(EditOpt.DimensionLineId), false);

        if (_RefreshLabels)
            RefreshLabels(doc);
    }

    private void RefreshLabels(Document doc)
    {
        Logger.LogDebug($"{nameof(EditIntAutoDimLineHandler)}.{nameof(RefreshLabels)}");
        var EditOpt = ExtApp.thisApp.EditIntAutoDimLine;
        // Any failure here is logged as a warning instead of being thrown. A transaction disposed
        // without Commit rolls back, so the old labels remain.
        using (var trans = new Transaction(doc, "Refresh Interior Auto Dimension Labels"))
        {
            try
            {
                trans.Start();
                var tmpList = new List<GarbeRen.Revit.Models.IntAutoDimLine>();
                tmpList.Add(EditOpt.IntAutoDimLine);
                // Existing labels of this kind in the active view are removed before the current
                // line's labels are added.
                OptionLabelTools.DeleteOptionLabels(doc, "IntAutoDimLineLabels", doc.ActiveView);
                if (EditOpt is not null)
                    OptionLabelTools.AddIntAutoDimLineLabels(doc, tmpList);
                trans.Commit();
            }
            catch (Exception ex)
            {
                ProjectData.SetProjectError(ex);
                Logger.LogWarning(ex);
                ProjectData.ClearProjectError();
            }
        }
    }

    // The external event handlers are supposed to implement IExternalEventHandler, so here it is.
    public string GetName()
    {
        return null;
    }


}
