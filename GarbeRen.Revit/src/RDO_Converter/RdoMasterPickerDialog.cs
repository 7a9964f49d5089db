/*
 * Collects where a converted master model is saved and whether it is also published to an ACC
 * folder. The constructor builds the whole layout in code. Browse_Click fills the path box from a
 * save dialog, and PickFolder_Click opens the hubs browser to set CloudFolder, but only when a
 * sign-in token exists. Ok_Click validates the inputs before it copies them into MasterPath and
 * SaveToCloud and sets DialogResult, so callers should read those two only after ShowDialog
 * returns true.
 */
using System.IO;
using System.Windows;
using System.Windows.Controls;
using TextBox = System.Windows.Controls.TextBox;
using System.Windows.Interop;
using GarbeRen.Revit.AutoDesk_Platform_Services.Models;
using Microsoft.Win32;

namespace GarbeRen.Revit.RDO_Converter
{
    /// <summary>
    /// Asks where the converted master model is saved, and whether (and to which ACC folder) it is
    /// also published.
    /// </summary>
    public class RdoMasterPickerDialog : Window
    {
        private readonly TextBox _pathBox;
        private readonly CheckBox _cloudCheck;
        private readonly TextBlock _cloudFolderText;

        /// <summary>The local .rvt path the master is saved to; set on OK.</summary>
        public string MasterPath { get; private set; }

        /// <summary>True when the master is also published to CloudFolder.</summary>
        public bool SaveToCloud { get; private set; }

        /// <summary>The ACC folder picked for publishing; null when none was picked.</summary>
        public APSFolder CloudFolder { get; private set; }

        /// <summary>
        /// A null suggestedPath shows an empty path box, which Ok_Click then rejects until a path
        /// is entered.
        /// </summary>
        public RdoMasterPickerDialog(string suggestedPath)
        {
            Logger.LogDebug($"RdoMasterPickerDialog.RdoMasterPickerDialog");
            Title = "GarbeRen - Master Model";
            Width = 600.0;
            SizeToContent = SizeToContent.Height;
            WindowStartupLocation = WindowStartupLocation.CenterScreen;
            ResizeMode = ResizeMode.NoResize;

            StackPanel root = new StackPanel { Margin = new Thickness(12.0) };
            root.Children.Add(new TextBlock { Text = "Save the converted master model as:", FontWeight = FontWeights.SemiBold });

            DockPanel pathRow = new DockPanel { Margin = new Thickness(0, 4, 0, 8) };
            Button browseBtn = new Button { Content = "Browse...", Width = 80.0, Margin = new Thickness(6, 0, 0, 0) };
            browseBtn.Click += Browse_Click;
            // The browse button is docked right and added before the text box, so the text box, as
            // the last DockPanel child, fills the remaining width.
            DockPanel.SetDock(browseBtn, Dock.Right);
            pathRow.Children.Add(browseBtn);
            _pathBox = new TextBox { Text = suggestedPath ?? "" };
            pathRow.Children.Add(_pathBox);
            root.Children.Add(pathRow);

            // The checkbox can be ticked without a folder; Ok_Click blocks that combination.
            _cloudCheck = new CheckBox { Content = "Also publish the master to ACC" };
            root.Children.Add(_cloudCheck);
            DockPanel cloudRow = new DockPanel { Margin = new Thickness(18, 4, 0, 8) };
            Button folderBtn = new Button { Content = "Folder...", Width = 80.0, Margin = new Thickness(6, 0, 0, 0) };
            folderBtn.Click += PickFolder_Click;
            DockPanel.SetDock(folderBtn, Dock.Right);
            cloudRow.Children.Add(folderBtn);
            _cloudFolderText = new TextBlock { Text = "(no folder)", VerticalAlignment = VerticalAlignment.Center };
            cloudRow.Children.Add(_cloudFolderText);
            root.Children.Add(cloudRow);

            StackPanel buttons = new StackPanel { Orientation = Orientation.Horizontal, HorizontalAlignment = HorizontalAlignment.Right };
            Button okBtn = new Button { Content = "OK", Width = 80.0, IsDefault = true };
            okBtn.Click += Ok_Click;
            Button cancelBtn = new Button { Content = "Cancel", Width = 80.0, Margin = new Thickness(6, 0, 0, 0), IsCancel = true };
            // IsCancel also maps Escape to this button, and setting DialogResult to false closes
            // the modal window.
            cancelBtn.Click += (s, e) => DialogResult = false;
            buttons.Children.Add(okBtn);
            buttons.Children.Add(cancelBtn);
            root.Children.Add(buttons);

            Content = root;
        }

