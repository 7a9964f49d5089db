/*
 * Finds a source model for conversion, either by file path or by cloud project and model GUIDs. An
 * open document that matches is reused; otherwise the model is opened. needsClose tells the caller
 * whether the document was opened here, and the caller passes that flag to RdoCloseIfNeeded once
 * done. Failures while opening are shown in a message box and return null instead of throwing, so
 * callers must check for null. A duplicate type handler that keeps destination types sits
 * alongside for copy operations.
 */
using System;
using System.IO;
using System.Windows;

using Autodesk.Revit.DB;
using Autodesk.Revit.Exceptions;
using Autodesk.Revit.UI;

using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;

namespace GarbeRen.Revit
{
  internal static class RdoConverterHelpers
  {
    #region Document open/close helpers

    /// <summary>
    /// Returns the already open document whose path matches srcPath, or opens it
    /// detached (preserving worksets). On failure a message is shown and null is returned.
    /// </summary>
    internal static Document RdoTryGetOrOpenDocument(
      UIApplication uiapp, string srcPath, ref bool needsClose)
    {
      Logger.LogDebug($"{nameof(RdoConverterHelpers)}."
        + $"{nameof(RdoTryGetOrOpenDocument)}");

      // Reset first, so a reused document or a failed open leaves the flag false. A document that
      // was already open must not be closed by the caller.
      needsClose = false;

      // Check open documents first (serves all cases)
      foreach (Document doc in uiapp.Application.Documents)
      {
        if (doc is null || doc.IsFamilyDocument) continue;
        // The comparison is ordinal and ignores case on the full PathName. "C:\A\b.rvt" matches
        // "c:\a\B.rvt", but a relative or differently written path does not.
        if (string.Equals(doc.PathName, srcPath,
            StringComparison.OrdinalIgnoreCase))
        {
          Logger.LogDebug($"RdoTryGetOrOpenDocument: "
            + $"'{Path.GetFileName(srcPath)}' already open — reusing.");
          return doc;
        }
      }

      // Open detached, preserving worksets.
      try
      {
        var userVisiblePath =
          ModelPathUtils.ConvertUserVisiblePathToModelPath(srcPath);

        // Detaching keeps the opened copy from being tied to its central model while keeping its
        // worksets.
        var openOptions = new OpenOptions
        {
          DetachFromCentralOption = DetachFromCentralOption.DetachAndPreserveWorksets
        };

        var uiDoc = uiapp.Application.OpenDocumentFile(
          userVisiblePath,
          openOptions);

        // Set only after OpenDocumentFile returns, so any exception leaves the flag false.
        needsClose = true;   // We opened it — caller is responsible for closing.

        Logger.LogDebug($"RdoTryGetOrOpenDocument: Opened "
          + $"'{Path.GetFileName(srcPath)}' detached.");

        return uiDoc;
      }
      catch (Autodesk.Revit.Exceptions.FileNotFoundException mfe)
      {
        MessageBox.Show(
          "The source file could not be found:" + Environment.NewLine
            + srcPath + Environment.NewLine + Environment.NewLine
            + mfe.Message,
          "GarbeRen — RDO Converter",
          MessageBoxButton.OK, MessageBoxImage.Error);
        // null! silences the nullable warning, but callers still receive null.
        return null!;
      }
      catch (FileArgumentNotFoundException ae)
      {
        MessageBox.Show(
          "The source file path is invalid:" + Environment.NewLine
            + srcPath + Environment.NewLine + Environment.NewLine
            + ae.Message,
          "GarbeRen — RDO Converter",
          MessageBoxButton.OK, MessageBoxImage.Error);
        return null!;
      }
      catch (FileAccessException fae)
      {
        MessageBox.Show(
          "The source file could not be accessed (it may be locked or read-only):"
            + Environment.NewLine + srcPath + Environment.NewLine
            + Environment.NewLine + fae.Message,
          "GarbeRen — RDO Converter",
          MessageBoxButton.OK, MessageBoxImage.Error);
        return null!;
      }
      catch (Autodesk.Revit.Exceptions.InvalidOperationException ioe)
      {
        MessageBox.Show(
          "Revit could not open the source file (it may already be open in another session or is corrupt):"
            + Environment.NewLine + srcPath + Environment.NewLine
            + Environment.NewLine + ioe.Message,
          "GarbeRen — RDO Converter",
          MessageBoxButton.OK, MessageBoxImage.Error);
        return null!;
      }
      catch (Exception ex)
      {
        MessageBox.Show(
          "An unexpected error occurred while opening the source file:"
            + Environment.NewLine + srcPath + Environment.NewLine
            + Environment.NewLine + ex.Message,
          "GarbeRen — RDO Converter",
          MessageBoxButton.OK, MessageBoxImage.Error);
        return null!;
      }
    }

