/*
 * Runs an edit of a linked Revit project in place of its host. BeginSession unloads the link in
 * the source (host) project, saves and closes it, opens the linked file, links the source back
 * into it with the inverse of the original placement, and shows the options bar. FinishSession
 * undoes this: it removes that reverse link, optionally saves the linked file, reopens the source,
 * closes the linked file and reloads the link. The two calls share state through the static
 * EditLinkedProjectSession, whose SessionInfo carries the paths, the link name and the reverse
 * link's type id from one call to the other. Failures are logged and shown in message boxes rather
 * than thrown.
 */
using System;
using System.Linq;
using System.Windows;
using Autodesk.Revit.DB;
using GarbeRen.Revit.EditLinkedProject.Commands;
using GarbeRen.Revit.EditLinkedProject.ViewModels;

namespace GarbeRen.Revit.EditLinkedProject.Services;

public class EditLinkedProjectService
{
    private const string DialogTitle = "Edit Linked Project";

    public EditLinkedProjectService()
    {
    }

    /// <summary>
    /// The session is stored first so that each failure path below can clear it. The source is
    /// saved with the link unloaded, so FinishSession later reopens it in that state and loads the
    /// link itself. A null result from opening linkedDocPath aborts the edit.
    /// </summary>
    public void BeginSession(Autodesk.Revit.UI.UIApplication uiApp, Document sourceDoc,
        RevitLinkType linkType, string linkName, string linkedDocPath)
    {
        Logger.LogDebug(nameof(EditLinkedProjectService) + "." + nameof(BeginSession));

        var sourceDocPath = sourceDoc.PathName;

        var session = new EditLinkedProjectSession.SessionInfo
        {
            SourceDocumentPath = sourceDocPath,
            LinkedDocumentPath = linkedDocPath,
            LinkName = linkName
        };

        // SessionInfo is a class and SetSession keeps this same reference, so the
        // ReverseLinkTypeId that CreateReverseLink writes later is what RemoveReverseLink reads
        // through GetSession.
        EditLinkedProjectSession.SetSession(session);

        // Capture the original link's placement before the link is unloaded.
        var originalTransform = TryReadOriginalLinkTransform(sourceDoc, linkType, linkName);

        // When this returns false, TryPrepareSourceForEditing has already tried to reload the
        // link, shown the error and cleared the session.
        if (!TryPrepareSourceForEditing(linkType, sourceDoc))
            return;

        var liveLinkedDoc = ProjectTools.SafelyOpenDocument(uiApp, linkedDocPath, false);
        if (liveLinkedDoc == null)
        {
            MessageBox.Show($"Failed to open the linked project: {linkedDocPath}",
                DialogTitle, MessageBoxButton.OK, MessageBoxImage.Error);
            // Reverts the unload: the link is loaded and the source saved again, so the file on
            // disk no longer has it unloaded. A failure here is only logged.
            try { linkType.Load(); sourceDoc.Save(); } catch (Exception reloadEx) { Logger.LogWarning($"Could not restore the link after the failed open: {reloadEx.Message}"); }
            EditLinkedProjectSession.ClearSession();
            return;
        }

        CloseSourceDocument(sourceDoc);
        CreateReverseLink(liveLinkedDoc, sourceDocPath, originalTransform, session);

        var cmd = new ShowLinkedProjectCommand();
        cmd.ShowOptBar(uiApp, sourceDoc);
    }

