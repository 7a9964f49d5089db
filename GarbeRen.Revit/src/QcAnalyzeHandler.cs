using Autodesk.Revit.UI;
using Microsoft.VisualBasic.CompilerServices;
using System;
using System.Collections.Generic;
using System.IO;
using System.Windows;
using System.Windows.Threading;
using GarbeRen.Revit.QcOptionSets.Services;
using GarbeRen.Common.Models;
using GarbeRen.Revit.QcOptionSets.ViewModels;

namespace GarbeRen.Revit;

/// <summary>
/// Runs QC option-set analysis on the Revit thread. It reports progress 5, 50, 80, 90, 95 and 100,
/// and pumps the dispatcher so the banner repaints between steps.
/// </summary>
public class QcAnalyzeHandler : IExternalEventHandler
{
    public QcOptionSetsViewModel ViewModel;

    public void Execute(UIApplication app)
    {
        Logger.LogDebug($"{"QcAnalyzeHandler"}.{"Execute"}", null);

        try
        {
            var doc = app.ActiveUIDocument?.Document;
            // Every exit path clears IsAnalyzing and pumps the dispatcher, so the analyzing banner
            // never stays open.
            if ((object)doc == null)
            {
                ViewModel.IsAnalyzing = false;
                ViewModel.ReAnalysisNote = "No active document.";
                DoEvents();
                return;
            }

            var xmlPath = GarbeRenDefaults.GetGarbeRenXML(doc);
            // Covers both an empty path and a path whose file does not exist.
            if (string.IsNullOrEmpty(xmlPath) || !File.Exists(xmlPath))
            {
                Logger.LogWarning($"{"QcAnalyzeHandler"}: .lspec file not found");

                ViewModel.messageBoxService.Show(
                    "GarbeRen XML file not found. Please verify the project settings are configured correctly.",
                    "GarbeRen", MessageBoxButton.OK, MessageBoxImage.Warning);
                ViewModel.IsAnalyzing = false;
                ViewModel.ReAnalysisNote = "GarbeRen XML file not found.";
                DoEvents();
                return;
            }

            // Step 1: Detect interactions against current scope boxes and elements
            UpdateUI(5);
            var detection = ScopeBoxInteractionService.DetectInteractions(doc, 2d);
            UpdateUI(50);

            // Run the analysis and merge with existing items
            var mergeResult = QcAnalyzeOrchestrator.RunAnalyze(detection, xmlPath, ViewModel.dataService);
            UpdateUI(80);

            // Update ViewModel on UI thread
            RefreshViewModelItems(mergeResult.AllItems);
            var persistResult = QcAnalyzeOrchestrator.PersistMergeResult(mergeResult, ViewModel.dataService);

            // Warn the user when some option sets could not be saved
            if (persistResult.HasFailures)
            {
                ViewModel.messageBoxService.Show(
                      $"{persistResult.FailedItems.Count} of "
                    + $"{persistResult.TotalCount} QC option set(s) could not "
                    + "be saved to the GarbeRen file. The results shown may "
                    + "not match what is on disk.\r\n\r\n"
                    + "Please verify the file is not read-only or locked by "
                    + "another process, then run Analyze again to retry.",
                    "GarbeRen", MessageBoxButton.OK, MessageBoxImage.Warning);
            }
            UpdateUI(90);

            // Show notice if no new option sets were found
            if (mergeResult.NewCount == 0 && mergeResult.PreservedCount == 0)
            {
                ViewModel.messageBoxService.Show(
                    "QC Analyze completed but found no new option sets to review. "
                    + "This can mean there are no scope box conditions to analyze yet, "
                    + "or that every possible combination is already covered.",
                    "GarbeRen", MessageBoxButton.OK, MessageBoxImage.Information);
            }
            UpdateUI(95);

            // Check 3: Build the collapsed banner with summary note
            ViewModel.ReAnalysisNote = QcAnalyzeOrchestrator.BuildSummaryNote(mergeResult);

            // Analysis complete — collapse the banner and reveal the populated DataGrid
            ViewModel.IsAnalyzing = false;
            // The DataGrid shows only when the merge produced at least one item.
            ViewModel.HasQcData = mergeResult.AllItems.Count > 0;
            UpdateUI(100);
        }
        catch (Exception ex)
        {
            ProjectData.SetProjectError(ex);
            var ex2 = ex;
            Logger.LogCritical($"Error in {"QcAnalyzeHandler"}.{"Execute"}", ex2);

            // On failure, collapse the banner and treat HasQcData as false (no data),
            // so the user sees the empty-state placeholder rather than an empty DataGrid.
            ViewModel.IsAnalyzing = false;
            ViewModel.HasQcData = false;
            ViewModel.ReAnalysisNote = $"Analysis failed: {ex2.Message}";
            DoEvents();
            ProjectData.ClearProjectError();
        }
    }

    #region Helpers

    /// <summary>
    /// Clears ViewModel.QcOptionSetItems and re-populates it with the merged items.
    /// </summary>
    private void RefreshViewModelItems(IEnumerable<QcOptionSetItem> items)
    {
        // Existing items are discarded; the merge result is the complete list.
        ViewModel.QcOptionSetItems.Clear();
        foreach (var item in items)
            ViewModel.QcOptionSetItems.Add(item);
    }

    /// <summary>Updates the progress bar value and pumps the dispatcher.</summary>
    private void UpdateUI(int progress)
    {
        ViewModel.AnalyzeProgress = progress;
        DoEvents();
    }

    /// <summary>
    /// Pumps the WPF dispatcher to allow UI updates during long-running operations.
    /// </summary>
    private static void DoEvents()
    {
        Logger.LogDebug($"{"QcAnalyzeHandler"}.{"DoEvents"}", null);
        try
        {
            var application = Application.Current;
            // Invoking an empty action at Background priority returns only after higher-priority
            // work, such as rendering and input, has run. A null Application or Dispatcher skips
            // the pump.
            application?.Dispatcher?.Invoke(DispatcherPriority.Background, new Action(() => { }));
        }
        catch (Exception ex)
        {
            ProjectData.SetProjectError(ex);
            var ex2 = ex;
            // Pump failures are logged at info level and swallowed, so progress reporting never
            // aborts the analysis.
            Logger.LogInfo($"{"QcAnalyzeHandler"}.{"DoEvents"}: " + $"dispatcher pump failed - {ex2.Message}");
            ProjectData.ClearProjectError();
        }
    }
    #endregion

    public string GetName()
    {
        return null;
    }
}
