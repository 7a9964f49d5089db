using Microsoft.VisualBasic.CompilerServices;
using System;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Media;
using System.Windows.Threading;
using Color = System.Windows.Media.Color;

namespace GarbeRen.Revit.RDO_Converter
{

    /// <summary>
    /// Non-modal progress window shown while the RDO conversion runs.
    /// Two rows: overall (options processed vs. total) and per-option step progress.
    /// Uses DoEvents (a background-priority Dispatcher invoke) after each update to keep
    /// the UI live without returning control to the caller.
    /// </summary>
    public class RdoProgressWindow : Window
    {
        /// <summary>
        /// Number of per-option steps: the step bar's maximum and SetStep's clamp.
        /// </summary>
        public const int StepCount = 6;

        private readonly ProgressBar _overallBar;
        private readonly ProgressBar _stepBar;
        private readonly TextBlock _optionLabel;
        private readonly TextBlock _stepLabel;
        private readonly TextBlock _overallCountLabel;
        /// <summary>
        /// Total as passed in, used unclamped in the count labels; only the overall bar's maximum
        /// is raised to at least 1.
        /// </summary>
        private readonly int _total;

        public RdoProgressWindow(int totalOptions)
        {
            Logger.LogDebug($"RdoProgressWindow.RdoProgressWindow");
            _total = totalOptions;

            Title = "GarbeRen - RDO Converter";
            Width = 480;
            Height = 210;
            ResizeMode = ResizeMode.NoResize;
            WindowStartupLocation = WindowStartupLocation.CenterScreen;
            // Kept above other windows so it stays visible while the host application is busy and
            // not repainting.
            Topmost = true;
            ShowInTaskbar = false;

            StackPanel stack = new StackPanel();
            stack.Margin = new Thickness(20.0, 16.0, 20.0, 16.0);
            stack.Orientation = Orientation.Vertical;
            _optionLabel = new TextBlock
            {
                FontWeight = FontWeights.SemiBold,
                FontSize = 13.0,
                TextTrimming = TextTrimming.CharacterEllipsis,
                Text = "Starting…"
            };
            _optionLabel.Margin = new Thickness(0.0, 0.0, 0.0, 10.0);
            stack.Children.Add(_optionLabel);

            TextBlock label1 = new TextBlock();
            label1.Text = "Overall";
            label1.FontSize = 10.0;
            label1.Foreground = new SolidColorBrush(Color.FromRgb(100, 100, 100));
            label1.Margin = new Thickness(0.0, 0.0, 0.0, 3.0);
            stack.Children.Add(label1);

            _overallBar = new ProgressBar();
            _overallBar.Minimum = 0.0;
            _overallBar.Maximum = Math.Max(totalOptions, 1);
            _overallBar.Value = 0.0;
            _overallBar.Height = 14.0;
            _overallBar.Margin = new Thickness(0.0, 0.0, 0.0, 4.0);
            stack.Children.Add(_overallBar);

            _overallCountLabel = new TextBlock
            {
                FontSize = 10.0,
                Foreground = new SolidColorBrush(Color.FromRgb(120, 120, 120)),
                Text = string.Format("0 of {0} options", totalOptions)
            };
            _overallCountLabel.Margin = new Thickness(0.0, 0.0, 0.0, 12.0);
            stack.Children.Add(_overallCountLabel);

            _stepLabel = new TextBlock
            {
                FontSize = 10.0,
                Foreground = new SolidColorBrush(Color.FromRgb(100, 100, 100)),
                TextTrimming = TextTrimming.CharacterEllipsis,
                Text = ""
            };
            _stepLabel.Margin = new Thickness(0.0, 0.0, 0.0, 3.0);
            stack.Children.Add(_stepLabel);

            _stepBar = new ProgressBar();
            _stepBar.Minimum = 0.0;
            _stepBar.Maximum = StepCount;
            _stepBar.Value = 0.0;
            _stepBar.Height = 14.0;
            stack.Children.Add(_stepBar);

            this.Content = stack;
        }
        /// <summary>
        /// Updates the option name and resets the step bar/label for a new option.
        /// optionNumber is the 1-based index of the option being started.
        /// </summary>
        public void SetOption(string optionName, int optionNumber)
        {
            Logger.LogDebug($"RdoProgressWindow.SetOption");
            _optionLabel.Text = optionName;
            // The option being started is not done yet, so completed is optionNumber - 1. For
            // example, starting option 3 shows 2. An optionNumber of 0 or below shows 0, and
            // checked throws on int.MinValue.
            int completed = Math.Max(0, checked(optionNumber - 1));
            _overallBar.Value = completed;
            _overallCountLabel.Text = $"{completed} of {_total} options complete";
            _stepBar.Value = 0.0;
            _stepLabel.Text = "";
            DoEvents();
        }