    /// <summary>
    /// Reads the total transform of the instance of the source's link type,
    /// before the link is unloaded and the source closed. Prefers the
    /// instance whose name exactly matches the selected link's name; falls
    /// back to the first instance of the link type otherwise. Returns null on
    /// any failure (no placement is then applied at the call site).
    /// </summary>
    private Transform? TryReadOriginalLinkTransform(Document sourceDoc, RevitLinkType linkType, string linkName)
    {
        Logger.LogDebug(nameof(EditLinkedProjectService) + "." + nameof(TryReadOriginalLinkTransform));

        try
        {
            var collector = new FilteredElementCollector(sourceDoc)
                .OfClass(typeof(RevitLinkInstance))
                .OfType<RevitLinkInstance>();

            RevitLinkInstance? first = null;
            // Example: if instances of the link type appear as "a" and then one named linkName,
            // first is set to "a", replaced by the name match, and the loop stops. With no name
            // match the first instance of the type is kept, and with none of the type the result
            // is null.
            foreach (var li in collector)
            {
                if (li.GetTypeId() != linkType.Id) continue;
                first ??= li;
                if (li.Name == linkName)
                {
                    first = li;
                    break;
                }
            }

            return first?.GetTotalTransform();
        }
        catch (Exception ex)
        {
            Logger.LogWarning($"{nameof(EditLinkedProjectService)}.{nameof(TryReadOriginalLinkTransform)}: " +
                $"could not read the original link's placement; reverse link will fall back to origin: {ex.Message}");
            return null;
        }
    }

    /// <summary>
    /// Unloads the link in the source project and saves the source. If either
    /// step fails, tries to restore the link, shows an error, clears the
    /// session and returns false — the caller must not proceed in that case.
    /// </summary>
    private bool TryPrepareSourceForEditing(RevitLinkType linkType, Document sourceDoc)
    {
        Logger.LogDebug(nameof(EditLinkedProjectService) + "." + nameof(TryPrepareSourceForEditing));

        try
        {
            linkType.Unload(null);
            sourceDoc.Save();
            return true;
        }
        catch (Exception ex)
        {
            Logger.LogWarning($"{nameof(EditLinkedProjectService)}.{nameof(TryPrepareSourceForEditing)}: " +
                $"could not unload the link and save the source: {ex.Message}");

            // Only the link reload is tried here; the source is not saved again.
            try
            {
                linkType.Load();
            }
            catch (Exception reloadEx)
            {
                Logger.LogWarning($"Could not restore the link after the failed save: {reloadEx.Message}");
            }

            MessageBox.Show($"Could not prepare the source project for editing: {ex.Message}",
                DialogTitle, MessageBoxButton.OK, MessageBoxImage.Error);
            EditLinkedProjectSession.ClearSession();
            return false;
        }
    }

    private void CloseSourceDocument(Document sourceDoc)
    {
        Logger.LogDebug(nameof(EditLinkedProjectService) + "." + nameof(CloseSourceDocument));
        try
        {
            // Closed without saving, since the source was already saved with the link unloaded.
            sourceDoc.Close(false);
            Logger.LogInfo("Source document closed successfully.");
        }
        catch (Exception ex)
        {
            Logger.LogWarning($"Could not close source document: {ex.Message}");
        }
    }

    /// <summary>
    /// Reverse-links the source project into the freshly opened linked
    /// project and records the new link type id on the session.
    /// </summary>
    private void CreateReverseLink(Document linkedDoc, string sourceDocPath,
        Transform? originalTransform, EditLinkedProjectSession.SessionInfo session)
    {
        Logger.LogDebug(nameof(EditLinkedProjectService) + "." + nameof(CreateReverseLink));
        try
        {
            // If any step below throws, the transaction is disposed without Commit and Revit rolls
            // back the new link type and instance, leaving the linked file as it was opened.
            using var tx = new Transaction(linkedDoc, "Create Link");
            tx.Start();

            var linkOptions = new RevitLinkOptions(false);
            var loadResult = RevitLinkType.Create(
                linkedDoc,
                ModelPathUtils.ConvertUserVisiblePathToModelPath(sourceDocPath),
                linkOptions);

            var instance = RevitLinkInstance.Create(linkedDoc, loadResult.ElementId);
            // The id is recorded before placement. If ApplyInversePlacement then throws, the
            // rollback removes the elements but the id stays on the session, and RemoveReverseLink
            // then finds nothing to delete for it.
            session.ReverseLinkTypeId = loadResult.ElementId;

            // A null transform leaves the reverse link where RevitLinkInstance.Create put it.
            if (originalTransform != null)
            {
                ApplyInversePlacement(linkedDoc, instance, originalTransform);
            }

            tx.Commit();
        }
        catch (Exception ex)
        {
            Logger.LogWarning($"{nameof(EditLinkedProjectService)}.{nameof(CreateReverseLink)}: " +
                $"failed to create the temporary reverse link; continuing without it: {ex.Message}");
        }
    }

