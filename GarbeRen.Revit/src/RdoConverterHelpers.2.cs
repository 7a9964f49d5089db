namespace GarbeRen.Revit;

using System;
using System.Windows;
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;

/// <summary>
/// Document-opening helpers for the RDO converter.
/// </summary>
internal static class RdoConverterHelpers
{
    /// <summary>
    /// Returns the Revit Document for a local .rvt path.
    /// If the document is already open in a host session it is reused (needsClose false).
    /// If not open it is opened with DetachFromCentralOption.DetachAndPreserveWorksets
    /// without activating it, then closed by RdoCloseIfNeeded after processing.
    /// </summary>
    /// <param name="uiapp">Active Revit UIApplication.</param>
    /// <param name="srcPath">Absolute path string to the .rvt file.</param>
    /// <param name="needsClose">Set true when this call opened the document.</param>
    internal static Document RdoTryGetOrOpenDocument(UIApplication uiapp, string srcPath, ref bool needsClose)
    {
        Logger.LogDebug($"{nameof(RdoConverterHelpers)}.{nameof(RdoTryGetOrOpenDocument)}");

        // Reset first so that every return path, including reuse and failure, reports false unless
        // this call opened the document.
        needsClose = false;

        // --- Reuse any already-open local document ---
        foreach (Document doc in uiapp.Application.Documents)
        {
            // Family documents are skipped, so only a project document whose path matches can be
            // reused.
            if (doc == null || doc.IsFamilyDocument) continue;
            // Paths are compared case-insensitively, so a file open under a differently cased path
            // still counts as already open.
            if (string.Equals(doc.PathName, srcPath, StringComparison.OrdinalIgnoreCase))
            {
                Logger.LogDebug($"RdoTryGetOrOpenDocument: '{System.IO.Path.GetFileName(srcPath)}' already open — reusing.");
                // An already-open document is returned with needsClose false, so RdoCloseIfNeeded
                // will leave the user's session alone.
                return doc;
            }
        }

        // --- Open fresh, detached, without activating ---
        try
        {
            ModelPath modelPath = ModelPathUtils.ConvertUserVisiblePathToModelPath(srcPath);
            // Opening detached keeps the central model untouched while the worksets stay intact.
            var openOptions = new OpenOptions
            {
                DetachFromCentralOption = DetachFromCentralOption.DetachAndPreserveWorksets
            };

            Document openedDoc = uiapp.Application.OpenDocumentFile(modelPath, openOptions);
            // Set only after the open succeeds; a thrown open leaves it false and returns null.
            needsClose = true;
            Logger.LogDebug($"RdoTryGetOrOpenDocument: Opened '{System.IO.Path.GetFileName(srcPath)}' detached.");
            return openedDoc;
        }
        catch (Autodesk.Revit.Exceptions.FileNotFoundException ex)
        {
            // Each failure shows a message box and falls through to return null, so callers must
            // check for null rather than catch.
            MessageBox.Show(
                $"The source file could not be found:{Environment.NewLine}{srcPath}{Environment.NewLine}{Environment.NewLine}{ex.Message}",
                "GarbeRen — RDO Converter",
                MessageBoxButton.OK,
                MessageBoxImage.Error);
        }
        catch (Autodesk.Revit.Exceptions.FileArgumentNotFoundException ex)
        {
            MessageBox.Show(
                $"The source file path is invalid:{Environment.NewLine}{srcPath}{Environment.NewLine}{Environment.NewLine}{ex.Message}",
                "GarbeRen — RDO Converter",
                MessageBoxButton.OK,
                MessageBoxImage.Error);
        }
        catch (Autodesk.Revit.Exceptions.FileAccessException ex)
        {
            MessageBox.Show(
                $"The source file could not be accessed (it may be locked or read-only):{Environment.NewLine}{srcPath}{Environment.NewLine}{Environment.NewLine}{ex.Message}",
                "GarbeRen — RDO Converter",
                MessageBoxButton.OK,
                MessageBoxImage.Error);
        }
        catch (Autodesk.Revit.Exceptions.InvalidOperationException ex)
        {
            MessageBox.Show(
                $"Revit could not open the source file (it may already be open in another session or is corrupt):{Environment.NewLine}{srcPath}{Environment.NewLine}{Environment.NewLine}{ex.Message}",
                "GarbeRen — RDO Converter",
                MessageBoxButton.OK,
                MessageBoxImage.Error);
        }
        catch (Exception ex)
        {
            MessageBox.Show(
                $"An unexpected error occurred while opening the source file:{Environment.NewLine}{srcPath}{Environment.NewLine}{Environment.NewLine}{ex.Message}",
                "GarbeRen — RDO Converter",
                MessageBoxButton.OK,
                MessageBoxImage.Error);
        }

        // Reached only after an open attempt failed and a message was shown.
        return null;
    }