    /// <summary>
    /// Returns an already open cloud model whose project and model GUIDs match
    /// cloudSource, or opens it from the cloud (US region). On failure a message
    /// is shown and null is returned.
    /// </summary>
    internal static Document RdoTryGetOrOpenCloudDocument(
      UIApplication uiapp, RdoCloudSourceItem cloudSource, ref bool needsClose)
    {
      Logger.LogDebug($"{nameof(RdoConverterHelpers)}."
        + $"{nameof(RdoTryGetOrOpenCloudDocument)}");

      needsClose = false;

      // ── Pass 1: scan open cloud documents and match by GUIDs ──
      foreach (Document doc in uiapp.Application.Documents)
      {
        if (doc is null || doc.IsFamilyDocument) continue;
        // Non-cloud documents are skipped before GetCloudModelPath is called on them.
        if (!doc.IsModelInCloud) continue;

        try
        {
          var docModelPath = doc.GetCloudModelPath();
          // Guid.ToString() gives the hyphenated form without braces. A GUID stored with braces
          // never matches here, yet new Guid below still parses it, so an already open model would
          // be opened again.
          if (string.Equals(docModelPath.GetModelGUID().ToString(),
                            cloudSource.ModelGuid,
                            StringComparison.OrdinalIgnoreCase) &&
              string.Equals(docModelPath.GetProjectGUID().ToString(),
                            cloudSource.ProjectGuid,
                            StringComparison.OrdinalIgnoreCase))
          {
            Logger.LogDebug(
              $"RdoTryGetOrOpenCloudDocument: '{cloudSource.DisplayName}' already open — reusing.");
            return doc;
          }
        }
        catch (Exception cmpEx)
        {
          // Each document is guarded on its own, so one failure is logged and the scan moves on.
          Logger.LogDebug(
            $"{nameof(RdoConverterHelpers)}.{nameof(RdoTryGetOrOpenCloudDocument)}: "
            + $"GetCloudModelPath threw for '{doc.Title}' — {cmpEx.Message}");
        }
      }

      // ── Pass 2: open via ModelPathUtils.ConvertCloudGUIDsToCloudPath ──
      // Construct the cloud ModelPath from the project and model GUIDs.
      try
      {
        // A malformed or null GUID string throws here. The general Exception handler catches it
        // and shows it.
        var projectGuid = new Guid(cloudSource.ProjectGuid);
        var modelGuid = new Guid(cloudSource.ModelGuid);
        // The region is always CloudRegionUS, whatever cloudSource holds.
        var modelPath = ModelPathUtils.ConvertCloudGUIDsToCloudPath(
                          ModelPathUtils.CloudRegionUS, projectGuid, modelGuid);

        var callback = new OpenFromCloudCallback();
        // Uses default OpenOptions, with no detach setting, unlike the path-based open.
        var uiDoc = uiapp.Application.OpenDocumentFile(
                      modelPath,
                      new OpenOptions(),
                      callback);

        needsClose = true;

        Logger.LogDebug(
          $"RdoTryGetOrOpenCloudDocument: Opened cloud model '{cloudSource.DisplayName}'.");

        return uiDoc;
      }
      catch (Autodesk.Revit.Exceptions.FileNotFoundException mfe)
      {
        MessageBox.Show(
          $"The ACC cloud model '{cloudSource.DisplayName}' could not be found.{Environment.NewLine}{Environment.NewLine}" +
          mfe.Message,
          "GarbeRen — RDO Converter",
          MessageBoxButton.OK, MessageBoxImage.Error);
        return null!;
      }
      catch (FileAccessException fae)
      {
        MessageBox.Show(
          $"The ACC cloud model '{cloudSource.DisplayName}' could not be accessed.{Environment.NewLine}{Environment.NewLine}" +
          fae.Message,
          "GarbeRen — RDO Converter",
          MessageBoxButton.OK, MessageBoxImage.Error);
        return null!;
      }
      catch (Autodesk.Revit.Exceptions.InvalidOperationException ioe)
      {
        MessageBox.Show(
          $"Revit could not open the ACC cloud model '{cloudSource.DisplayName}'.{Environment.NewLine}{Environment.NewLine}" +
          ioe.Message,
          "GarbeRen — RDO Converter",
          MessageBoxButton.OK, MessageBoxImage.Error);
        return null!;
      }
      catch (Exception ex)
      {
        MessageBox.Show(
          $"An unexpected error occurred while opening the ACC cloud model '{cloudSource.DisplayName}'.{Environment.NewLine}{Environment.NewLine}" +
          ex.Message,
          "GarbeRen — RDO Converter",
          MessageBoxButton.OK, MessageBoxImage.Error);
        return null!;
      }
    }

    /// <summary>
    /// Closes the document if we opened it (needsClose = true).
    /// </summary>
    internal static void RdoCloseIfNeeded(Document srcDoc, bool needsClose)
    {
      Logger.LogDebug($"{nameof(RdoConverterHelpers)}."
        + $"{nameof(RdoCloseIfNeeded)}");

      // The early return lets callers call this after either get-or-open method, whether the
      // document was reused or the open failed.
      if (!needsClose || srcDoc is null) return;

      try
      {
        // false closes without saving, so changes made to the opened copy are discarded. A failure
        // is logged as a warning and not rethrown.
        srcDoc.Close(false);
      }
      catch (Exception ex)
      {
        Logger.LogWarning(
          $"RdoCloseIfNeeded: Could not close document — {ex.Message}");
      }
    }

    #endregion Document open/close helpers
  }

  #region Duplicate Type Handler

  /// <summary>
  /// Uses destination (existing) types when duplicate type names are found.
  /// </summary>
  class RdoUseDestinationTypesHandler : IDuplicateTypeNamesHandler
  {
    /// <summary>
    /// Ignores args and always returns UseDestinationTypes.
    /// </summary>
    public DuplicateTypeAction OnDuplicateTypeNamesFound(
      DuplicateTypeNamesHandlerArgs args)
    {
      Logger.LogDebug($"{nameof(RdoUseDestinationTypesHandler)}."
        + $"{nameof(OnDuplicateTypeNamesFound)}");

      return DuplicateTypeAction.UseDestinationTypes;
    }
  }

  #endregion Duplicate Type Handler
}
