/*
 * Runs QC analysis for the active document and keeps the view model current as it goes. It first
 * checks that a document and its GarbeRen XML file exist. It then detects scope box interactions
 * with a two-foot margin, merges them through the orchestrator, replaces the view model's item
 * list, and persists the merge. Progress moves through 5, 50, 80, 90, 95 and 100, and each step
 * pumps the WPF dispatcher so the panel can redraw while Revit's thread is busy. Every exit path
 * clears IsAnalyzing and sets ReAnalysisNote.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Windows;
using System.Windows.Threading;
using Autodesk.Revit.UI;
using GarbeRen.Common;
using GarbeRen.Common.Models;
using GarbeRen.Revit.QcOptionSets.Services;
using GarbeRen.Revit.QcOptionSets.ViewModels;

namespace GarbeRen.Revit;

/// <summary>
/// IExternalEventHandler for the QC Analyze button.
/// Orchestrates ScopeBoxInteractionService detection, then delegates to
/// QcAnalyzeOrchestrator for merge + persist, and updates the ViewModel.
/// Must run on Revit's main thread.
/// </summary>
public class QcAnalyzeHandler : IExternalEventHandler
{
    /// <summary>
    /// Must be assigned before the event fires, because every path, including the catch block,
    /// writes to it.
    /// </summary>
    public QcOptionSetsViewModel ViewModel;

    public QcAnalyzeHandler() { }

    public void Execute(UIApplication app)
    {
        Logger.LogDebug($"{nameof(QcAnalyzeHandler)}.{nameof(Execute)}");

        try
        {
            var doc = app.ActiveUIDocument?.Document;
            if (doc == null)
            {
                ViewModel.IsAnalyzing = false;
                ViewModel.ReAnalysisNote = "No active document.";
                // Pumps the dispatcher so the cleared flag and the note reach the panel before the
                // early return.
                DoEvents();
                return;
            }

            string lspecFile = GarbeRenDefaults.GetGarbeRenXML(doc);
            // An empty path and a path to a missing file are both treated as no GarbeRen file.
            if (string.IsNullOrEmpty(lspecFile) || !System.IO.File.Exists(lspecFile))
            {
                Logger.LogWarning($"{nameof(QcAnalyzeHandler)}: .lspec file not found");
                ViewModel.messageBoxService.Show(
                    "GarbeRen XML file not found. Please verify the project settings are configured correctly.",
                    "GarbeRen",
                    MessageBoxButton.OK,
                    MessageBoxImage.Warning);
                ViewModel.IsAnalyzing = false;
                ViewModel.ReAnalysisNote = "GarbeRen XML file not found.";
                DoEvents();
                return;
            }

            // Reset progress
            UpdateUI(5);

            // Detect interactions
            double marginFeet = 2.0;
            var detection = ScopeBoxInteractionService.DetectInteractions(doc, marginFeet);
            UpdateUI(50);

            var mergeResult = QcAnalyzeOrchestrator.RunAnalyze(detection, lspecFile, ViewModel.dataService);
            UpdateUI(80);

            // Items are displayed before they are saved, so the list reflects the merge even when
            // saving fails. The warning below tells the user that the display may differ from the
            // file on disk.
            RefreshViewModelItems(mergeResult.AllItems);

            var persistResult = QcAnalyzeOrchestrator.PersistMergeResult(mergeResult, ViewModel.dataService);
            // Save failures produce a warning with a count, for example 2 of 7, but the run
            // continues and the results stay on screen.
            if (persistResult.HasFailures)
            {
                ViewModel.messageBoxService.Show(
                    $"{persistResult.FailedItems.Count} of {persistResult.TotalCount} " +
                    "QC option set(s) could not be saved to the GarbeRen file. The results shown " +
                    "may not match what is on disk.\r\n\r\n" +
                    "Please verify the file is not read-only or locked by another process, " +
                    "then run Analyze again to retry.",
                    "GarbeRen",
                    MessageBoxButton.OK,
                    MessageBoxImage.Warning);
            }
            UpdateUI(90);

            // Shown only when the merge neither added nor preserved any set. The run still
            // finishes with its summary note.
            if (mergeResult.NewCount == 0 && mergeResult.PreservedCount == 0)
            {
                ViewModel.messageBoxService.Show(
                    "QC Analyze completed but found no new option sets to review. " +
                    "This can mean there are no scope box conditions to analyze yet, " +
                    "or that every possible combination is already covered.",
                    "GarbeRen",
                    MessageBoxButton.OK,
                    MessageBoxImage.Information);
            }
            UpdateUI(95);

            ViewModel.ReAnalysisNote = QcAnalyzeOrchestrator.BuildSummaryNote(mergeResult);

            ViewModel.IsAnalyzing = false;
            // Follows the merged item count, so an analysis that yields zero items reports no
            // data.
            ViewModel.HasQcData = mergeResult.AllItems.Count > 0;
            UpdateUI(100);
        }
        catch (Exception ex)
        {
            Exception ex2 = ex;
            Logger.LogCritical($"Error in {nameof(QcAnalyzeHandler)}.{nameof(Execute)}", ex2);
            ViewModel.IsAnalyzing = false;
            // Cleared even if RefreshViewModelItems had already filled the list before the
            // exception.
            ViewModel.HasQcData = false;
            ViewModel.ReAnalysisNote = $"Analysis failed: {ex2.Message}";
            DoEvents();
        }
    }

    /// <summary>
    /// Clears and refills the existing collection in place, so anything bound to QcOptionSetItems
    /// keeps the same instance.
    /// </summary>
    private void RefreshViewModelItems(IEnumerable<QcOptionSetItem> items)
    {
        ViewModel.QcOptionSetItems.Clear();
        foreach (var item in items)
        {
            ViewModel.QcOptionSetItems.Add(item);
        }
    }

    private void UpdateUI(int progress)
    {
        ViewModel.AnalyzeProgress = progress;
        DoEvents();
    }

    /// <summary>
    /// Invoking an empty action at Background priority blocks until the dispatcher has processed
    /// queued work of higher priority, such as rendering. This lets bindings update in the middle
    /// of the run. When there is no current WPF Application it does nothing, and pump failures are
    /// logged at info level and ignored.
    /// </summary>
    private static void DoEvents()
    {
        Logger.LogDebug($"{nameof(QcAnalyzeHandler)}.{nameof(DoEvents)}");
        try
        {
            Application.Current?.Dispatcher?.Invoke((Action)(() => { }), DispatcherPriority.Background);
        }
        catch (Exception ex)
        {
            Exception ex2 = ex;
            Logger.LogInfo($"{nameof(QcAnalyzeHandler)}.{nameof(DoEvents)}: dispatcher pump failed - {ex2.Message}");
        }
    }

    public string GetName() => null;
}
