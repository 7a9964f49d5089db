/*
 * Shows WPF dialogs and returns what the user chose. Show passes its arguments straight to the
 * standard MessageBox and returns its result. ShowConfirmation builds a small modal window in
 * code, with the message above a row holding a confirm button and a Cancel button, and blocks
 * until the user closes it. Each public method writes a debug log line first.
 */
using GarbeRen.Common.Interfaces;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Media;

namespace GarbeRen.Revit.Helpers
{
    /// <summary>
    /// Concrete implementation that shows real WPF message boxes.
    /// </summary>
    public class MessageBoxService : IMessageBoxService
    {
        public MessageBoxService()
        {
        }

        public MessageBoxResult Show(string messageBoxText, string caption, MessageBoxButton button, MessageBoxImage icon)
        {
            Logger.LogDebug($"{nameof(MessageBoxService)}.{nameof(Show)}");

            // The result comes straight from MessageBox.Show, so the options the caller can read
            // depend on the button set passed in.
            return MessageBox.Show(messageBoxText, caption, button, icon);
        }

        public bool ShowConfirmation(string messageBoxText, string caption, string confirmButtonText)
        {
            Logger.LogDebug($"{nameof(MessageBoxService)}.{nameof(ShowConfirmation)}");

            // SizeToContent makes the window fit the text and buttons, and MinWidth and MaxWidth
            // keep its width between 320 and 480. No owner is set, so the window is centred on the
            // screen.
            var dialog = new Window
            {
                Title = caption,
                SizeToContent = SizeToContent.WidthAndHeight,
                WindowStartupLocation = WindowStartupLocation.CenterScreen,
                ResizeMode = ResizeMode.NoResize,
                ShowInTaskbar = false,
                MinWidth = 320,
                MaxWidth = 480
            };

            // There are three rows: the message, a fixed 20-unit gap, and the buttons. The gap row
            // is left empty.
            var grid = new Grid { Margin = new Thickness(20) };
            grid.RowDefinitions.Add(new RowDefinition { Height = GridLength.Auto });
            grid.RowDefinitions.Add(new RowDefinition { Height = new GridLength(20) });
            grid.RowDefinitions.Add(new RowDefinition { Height = GridLength.Auto });

            // Long messages wrap at 400 units. With the 20-unit margin on each side, that fits
            // inside the window's 480 maximum.
            var textBlock = new TextBlock
            {
                Text = messageBoxText,
                TextWrapping = TextWrapping.Wrap,
                MaxWidth = 400
            };
            Grid.SetRow(textBlock, 0);
            grid.Children.Add(textBlock);

            var panel = new StackPanel
            {
                Orientation = Orientation.Horizontal,
                HorizontalAlignment = System.Windows.HorizontalAlignment.Right
            };
            // The button panel goes in row 2, below the gap, and is aligned to the right.
            Grid.SetRow(panel, 2);

            // IsDefault makes Enter press this button.
            var confirmButton = new System.Windows.Controls.Button
            {
                Content = confirmButtonText,
                MinWidth = 100,
                Margin = new Thickness(0, 0, 8, 0),
                Padding = new Thickness(12, 6, 12, 6),
                IsDefault = true,
                Foreground = new SolidColorBrush((Color)ColorConverter.ConvertFromString("#003399")),
                Background = new LinearGradientBrush
                {
                    StartPoint = new System.Windows.Point(0, 0),
                    EndPoint = new System.Windows.Point(0, 1),
                    GradientStops = new GradientStopCollection
                    {
                        new GradientStop((Color)ColorConverter.ConvertFromString("#D2E4FF"), 0),
                        new GradientStop((Color)ColorConverter.ConvertFromString("#BED5FF"), 0.5),
                        new GradientStop((Color)ColorConverter.ConvertFromString("#AAC6FF"), 1)
                    }
                }
            };
            // Setting DialogResult to true closes the modal window, and ShowDialog then returns
            // true.
            confirmButton.Click += (s, e) => dialog.DialogResult = true;
            panel.Children.Add(confirmButton);

            // IsCancel makes Escape or a click close the window with a false result, without a
            // handler.
            var cancelButton = new System.Windows.Controls.Button
            {
                Content = "Cancel",
                MinWidth = 75,
                Padding = new Thickness(12, 6, 12, 6),
                IsCancel = true
            };
            panel.Children.Add(cancelButton);

            grid.Children.Add(panel);
            dialog.Content = grid;

            // ShowDialog blocks until the window closes. Value unwraps its nullable result into
            // the bool returned to the caller.
            return dialog.ShowDialog().Value;
        }

    }
}