    /// <summary>
    /// Returns the Revit Document for an ACC cloud model.
    /// Accepts host-opened documents (IsModelInCloud = true) and matches them by ModelGuid
    /// and ProjectGuid. If not already open, constructs a ModelPath via the cloud region/GUID
    /// overload of ModelPathUtils.ConvertCloudGUIDsToCloudPath() and opens it.
    /// </summary>
    /// <param name="uiapp">Active Revit UIApplication.</param>
    /// <param name="cloudSource">
    ///     The RdoCloudSourceItem to open; ProjectGuid and ModelGuid supply the identity.
    /// </param>
    /// <param name="needsClose">Set true when this call opened the document.</param>
    internal static Document RdoTryGetOrOpenCloudDocument(UIApplication uiapp,
                                                          RdoCloudSourceItem cloudSource,
                                                          ref bool needsClose)
    {
        Logger.LogDebug($"{nameof(RdoConverterHelpers)}.{nameof(RdoTryGetOrOpenCloudDocument)}");

        // Same contract as the local overload: true only when this call opened the model.
        needsClose = false;

        // --- Reuse any already-open cloud document whose GUIDs match ---
        foreach (Document doc in uiapp.Application.Documents)
        {
            if (doc == null || doc.IsFamilyDocument) continue;
            // Only cloud models have a cloud model path; local documents are skipped before asking
            // for one.
            if (!doc.IsModelInCloud) continue;

            try
            {
                // A document that cannot report its cloud path is logged and skipped, so one bad
                // entry does not stop the search.
                ModelPath openCloudPath = doc.GetCloudModelPath();
                string openModelGuid = openCloudPath.GetModelGUID().ToString();
                string openProjectGuid = openCloudPath.GetProjectGUID().ToString();
                // Both the model GUID and the project GUID must match, compared as
                // case-insensitive strings of the Guid values.
                if (string.Equals(openModelGuid, cloudSource.ModelGuid, StringComparison.OrdinalIgnoreCase) &&
                    string.Equals(openProjectGuid, cloudSource.ProjectGuid, StringComparison.OrdinalIgnoreCase))
                {
                    Logger.LogDebug($"RdoTryGetOrOpenCloudDocument: '{cloudSource.DisplayName}' already open — reusing.");
                    return doc;
                }
            }
            catch (Exception ex)
            {
                Logger.LogDebug($"{nameof(RdoConverterHelpers)}.{nameof(RdoTryGetOrOpenCloudDocument)}: GetCloudModelPath threw for '{doc.Title}' — {ex.Message}");
            }
        }

        // --- Open cloud model from the source's GUIDs ---
        try
        {
            // A malformed GUID string throws here and ends in the generic error message below.
            Guid projGuid = new Guid(cloudSource.ProjectGuid);
            Guid modelGuid = new Guid(cloudSource.ModelGuid);
            // The region is always the US region, so models stored in other regions are not
            // located by this path.
            ModelPath cloudModelPath = ModelPathUtils.ConvertCloudGUIDsToCloudPath(
                ModelPathUtils.CloudRegionUS,
                projGuid,
                modelGuid);

            // The callback is handed to Revit for the cloud open; its behaviour is defined in its
            // own class.
            var cloudCallback = new OpenFromCloudCallback();
            Document openedDoc = uiapp.Application.OpenDocumentFile(
                cloudModelPath, new OpenOptions(), cloudCallback);

            needsClose = true;
            Logger.LogDebug($"RdoTryGetOrOpenCloudDocument: Opened cloud model '{cloudSource.DisplayName}'.");
            return openedDoc;
        }
        catch (Autodesk.Revit.Exceptions.FileNotFoundException ex)
        {
            MessageBox.Show(
                $"The ACC cloud model '{cloudSource.DisplayName}' could not be found.{Environment.NewLine}{Environment.NewLine}{ex.Message}",
                "GarbeRen — RDO Converter",
                MessageBoxButton.OK,
                MessageBoxImage.Error);
        }
        catch (Autodesk.Revit.Exceptions.FileAccessException ex)
        {
            MessageBox.Show(
                $"The ACC cloud model '{cloudSource.DisplayName}' could not be accessed.{Environment.NewLine}{Environment.NewLine}{ex.Message}",
                "GarbeRen — RDO Converter",
                MessageBoxButton.OK,
                MessageBoxImage.Error);
        }
        catch (Autodesk.Revit.Exceptions.InvalidOperationException ex)
        {
            MessageBox.Show(
                $"Revit could not open the ACC cloud model '{cloudSource.DisplayName}'.{Environment.NewLine}{Environment.NewLine}{ex.Message}",
                "GarbeRen — RDO Converter",
                MessageBoxButton.OK,
                MessageBoxImage.Error);
        }
        catch (Exception ex)
        {
            MessageBox.Show(
                $"An unexpected error occurred while opening the ACC cloud model '{cloudSource.DisplayName}'.{Environment.NewLine}{Environment.NewLine}{ex.Message}",
                "GarbeRen — RDO Converter",
                MessageBoxButton.OK,
                MessageBoxImage.Error);
        }

        return null;
    }

    /// <summary>
    /// Closes the source document if RdoTryGetOrOpenDocument opened it.
    /// </summary>
    internal static void RdoCloseIfNeeded(Document srcDoc, bool needsClose)
    {
        Logger.LogDebug($"{nameof(RdoConverterHelpers)}.{nameof(RdoCloseIfNeeded)}");

        // Does nothing for reused documents or a null document, so it can be called on every path
        // after an open attempt.
        if (!needsClose || srcDoc == null) return;

        try
        {
            // Closes without saving, so changes made while processing are thrown away.
            srcDoc.Close(false);
        }
        catch (Exception ex)
        {
            // A failed close is only logged, so cleanup never stops the caller.
            Logger.LogWarning($"RdoCloseIfNeeded: Could not close document — {ex.Message}");
        }
    }
}
