using System;
using System.Collections.Generic;
using System.Linq;
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;
using GarbeRen.Revit.EditLinkedProject.Commands;
using GarbeRen.Revit.EditLinkedProject.ViewModels;
using GarbeRen.Revit.EditLinkedProject.Views;
using System.Windows;
using System.Windows.Controls;

namespace GarbeRen.Revit.EditLinkedProject.Services
{
    /// <summary>
    /// Runs the edit-in-place round trip: unload the link, save and close the host, open the linked
    /// model with a temporary reverse link, then undo it all in FinishSession.
    /// </summary>
    public class EditLinkedProjectService
    {
        private const string DialogTitle = "Edit Linked Project";
        /// <summary>
        /// Order matters: the link must be unloaded and the source saved before the linked file is
        /// opened, and the source is closed only after the linked file opened, so a failed open
        /// leaves the source still open.
        /// </summary>
        public void BeginSession(UIApplication uiApp, Autodesk.Revit.DB.Document sourceDoc, RevitLinkType linkType, string linkName, string linkedDocPath)
        {
            Logger.LogDebug($"{nameof(EditLinkedProjectService)}.{nameof(BeginSession)}");

            string sourceDocPath = sourceDoc.PathName;

            // Set up session immediately so the reverse-link handler can pick it up
            EditLinkedProjectSession.SessionInfo session = new EditLinkedProjectSession.SessionInfo
            {
                SourceDocumentPath = sourceDocPath,
                LinkedDocumentPath = linkedDocPath,
                LinkName = linkName
            };
            // Any early return below must clear this session again, as the failure paths do.
            EditLinkedProjectSession.SetSession(session);

            Transform originalTransform = TryReadOriginalLinkTransform(sourceDoc, linkType, linkName);
            if (!TryPrepareSourceForEditing(linkType, sourceDoc))
                return;

            Autodesk.Revit.DB.Document? linkedDoc = ProjectTools.SafelyOpenDocument(uiApp, linkedDocPath, isObjectInTriangle: false);
            if (linkedDoc == null)
            {
                MessageBox.Show($"Failed to open the linked project: {linkedDocPath}", DialogTitle, MessageBoxButton.OK, MessageBoxImage.Error);
                try { linkType.Load(); sourceDoc.Save(); } catch (Exception reloadEx) { Logger.LogWarning($"Could not restore the link after the failed open: {reloadEx.Message}"); }
                EditLinkedProjectSession.ClearSession();
                return;
            }
            CloseSourceDocument(sourceDoc);

            CreateReverseLink(linkedDoc, sourceDocPath, originalTransform, session);

            // Show the Edit Linked Project UI
            ShowLinkedProjectCommand cmd = new ShowLinkedProjectCommand();
            // sourceDoc is already closed here; the view model only stores it, and reads paths
            // from the session.
            cmd.ShowOptBar(uiApp, sourceDoc);
        }

        // Reads the original link's placement from the source doc, used to compute a matching
        // transform for the temporary reverse link in the linked project below.
        private Transform TryReadOriginalLinkTransform(Autodesk.Revit.DB.Document sourceDoc, RevitLinkType linkType, string linkName)
        {
            Logger.LogDebug($"{nameof(EditLinkedProjectService)}.{nameof(TryReadOriginalLinkTransform)}");

            try
            {
                RevitLinkInstance? linkInstance = null;
                // Prefers the instance whose name equals linkName; otherwise falls back to the
                // first instance of the link type. Returns null when no instance exists or reading
                // fails.
                foreach (RevitLinkInstance li in new FilteredElementCollector(sourceDoc).OfClass(typeof(RevitLinkInstance)).OfType<RevitLinkInstance>())
                {
                    if (li.GetTypeId() != linkType.Id) continue;
                    if (linkInstance == null) linkInstance = li;
                    if (li.Name == linkName)
                    {
                        linkInstance = li;
                        break;
                    }
                }

                if (linkInstance != null) return linkInstance.GetTotalTransform();
            }
            catch (Exception ex)
            {
                Logger.LogWarning($"{nameof(EditLinkedProjectService)}.{nameof(TryReadOriginalLinkTransform)}: could not read the original link's placement; reverse link will fall back to origin: {ex.Message}");
            }

            return null;
        }

        // Unload the link type (releases the linked file on disk so we can open it for editing)
        // then save the source doc.
        private bool TryPrepareSourceForEditing(RevitLinkType linkType, Autodesk.Revit.DB.Document sourceDoc)
        {
            Logger.LogDebug($"{nameof(EditLinkedProjectService)}.{nameof(TryPrepareSourceForEditing)}");

            try
            {
                // Load is attempted in the catch so a failed save does not leave the user with an
                // unloaded link.
                linkType.Unload(null);
                sourceDoc.Save();
                return true;
            }
            catch (Exception ex)
            {
                Logger.LogWarning(nameof(EditLinkedProjectService) + "." + nameof(TryPrepareSourceForEditing) + $": could not unload the link and save the source: {ex.Message}");
                try { linkType.Load(); } catch (Exception reloadEx) { Logger.LogWarning($"Could not restore the link after the failed save: {reloadEx.Message}"); }
                MessageBox.Show($"Could not prepare the source project for editing: {ex.Message}", DialogTitle, MessageBoxButton.OK, MessageBoxImage.Error);
                EditLinkedProjectSession.ClearSession();
                return false;
            }
        }