    /// <summary>
    /// Applies the inverse of the source's original placement to the reverse
    /// link instance just created: a rotation about Z, then a translation.
    /// </summary>
    private void ApplyInversePlacement(Document doc, RevitLinkInstance instance, Transform originalTransform)
    {
        Logger.LogDebug(nameof(EditLinkedProjectService) + "." + nameof(ApplyInversePlacement));

        // The source sat in the host at originalTransform, so the host sits in the source's
        // coordinates at its inverse. Placing the reverse link with the inverse keeps the two
        // models aligned as they were.
        var inverse = originalTransform.Inverse;

        // Rotation angle about Z from the inverse transform's X basis vector.
        var angle = Math.Atan2(inverse.BasisX.Y, inverse.BasisX.X);

        // Only the rotation about Z is reproduced, taken from the XY part of BasisX. Example: an
        // original link turned 90° about Z and moved by (10,0,0) gives an inverse BasisX of
        // (0,-1,0), an angle of atan2(-1,0) = -π/2, and an inverse origin of (0,10,0). Angles
        // within 1e-10 radians of zero count as no rotation.
        if (Math.Abs(angle) > 1e-10)
        {
            var axis = Line.CreateBound(XYZ.Zero, XYZ.BasisZ);
            // The rotation comes first and turns about the world Z axis through the origin, so the
            // later move is not itself rotated. Together they match the inverse transform, which
            // rotates and then translates.
            ElementTransformUtils.RotateElement(doc, instance.Id, axis, angle);
        }

        if (!inverse.Origin.IsZeroLength())
        {
            ElementTransformUtils.MoveElement(doc, instance.Id, inverse.Origin);
        }
    }

    /// <summary>
    /// saveChanges decides whether the linked file and the source are saved; with false, the linked
    /// file is closed unsaved and its edits are dropped. The reverse link is removed before the
    /// linked file is saved, so the saved file keeps no link to the source. The source is reopened
    /// before the linked file is closed, so a project stays open throughout.
    /// </summary>
    public void FinishSession(Autodesk.Revit.UI.UIApplication app,
        EditLinkedProjectViewModel viewModel, bool saveChanges)
    {
        Logger.LogDebug(nameof(EditLinkedProjectService) + "." + nameof(FinishSession) + $": saveChanges={saveChanges}");

        try
        {
            RemoveReverseLink(viewModel._linkedDoc);

            if (saveChanges)
                viewModel._linkedDoc.Save();

            var sourceDoc = ProjectTools.SafelyOpenDocument(app, viewModel._sourceDocPath, false);
            if (sourceDoc == null)
            {
                MessageBox.Show($"Failed to reopen the source project: {viewModel._sourceDocPath}",
                    DialogTitle, MessageBoxButton.OK, MessageBoxImage.Error);
                // EndSession clears the session and hides the options bar here; the linked file
                // stays open.
                EndSession();
                return;
            }

            viewModel._linkedDoc.Close(false);

            // BeginSession saved the source with the link unloaded. Loading it here picks up the
            // linked file as just saved or, on cancel, as it already was on disk.
            ReloadSourceLink(sourceDoc, viewModel._linkName);

            if (saveChanges)
                sourceDoc.Save();

            EndSession();

            if (saveChanges)
                MessageBox.Show("Link has been successfully updated.",
                    DialogTitle, MessageBoxButton.OK, MessageBoxImage.Information);
            else
            {
                MessageBox.Show("Edit cancelled. No changes were saved.",
                    DialogTitle, MessageBoxButton.OK, MessageBoxImage.Information);
            }
        }
        catch (Exception ex)
        {
            Logger.LogWarning($"{nameof(EditLinkedProjectService)}.{nameof(FinishSession)}: " +
                $"failed to finish the edit session cleanly: {ex.Message}");
            MessageBox.Show($"Error: {ex.Message}",
                DialogTitle, MessageBoxButton.OK, MessageBoxImage.Error);
        }
    }