        /// <summary>
        /// Immediately marks the current option as fully processed in both the
        /// overall bar and the per-option step bar. Call this right after the
        /// operation finishes so both bars reflect completion before results
        /// are shown to the user.
        /// </summary>
        public void CompleteOption(int optionNumber)
        {
            Logger.LogDebug($"RdoProgressWindow.CompleteOption");
            _overallBar.Value = Math.Min(optionNumber, _total);
            _overallCountLabel.Text = $"{Math.Min(optionNumber, _total)} of {_total} options complete";
            _stepBar.Value = StepCount;
            DoEvents();
        }

        /// <summary>Updates the per-option step label and bar. stepNumber is 1-based.</summary>
        public void SetStep(string stepText, int stepNumber)
        {
            Logger.LogDebug($"RdoProgressWindow.SetStep");
            _stepLabel.Text = stepText;
            _stepBar.Value = Math.Min(stepNumber, StepCount);
            DoEvents();
        }

        /// <summary>
        /// For processing without a step breakdown: starts the option and shows
        /// a single status line beneath it.
        /// </summary>
        public void SetProgress(string optionName, string stepText, int optionNumber)
        {
            Logger.LogDebug($"RdoProgressWindow.SetProgress");
            // SetOption clears the step label and bar first, so the status text must be written
            // after it or it is wiped.
            SetOption(optionName, optionNumber);
            _stepLabel.Text = stepText;
            DoEvents();
        }

        public void CloseWindow()
        {
            Logger.LogDebug($"RdoProgressWindow.CloseWindow");
            // Forces both bars to full before closing so the last frame shows completion even if
            // CompleteOption was never called. Failures are logged rather than thrown so closing
            // never aborts the caller.
            try
            {
                _overallBar.Value = _total;
                _overallCountLabel.Text = $"{_total} of {_total} options complete";
                _stepBar.Value = StepCount;
                DoEvents();
                Close();
            }
            catch (Exception ex)
            {
                ProjectData.SetProjectError(ex);
                Logger.LogInfo($"RdoProgressWindow.CloseWindow: failed - {ex.Message}");
                ProjectData.ClearProjectError();
            }
        }

        /// <summary>
        /// Invokes an empty action at background priority so pending renders of the WPF progress window are processed.
        /// </summary>
        private static void DoEvents()
        {
            Logger.LogDebug($"RdoProgressWindow.DoEvents");
            try
            {
                Application current = Application.Current;
                // Without an Application or dispatcher there is nothing to pump, so updates simply
                // wait for the next natural render.
                if (((current != null) ? current.Dispatcher : null) == null)
                    return;
                // A synchronous Invoke at Background priority returns only after higher-priority
                // dispatcher work, including layout and render, has run. That is what lets the
                // bars repaint during a long synchronous operation on the UI thread.
                current.Dispatcher.Invoke(DispatcherPriority.Background, (Action)(() => { }));
            }
            catch (Exception ex)
            {
                ProjectData.SetProjectError(ex);
                Logger.LogInfo($"RdoProgressWindow.DoEvents: dispatcher pump failed - {ex.Message}");
                ProjectData.ClearProjectError();
            }
        }
    }
}