        private void CloseSourceDocument(Autodesk.Revit.DB.Document sourceDoc)
        {
            Logger.LogDebug($"{nameof(EditLinkedProjectService)}.{nameof(CloseSourceDocument)}");

            // Close the source without saving (it was already saved above after unloading the link).
            try
            {
                // Passing false discards nothing new, since the document was saved just after
                // unloading; a failure is only logged and the session continues.
                sourceDoc.Close(false);
                Logger.LogInfo("Source document closed successfully.");
            }
            catch (Exception ex)
            {
                Logger.LogWarning($"Could not close source document: {ex.Message}");
            }
        }

        private void CreateReverseLink(Autodesk.Revit.DB.Document linkedDoc, string sourceDocPath, Transform originalTransform, EditLinkedProjectSession.SessionInfo session)
        {
            Logger.LogDebug($"{nameof(EditLinkedProjectService)}.{nameof(CreateReverseLink)}");
            try
            {
                using (Transaction trans = new Transaction(linkedDoc, "Create Link"))
                {
                    trans.Start();
                    RevitLinkOptions options = new RevitLinkOptions(false);
                    // The options argument false creates the link with a relative path off.
                    LinkLoadResult result = RevitLinkType.Create(linkedDoc, ModelPathUtils.ConvertUserVisiblePathToModelPath(sourceDocPath), options);
                    RevitLinkInstance revitLinkInstance = RevitLinkInstance.Create(linkedDoc, result.ElementId);
                    // Store the link type id so we can clean it up later
                    session.ReverseLinkTypeId = result.ElementId;

                    // Place the reverse link using the inverse of the original link's transform,
                    // so the linked project shows the source model back at its original
                    // real-world location (otherwise it defaults to origin, which puts the
                    // linked project's views in the wrong place).
                    if (originalTransform != null)
                        ApplyInversePlacement(linkedDoc, revitLinkInstance, originalTransform);

                    trans.Commit();
                }
            }
            catch (Exception ex)
            {
                // Failure is non-fatal: editing continues with no reverse link and
                // ReverseLinkTypeId may stay unset.
                Logger.LogWarning($"{nameof(EditLinkedProjectService)}.{nameof(CreateReverseLink)}: failed to create the temporary reverse link; continuing without it: {ex.Message}");
            }
        }

        // Apply the inverse of the original source-to-linked transform so this reverse link
        // re-creates source model coordinates in the linked project's original location.
        private void ApplyInversePlacement(Autodesk.Revit.DB.Document doc, RevitLinkInstance instance, Transform originalTransform)
        {
            Logger.LogDebug($"{nameof(EditLinkedProjectService)}.{nameof(ApplyInversePlacement)}");

            Transform inverse = originalTransform.Inverse;

            // Handle the rotation part
            double angle = Math.Atan2(inverse.BasisX.Y, inverse.BasisX.X);
            // Skips rotation for angles within 1e-10 radians of zero to avoid a no-op element
            // edit.
            if (Math.Abs(angle) > 1e-10)
            {
                Line axis = Line.CreateBound(XYZ.Zero, XYZ.BasisZ);
                ElementTransformUtils.RotateElement(doc, instance.Id, axis, angle);
            }

            // Move to the inverse origin position
            if (!inverse.Origin.IsZeroLength())
                ElementTransformUtils.MoveElement(doc, instance.Id, inverse.Origin);
        }

        // Public API