    /// <summary>
    /// Deletes the reverse-link instances and their type from the linked
    /// project before closing it, matched by the type id recorded on the
    /// session.
    /// </summary>
    private void RemoveReverseLink(Autodesk.Revit.DB.Document linkedDoc)
    {
        Logger.LogDebug(nameof(EditLinkedProjectService) + "." + nameof(RemoveReverseLink));
        // Reads the id recorded by CreateReverseLink. A missing session or id means no reverse
        // link was recorded, so nothing is deleted.
        var session = EditLinkedProjectSession.GetSession();
        if (session == null)
        {
            Logger.LogWarning("No edit session found; nothing removed.");
            return;
        }

        var reverseLinkTypeId = session.ReverseLinkTypeId;
        if (reverseLinkTypeId == null || reverseLinkTypeId == ElementId.InvalidElementId)
        {
            Logger.LogWarning("No reverse-link id recorded on the session; nothing removed.");
            return;
        }

        using var tx = new Transaction(linkedDoc, "Remove Source Link");
        tx.Start();

        // Ids are copied to a list before any deletion, so the collector is not read while
        // elements are removed. Instances go first and then their type, each in its own try, so
        // one failed delete does not stop the rest within the single transaction.
        var instances = new FilteredElementCollector(linkedDoc)
            .OfClass(typeof(RevitLinkInstance))
            .OfType<RevitLinkInstance>()
            .Where(li => li.GetTypeId() == reverseLinkTypeId)
            .Select(li => li.Id)
            .ToList();

        foreach (var instId in instances)
        {
            try
            {
                linkedDoc.Delete(instId);
            }
            catch (Exception ex)
            {
                Logger.LogWarning($"Could not delete reverse link instance {instId}: {ex.Message}");
            }
        }

        try
        {
            // The GetElement check skips a type that no longer exists, such as one removed by a
            // rolled-back creation.
            if (linkedDoc.GetElement(reverseLinkTypeId) != null)
                linkedDoc.Delete(reverseLinkTypeId);
        }
        catch (Exception ex)
        {
            Logger.LogWarning($"Could not delete reverse link type {reverseLinkTypeId}: {ex.Message}");
        }

        tx.Commit();
    }

    private void ReloadSourceLink(Document sourceDoc, string linkName)
    {
        Logger.LogDebug(nameof(EditLinkedProjectService) + "." + nameof(ReloadSourceLink));
        // Only the part of linkName before the first colon is matched against type names. Example:
        // "Tower.rvt : 2 : location" becomes "Tower.rvt"; a name with no colon is used as is.
        var linkBaseName = linkName;
        if (linkBaseName.Contains(":"))
        {
            linkBaseName = linkBaseName.Split(':')[0].Trim();
        }

        var linkTypes = new FilteredElementCollector(sourceDoc)
            .OfClass(typeof(RevitLinkType))
            .OfType<RevitLinkType>()
            .ToList();

        foreach (var lt in linkTypes)
        {
            // Matching ignores case, and only the first matching type is loaded. A failed load is
            // logged and still ends the search.
            if (lt.Name.Equals(linkBaseName, StringComparison.OrdinalIgnoreCase))
            {
                try
                {
                    lt.Load();
                }
                catch (Exception ex)
                {
                    Logger.LogWarning($"Failed to reload link {linkBaseName}: {ex.Message}");
                }
                return;
            }
        }

        Logger.LogWarning($"Link type '{linkBaseName}' not found in source document");
    }

    private void EndSession()
    {
        Logger.LogDebug(nameof(EditLinkedProjectService) + "." + nameof(EndSession));
        // The session is cleared before the bar is hidden, so a failure while hiding still leaves
        // no session behind.
        EditLinkedProjectSession.ClearSession();
        try
        {
            var cmd = new ShowLinkedProjectCommand();
            cmd.HideOptBar();
        }
        catch (Exception ex)
        {
            Logger.LogWarning($"Could not hide option bar: {ex.Message}");
        }
    }
}
