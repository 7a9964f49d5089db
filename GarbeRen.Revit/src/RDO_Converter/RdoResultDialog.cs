/*
 * Shows the results of a conversion as plain text in a resizable window. The constructor puts a
 * read-only, wrapped, monospaced text box and a Close button into a two-row grid. The text comes
 * from the static BuildReport, which writes one block per result. Because BuildReport is internal
 * and static, the report text can be built without opening the window.
 */
using System;
using System.Collections.Generic;
using System.Text;
using System.Windows;
using System.Windows.Controls;
using Grid = System.Windows.Controls.Grid;
using TextBox = System.Windows.Controls.TextBox;

namespace GarbeRen.Revit.RDO_Converter
{
    /// <summary>
    /// Shows the outcome of an RDO conversion, one block per converted design option: success or
    /// the fatal error, what was copied, grouped and cleaned up, and any warnings.
    /// </summary>
    public class RdoResultDialog : Window
    {
        public RdoResultDialog(List<RdoConvertResult> results)
        {
            Logger.LogDebug($"RdoResultDialog.RdoResultDialog");
            Title = "GarbeRen - RDO Converter Results";
            Width = 640.0;
            Height = 480.0;
            WindowStartupLocation = WindowStartupLocation.CenterScreen;
            ResizeMode = ResizeMode.CanResize;

            Grid root = new Grid { Margin = new Thickness(12.0) };
            // The star row gives the report all the height the auto-sized button row leaves over.
            // Longer text scrolls inside the text box.
            root.RowDefinitions.Add(new RowDefinition { Height = new GridLength(1.0, GridUnitType.Star) });
            root.RowDefinitions.Add(new RowDefinition { Height = GridLength.Auto });

            TextBox report = new TextBox
            {
                Text = BuildReport(results),
                IsReadOnly = true,
                TextWrapping = TextWrapping.Wrap,
                VerticalScrollBarVisibility = ScrollBarVisibility.Auto,
                FontFamily = new System.Windows.Media.FontFamily("Consolas")
            };
            Grid.SetRow(report, 0);
            root.Children.Add(report);

            // IsCancel and IsDefault are both set, so Escape and Enter both close the window.
            Button closeBtn = new Button { Content = "Close", Width = 80.0, Margin = new Thickness(0, 8, 0, 0), HorizontalAlignment = HorizontalAlignment.Right, IsCancel = true, IsDefault = true };
            closeBtn.Click += (s, e) => Close();
            Grid.SetRow(closeBtn, 1);
            root.Children.Add(closeBtn);

            Content = root;
        }

        /// <summary>The report text, one block per result in the given order.</summary>
        internal static string BuildReport(List<RdoConvertResult> results)
        {
            var sb = new StringBuilder();
            foreach (var r in results)
            {
                // A null or empty set name shows the option name alone. Otherwise the line reads
                // "Set : Option".
                string name = string.IsNullOrEmpty(r.SetName) ? r.OptionName : r.SetName + " : " + r.OptionName;
                // Already converted wins over failure, and failure wins over partial issues. For
                // example, AlreadyConverted true with IsSuccess false gives "already converted"
                // and shows no error.
                string state = r.AlreadyConverted ? "already converted"
                    : !r.IsSuccess ? "FAILED - " + r.FatalError
                    : r.HasPartialIssues ? "converted with issues" : "converted";
                sb.AppendLine(name + " - " + state);
                // Already-converted results skip the detail lines. Their warnings and cleanup
                // errors below are still listed.
                if (!r.AlreadyConverted)
                {
                    sb.AppendLine($"  Scope box: {(r.ScopeBoxCreated ? "created" : "not created")}{(r.ScopeBoxUndersized ? " (undersized)" : "")}{(string.IsNullOrEmpty(r.ScopeBoxFailureMsg) ? "" : " - " + r.ScopeBoxFailureMsg)}");
                    sb.AppendLine($"  Model elements: {r.ModelElementsCopied} of {r.ModelElementsAttempted} copied, {r.ModelElementsFailed} failed");
                    foreach (var f in r.ModelElementFailures) sb.AppendLine($"    {f.Id} {f.Category}");
                    sb.AppendLine($"  Views: {r.ViewsGrouped} of {r.ViewsAttempted} grouped, {r.ViewsSkipped} skipped");
                    if (r.DeleteAttempted) sb.AppendLine($"  Source elements: {(r.DeleteSucceeded ? r.DeletedElementCount + " deleted" : "not deleted - " + r.DeleteFailureMsg)}");
                    if (r.DeleteOptionAttempted) sb.AppendLine($"  Design option: {(r.DeleteOptionSucceeded ? "deleted" : "not deleted - " + r.DeleteOptionFailureMsg)}");
                    // A zero or negative time prints no line. The hh part holds only 0 to 23
                    // hours, so 90 seconds prints 00:01:30 and 25 hours prints 01:00:00.
                    if (r.ElapsedTime > TimeSpan.Zero) sb.AppendLine($"  Time: {r.ElapsedTime:hh\\:mm\\:ss}");
                }
                foreach (var w in r.Warnings) sb.AppendLine("  Warning: " + w);
                foreach (var c in r.CleanupErrors) sb.AppendLine("  Cleanup: " + c);
                sb.AppendLine();
            }
            // An empty result list gives an empty string, so the text box stays blank.
            return sb.ToString();
        }
    }
}
