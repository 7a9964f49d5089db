/*
 * Saves the interior auto dimension line held by the ExtApp.thisApp.EditIntAutoDimLine window and
 * redraws its labels in the active view. SaveOption passes both the edited line and
 * OriginalIntAutoDimLine to AutoDimTools, then reloads both from the dimension line element so the
 * window starts again from the stored values. RefreshLabels runs last unless the caller turns it
 * off.
 */
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;
using Microsoft.VisualBasic.CompilerServices;
using System;
using System.Collections.Generic;
using System.Windows;

namespace GarbeRen.Revit
{
    public partial class EditIntAutoDimLineHandler : IExternalEventHandler
    {
        public EditIntAutoDimLineRequest request = new EditIntAutoDimLineRequest();

        void SaveOption(UIDocument uidoc, bool _RefreshLabels = true)
        {
            Logger.LogDebug(nameof(EditIntAutoDimLineHandler) + "." + nameof(SaveOption));
            Document doc = uidoc.Document;
            Views.EditIntAutoDimLine EditIntAutoDimLine = ExtApp.thisApp.EditIntAutoDimLine;
            Models.IntAutoDimLine? intAutoDimLine = EditIntAutoDimLine.IntAutoDimLine;
            AutoDimTools.SaveIntAutoDimLine(doc, intAutoDimLine, EditIntAutoDimLine.OriginalIntAutoDimLine, false);
            // The edited copy and the baseline are reread by separate calls for the same
            // DimensionLineId, so both match what was just saved.
            EditIntAutoDimLine.IntAutoDimLine = AutoDimTools.GetIntAutoDimLine(doc.GetElement(intAutoDimLine.DimensionLineId), false);
            EditIntAutoDimLine.OriginalIntAutoDimLine = AutoDimTools.GetIntAutoDimLine(doc.GetElement(intAutoDimLine.DimensionLineId), false);
            // When false is passed, labels are left as they were.
            if (_RefreshLabels)
                RefreshLabels(doc);
        }

        void RefreshLabels(Document doc)
        {
            Logger.LogDebug(nameof(EditIntAutoDimLineHandler) + "." + nameof(RefreshLabels));
            Views.EditIntAutoDimLine EditIntAutoDimLine = ExtApp.thisApp.EditIntAutoDimLine;
            // An exception inside is logged as a warning and not rethrown. The using block then
            // disposes the uncommitted transaction, which rolls back its changes.
            using (Transaction trans = new Transaction(doc, "Refresh Interior Auto Dimension Labels"))
            {
                try
                {
                    trans.Start();
                    var intAutoDimLines = new List<Models.IntAutoDimLine> { EditIntAutoDimLine.IntAutoDimLine };
                    // Labels tagged IntAutoDimLineLabels in the active view are deleted before the
                    // current line's labels are added, so each refresh replaces the old labels
                    // instead of adding to them.
                    OptionLabelTools.DeleteOptionLabels(doc, "IntAutoDimLineLabels", doc.ActiveView);
                    if (EditIntAutoDimLine != null)
                        OptionLabelTools.AddIntAutoDimLineLabels(doc, intAutoDimLines);
                    trans.Commit();
                }
                catch (Exception exOuter)
                {
                    ProjectData.SetProjectError(exOuter);
                    Exception ex = exOuter;
                    Logger.LogWarning(ex);
                    ProjectData.ClearProjectError();
                }
            }
        }

        public string GetName()
        {
            return null;
        }
    }
}