        private void Browse_Click(object sender, RoutedEventArgs e)
        {
            var dlg = new SaveFileDialog { Filter = "Revit project (*.rvt)|*.rvt", DefaultExt = ".rvt", OverwritePrompt = true };
            if (!string.IsNullOrEmpty(_pathBox.Text))
            {
                // The current text is split into a file name and a folder. The folder is used only
                // if it exists, so "C:\Missing\M.rvt" still prefills "M.rvt".
                dlg.FileName = Path.GetFileName(_pathBox.Text);
                string dir = Path.GetDirectoryName(_pathBox.Text);
                if (Directory.Exists(dir)) dlg.InitialDirectory = dir;
            }
            // ShowDialog returns a nullable bool; anything but true counts as cancel and leaves
            // the text unchanged.
            if (dlg.ShowDialog(this) == true) _pathBox.Text = dlg.FileName;
        }

        private void PickFolder_Click(object sender, RoutedEventArgs e)
        {
            if (AutoDesk_Platform_Services.TokenHandler.CurrentToken == null)
            {
                MessageBox.Show("You must be signed in to ACC to pick a cloud folder.", "GarbeRen - RDO Converter", MessageBoxButton.OK, MessageBoxImage.Warning);
                return;
            }
            var vm = new ViewModels.HubsBrowserViewModel(false);
            var browser = new Views.HubsBrowser(vm);
            // Setting the owner through the window handles keeps the browser modal over this
            // dialog.
            new WindowInteropHelper(browser).Owner = new WindowInteropHelper(this).Handle;
            // A successful pick also ticks the checkbox. Unticking it later keeps CloudFolder set,
            // but SaveToCloud becomes false on OK.
            if (browser.ShowDialog() == true && vm.SelFolder != null)
            {
                CloudFolder = vm.SelFolder;
                _cloudFolderText.Text = CloudFolder.Name;
                _cloudCheck.IsChecked = true;
            }
        }

        /// <summary>
        /// Accepted when the path is a .rvt file in an existing folder and, when publishing, an ACC
        /// folder has been picked.
        /// </summary>
        private void Ok_Click(object sender, RoutedEventArgs e)
        {
            string path = _pathBox.Text.Trim();
            // A bare name such as "Master.rvt" has an empty directory part, so it is rejected; a
            // full folder path is required.
            string dir = string.IsNullOrEmpty(path) ? null : Path.GetDirectoryName(path);
            // The extension check ignores case, so "Master.RVT" passes.
            if (!path.EndsWith(".rvt", System.StringComparison.OrdinalIgnoreCase) || string.IsNullOrEmpty(dir) || !Directory.Exists(dir))
            {
                MessageBox.Show("Enter a .rvt file in an existing folder.", "GarbeRen - RDO Converter", MessageBoxButton.OK, MessageBoxImage.Information);
                return;
            }
            if (_cloudCheck.IsChecked == true && CloudFolder == null)
            {
                MessageBox.Show("Pick the ACC folder to publish to.", "GarbeRen - RDO Converter", MessageBoxButton.OK, MessageBoxImage.Information);
                return;
            }
            // These two outputs are written only here, after both checks pass, so a cancelled
            // dialog leaves them at their defaults.
            MasterPath = path;
            SaveToCloud = _cloudCheck.IsChecked == true;
            // Setting DialogResult to true closes the modal window and makes ShowDialog return
            // true.
            DialogResult = true;
        }
    }
}
