/*
 * Runs the requests from the ExtApp.thisApp.EditIntAutoDimWallOverride window, which edits an
 * interior auto dimension wall override, inside Revit's external event context. The public request
 * field chooses between refresh, save, close and save-and-close. Saving writes the override and
 * reloads it as OriginalIntAutoDimWallOverride. It then copies the stored description back to the
 * edited copy and updates each view's wall dimension mode from the project-level settings the
 * window holds. Selection and label refresh are skipped when the override's element is the active
 * view itself, and every call ends by clearing WaitingForRevit.
 */
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;
using Microsoft.VisualBasic.CompilerServices;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows;

namespace GarbeRen.Revit
{
    public class EditIntAutoDimWallOverrideHandler : IExternalEventHandler
    {
        /// <summary>
        /// Set before the external event is raised; Execute branches on it once.
        /// </summary>
        public EditIntAutoDimWallOverrideRequest request = new EditIntAutoDimWallOverrideRequest();

        public void Execute(UIApplication app)
        {
            Logger.LogInfo(nameof(EditIntAutoDimWallOverrideHandler) + "." + request);
            UIDocument uidoc = app.ActiveUIDocument;
            Document doc = uidoc.Document;
            try
            {
                if (request == EditIntAutoDimWallOverrideRequest.RefreshLabels)
                {
                    Models.IntAutoDimWallOverride EditOpt = ExtApp.thisApp.EditIntAutoDimWallOverride.IntAutoDimWallOverride;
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
                    // Saving comes first: if it throws, the outer catch runs and Close is never
                    // reached.
                    SaveOption(uidoc);
                    ExtApp.thisApp.EditIntAutoDimWallOverride.WaitingForRevit = false;
                    ExtApp.thisApp.EditIntAutoDimWallOverride.Close();
                }
            }
            catch (Exception exOuter)
            {
                ProjectData.SetProjectError(exOuter);
                Logger.LogCritical("Error in " + nameof(EditIntAutoDimWallOverrideHandler) + ".Execute", exOuter);
                ProjectData.ClearProjectError();
            }
            // Runs after every request, including failed ones; the null check guards against a
            // missing window.
            if (ExtApp.thisApp.EditIntAutoDimWallOverride != null)
                ExtApp.thisApp.EditIntAutoDimWallOverride.WaitingForRevit = false;
        }

        private void SaveOption(UIDocument uidoc)
        {
            Logger.LogDebug(nameof(EditIntAutoDimWallOverrideHandler) + "." + nameof(SaveOption));
            Document doc = uidoc.Document;
            Models.IntAutoDimWallOverride EditOpt = ExtApp.thisApp.EditIntAutoDimWallOverride.IntAutoDimWallOverride;
            // The TransactionGroup collects the save and label transactions, and Assimilate merges
            // them into one undo step. An exception before Assimilate rolls the group back when it
            // is disposed.
            using (var tg = new TransactionGroup(doc, "Save Interior Auto Dimension Wall Override"))
            {
                tg.Start();
                AutoDimTools.SaveIntAutoDimWallOverrides(doc, EditOpt);

                ExtApp.thisApp.EditIntAutoDimWallOverride.OriginalIntAutoDimWallOverride = AutoDimTools.GetIntAutoDimWallOverride(EditOpt.Elem);
                // The stored description is copied back so the edited copy shows the text as
                // saved.
                EditOpt.Description = ExtApp.thisApp.EditIntAutoDimWallOverride.OriginalIntAutoDimWallOverride.Description;
                // Views come from the reloaded override. Each one is recomputed against the
                // project wall mode, wall types, view groups and mode list held by the window.
                foreach (Models.ViewModel view in ExtApp.thisApp.EditIntAutoDimWallOverride.OriginalIntAutoDimWallOverride.Views)
                    view.UpdateWallInstanceDimMode(EditOpt.Elem, 
                        ExtApp.thisApp.EditIntAutoDimWallOverride.ProjIntAutoDimWallMode,
                        ExtApp.thisApp.EditIntAutoDimWallOverride.ProjIntAutoDimWallTypes,
                        ExtApp.thisApp.EditIntAutoDimWallOverride.IntAutoDimViewGroups,
                        ExtApp.thisApp.EditIntAutoDimWallOverride.IntAutoDimWallModes.ToList());

                // When the override's element is the active view itself, selection and label
                // redraw are skipped. RefreshLabels repeats the same id check for direct refresh
                // requests.
                if (EditOpt.Elem.Id.Value != doc.ActiveView.Id.Value)
                {
                    List<ElementId> iIds = new List<ElementId>();
                    foreach (Element el in EditOpt.Elems)
                    {
                        // Deleted elements are no longer valid objects, so they are left out of
                        // the selection.
                        if (el.IsValidObject)
                            iIds.Add(el.Id);
                    }
                    uidoc.Selection.SetElementIds(iIds);
                    RefreshLabels(doc, EditOpt);
                }
                tg.Assimilate();
            }
        }

        void RefreshLabels(Document doc, Models.IntAutoDimWallOverride EditOpt)
        {
            Logger.LogDebug(nameof(EditIntAutoDimWallOverrideHandler) + "." + nameof(RefreshLabels));
            if (EditOpt.Elem.Id.Value != doc.ActiveView.Id.Value)
            {
                string lsXML = GarbeRenDefaults.GetGarbeRenXML(doc);
                Common.Models.ProjectSettings projSett = Common.GarbeRenXml.GetProjectSettings(lsXML);
                var intAutoDimLines = new List<Models.IntAutoDimWallOverride> { EditOpt };
                // Labels tagged IntAutoDimWallOverrideLabel in the active view are deleted and
                // redrawn for this override within one transaction, so each refresh replaces the
                // earlier labels.
                using (Transaction trans = new Transaction(doc, "Refresh Option Labels"))
                {
                    trans.Start();
                    OptionLabelTools.DeleteOptionLabels(doc, "IntAutoDimWallOverrideLabel", doc.ActiveView);
                    OptionLabelTools.AddIntAutoDimWallOverrideLabels(doc, intAutoDimLines);
                    trans.Commit();
                }
            }
        }

        public string GetName()
        {
            return null;
        }
    }
}