        public void FinishSession(UIApplication app, EditLinkedProjectViewModel viewModel, bool saveChanges)
        {
            Logger.LogDebug($"{nameof(EditLinkedProjectService)}.{nameof(FinishSession)}: saveChanges={saveChanges}");

            try
            {
                // 1. Remove the reverse source-to-linked link from linkedDoc so the hand-off back
                //    to the source doc doesn't leave a stray reference inside the linked project.
                RemoveReverseLink(viewModel._linkedDoc);

                // 2. Save changes to linked project if user chose to save
                if (saveChanges)
                    viewModel._linkedDoc.Save();

                // 3. Reopen the original source document
                Autodesk.Revit.DB.Document? sourceDoc = ProjectTools.SafelyOpenDocument(app, viewModel._sourceDocPath, isObjectInTriangle: false);
                if (sourceDoc == null)
                {
                    MessageBox.Show($"Failed to reopen the source project: {viewModel._sourceDocPath}", DialogTitle, MessageBoxButton.OK, MessageBoxImage.Error);
                    // On failure the linked document stays open and the link in the source stays
                    // unloaded.
                    EndSession();
                    return;
                }

                // 4. Close the linked project without saving
                viewModel._linkedDoc.Close(false);

                // 5. Reload the link so the source shows the edited linked project content
                ReloadSourceLink(sourceDoc, viewModel._linkName);

                // 6. Save the source only if user chose to save
                if (saveChanges)
                    sourceDoc.Save();

                EndSession();

                // 7. Notify user of success or cancellation
                if (saveChanges)
                    MessageBox.Show("Link has been successfully updated.", DialogTitle, MessageBoxButton.OK, MessageBoxImage.Information);
                else
                    MessageBox.Show("Edit cancelled. No changes were saved.", DialogTitle, MessageBoxButton.OK, MessageBoxImage.Information);
            }
            catch (Exception ex)
            {
                Logger.LogWarning($"{nameof(EditLinkedProjectService)}.{nameof(FinishSession)}: failed to finish the edit session cleanly: {ex.Message}");
                MessageBox.Show($"Error: {ex.Message}", DialogTitle, MessageBoxButton.OK, MessageBoxImage.Error);
            }
        }

        // Remove the temporary source link (the one that was created automatically) from the
        // linked project so it doesn't carry a leftover reference.
        private void RemoveReverseLink(Autodesk.Revit.DB.Document linkedDoc)
        {
            Logger.LogDebug($"{nameof(EditLinkedProjectService)}.{nameof(RemoveReverseLink)}");

            EditLinkedProjectSession.SessionInfo session = EditLinkedProjectSession.GetSession();
            if (session == null)
            {
                Logger.LogWarning("No edit session found; nothing removed.");
                return;
            }

            ElementId reverseTypeId = session.ReverseLinkTypeId;
            if (reverseTypeId == null || reverseTypeId == ElementId.InvalidElementId)
            {
                Logger.LogWarning("No reverse-link id recorded on the session; nothing removed.");
                return;
            }

            using (Transaction trans = new Transaction(linkedDoc, "Remove Source Link"))
            {
                trans.Start();

                List<ElementId> instanceIdsToDelete = new FilteredElementCollector(linkedDoc)
                    .OfClass(typeof(RevitLinkInstance)).OfType<RevitLinkInstance>()
                    .Where(li => li.GetTypeId() == reverseTypeId)
                    .Select(li => li.Id)
                    .ToList();

                foreach (ElementId instanceId in instanceIdsToDelete)
                {
                    // Each deletion is attempted separately so one failure does not block the rest
                    // or the type deletion.
                    try { linkedDoc.Delete(instanceId); }
                    catch (Exception ex) { Logger.LogWarning($"Could not delete reverse link instance {instanceId}: {ex.Message}"); }
                }

                // Delete the RevitLinkType element as well so the linked file no longer has
                // a dangling reference.
                try
                {
                    if (linkedDoc.GetElement(reverseTypeId) != null)
                        linkedDoc.Delete(reverseTypeId);
                }
                catch (Exception ex) { Logger.LogWarning($"Could not delete reverse link type {reverseTypeId}: {ex.Message}"); }

                trans.Commit();
            }
        }

        // Reload the main linked file in the return document
        private void ReloadSourceLink(Autodesk.Revit.DB.Document sourceDoc, string linkName)
        {
            Logger.LogDebug($"{nameof(EditLinkedProjectService)}.{nameof(ReloadSourceLink)}");

            // Instance names carry a suffix after ':' while type names do not; for example
            // "Site.rvt : 1" becomes "Site.rvt". Matching is case-insensitive and only the first
            // match is loaded.
            string cleanLinkName = linkName;
            if (cleanLinkName.Contains(":"))
                cleanLinkName = cleanLinkName.Split(':')[0].Trim();

            List<RevitLinkType> linkTypes = new FilteredElementCollector(sourceDoc)
                .OfClass(typeof(RevitLinkType))
                .OfType<RevitLinkType>()
                .ToList();

            foreach (RevitLinkType lt in linkTypes)
            {
                if (lt.Name.Equals(cleanLinkName, StringComparison.OrdinalIgnoreCase))
                {
                    try { lt.Load(); }
                    catch (Exception ex) { Logger.LogWarning($"Failed to reload link {cleanLinkName}: {ex.Message}"); }
                    return;
                }
            }

            Logger.LogWarning($"Link type '{cleanLinkName}' not found in source document");
        }

        private void EndSession()
        {
            Logger.LogDebug($"{nameof(EditLinkedProjectService)}.{nameof(EndSession)}");

            // The session is cleared even if hiding the bar fails.
            EditLinkedProjectSession.ClearSession();
            try
            {
                ShowLinkedProjectCommand cmd = new ShowLinkedProjectCommand();
                cmd.HideOptBar();
            }
            catch (Exception ex)
            {
                Logger.LogWarning($"Could not hide option bar: {ex.Message}");
            }
        }
    }
}
