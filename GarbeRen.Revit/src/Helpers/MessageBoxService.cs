/*
 * Shows dialogs through IMessageBoxService and logs a debug trace before each. Show hands the
 * request to the standard WPF MessageBox. ShowConfirmation builds a modal window in code, with a
 * wrapped message, a spacer row, and a confirm/cancel button pair, then blocks until the window
 * closes. No state is kept between calls, and each confirmation builds a new window.
 */
using System.Windows;
using System.Windows.Controls;
using System.Windows.Media;
using GarbeRen.Revit.Helpers;
using Color = System.Windows.Media.Color;
using GarbeRen.Common.Interfaces;

namespace GarbeRen.Revit.Helpers
{
    /// <summary>
    /// WPF implementation of IMessageBoxService
    /// </summary>
    public class MessageBoxService : IMessageBoxService
    {
        public MessageBoxService()
        {
        }

        /// <summary>
        /// Shows a message box with the specified message, title, button configuration, and icon
        /// </summary>
        public MessageBoxResult Show(string messageBoxText, string caption, MessageBoxButton button, MessageBoxImage icon)
        {
            Logger.LogDebug($"{nameof(MessageBoxService)}.{nameof(Show)}");
            // Blocks until the user picks a button and returns which one was chosen.
            return MessageBox.Show(messageBoxText, caption, button, icon);
        }

        /// <summary>
        /// Shows a custom confirmation dialog with a custom confirmation button text
        /// </summary>
        public bool ShowConfirmation(string messageBoxText, string caption, string confirmButtonText)
        {
            Logger.LogDebug($"{nameof(MessageBoxService)}.{nameof(ShowConfirmation)}");

            // Create a custom dialog window
            var customDialog = new Window
            {
                Title = caption,
                SizeToContent = SizeToContent.WidthAndHeight,
                WindowStartupLocation = WindowStartupLocation.CenterScreen,
                ResizeMode = ResizeMode.NoResize,
                ShowInTaskbar = false,
                MinWidth = 320,
                MaxWidth = 480
            };

            // Create a grid to hold the message and buttons with proper spacing
            var grid = new System.Windows.Controls.Grid { Margin = new Thickness(20) };
            // The Auto rows size to their content, and the middle row is a fixed 20-unit gap
            // between the text and the buttons.
            grid.RowDefinitions.Add(new System.Windows.Controls.RowDefinition { Height = System.Windows.GridLength.Auto }); // Message text
            grid.RowDefinitions.Add(new System.Windows.Controls.RowDefinition { Height = new System.Windows.GridLength(20) }); // Spacing
            grid.RowDefinitions.Add(new System.Windows.Controls.RowDefinition { Height = System.Windows.GridLength.Auto }); // Buttons

            // Add the message text with word wrapping
            var messageText = new System.Windows.Controls.TextBlock
            {
                Text = messageBoxText,
                TextWrapping = TextWrapping.Wrap,
                MaxWidth = 400
            };
            // Row 0 holds the message. Its MaxWidth of 400 fits inside the window's MaxWidth of
            // 480 after the 20-unit grid margin on each side.
            System.Windows.Controls.Grid.SetRow(messageText, 0);
            grid.Children.Add(messageText);

            // Create a stack panel for the buttons
            var buttonPanel = new StackPanel
            {
                Orientation = System.Windows.Controls.Orientation.Horizontal,
                HorizontalAlignment = HorizontalAlignment.Right
            };
            // The buttons go in row 2 so the spacer row separates them from the message.
            System.Windows.Controls.Grid.SetRow(buttonPanel, 2);

            // Create confirm button with standard blue
            var primaryColor = ColorConverter.ConvertFromString("#003399");
            // IsDefault makes the Enter key trigger this button.
            var confirmButton = new System.Windows.Controls.Button
            {
                Content = confirmButtonText,
                MinWidth = 100,
                Margin = new Thickness(0, 0, 8, 0),
                Padding = new Thickness(12, 6, 12, 6),
                Foreground = new SolidColorBrush((Color)primaryColor),
                IsDefault = true
            };

            // Blue gradient background
            var confirmButtonBackground = new LinearGradientBrush();
            // With start (0,0) and end (0,1) in relative coordinates, the gradient runs top to
            // bottom and goes from lightest at the top to darkest at the bottom.
            confirmButtonBackground.StartPoint = new System.Windows.Point(0, 0);
            confirmButtonBackground.EndPoint = new System.Windows.Point(0, 1);
            confirmButtonBackground.GradientStops.Add(new GradientStop((Color)ColorConverter.ConvertFromString("#D2E4FF"), 0.0));
            confirmButtonBackground.GradientStops.Add(new GradientStop((Color)ColorConverter.ConvertFromString("#BED5FF"), 0.5));
            confirmButtonBackground.GradientStops.Add(new GradientStop((Color)ColorConverter.ConvertFromString("#AAC6FF"), 1.0));

            confirmButton.Background = confirmButtonBackground;

            // Setting DialogResult closes the modal window, and ShowDialog then returns true.
            confirmButton.Click += (s, args) => { customDialog.DialogResult = true; };
            buttonPanel.Children.Add(confirmButton);

            // Create cancel button
            var cancelButton = new System.Windows.Controls.Button
            {
                Content = "Cancel",
                MinWidth = 75,
                Padding = new Thickness(12, 6, 12, 6),
                IsCancel = true
            };
            // IsCancel makes Escape close the window without setting DialogResult, so it reads as
            // a refusal.
            buttonPanel.Children.Add(cancelButton);

            grid.Children.Add(buttonPanel);

            customDialog.Content = grid;

            // Confirm gives true. Cancel, Escape or closing the window leaves DialogResult unset,
            // and ShowDialog then returns false.
            return customDialog.ShowDialog().Value;
        }
    }
}
