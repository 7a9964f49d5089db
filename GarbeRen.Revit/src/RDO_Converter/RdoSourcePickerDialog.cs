/*
 * A modal dialog that lets the user build an ordered list of Revit sources, then copies that list
 * into three result properties when OK is pressed. Each ListBoxItem's Tag marks what kind of
 * source it is: a string Tag is a local file path and an RdoCloudSourceItem Tag is a cloud model.
 * The constructor seeds the list with the current and open documents, and the button handlers add,
 * remove or reorder items directly in _listBox. Ok_Click walks the items from top to bottom, sorts
 * them by Tag type and closes the dialog only if at least one source was found. Callers should
 * read the Selected* properties after ShowDialog returns true.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Interop;
using Microsoft.Win32;
using Grid = System.Windows.Controls.Grid;

namespace GarbeRen.Revit.RDO_Converter
{
    /// <summary>
    /// WPF picker for selecting one or more source .rvt files to merge together
    /// before running RDO conversion, in a user-defined order.
    ///
    /// The open-in-memory document (if any) is shown first, followed by the
    /// other already-open documents. Additional files are added via a
    /// file-open dialog, cloud models via the hubs browser.
    /// </summary>
    public class RdoSourcePickerDialog : Window
    {
        /// <summary>
        /// Holds the only working copy of the user's choices until Ok_Click copies them into the
        /// result properties; the order of items here becomes the output order.
        /// </summary>
        private readonly ListBox _listBox;
        private readonly string _activeDocPath;
        /// <summary>
        /// Never null after construction, because a null argument is replaced with an empty list.
        /// </summary>
        private readonly List<string>? _openDocPaths;


        /// <summary>
        /// Holds only the file paths, with no "(current)" or "(open)" suffix, and is filled only by
        /// Ok_Click.
        /// </summary>
        public List<string> SelectedSourcePaths { get; }

        /// <summary>
        /// Cloud model entries selected in the dialog, in the order they appear
        /// in the listbox, kept as a separate typed list rather than dumped into
        /// <see cref="SelectedSourcePaths"/> so the model identifiers stay available.
        /// </summary>
        internal List<RdoCloudSourceItem> SelectedCloudSources { get; }

        /// <summary>
        /// Mixed-order list of every added source (file path or cloud model)
        /// in the order the user arranged them in the listbox.
        /// </summary>
        internal List<(string? filePath, RdoCloudSourceItem? cloudSource)> SelectedSourcesInOrder { get; }

        /// <summary>
        /// Initialises the dialog, optionally pre-populating the source list with the
        /// open-in-memory document path followed by any other already-open document paths
        /// (in provided order). Closed files can still be added via the Add File button.
        /// </summary>
        public RdoSourcePickerDialog(string? activeDocPath, List<string>? openDocPaths = null)
        {
            Logger.LogDebug($"RdoSourcePickerDialog.RdoSourcePickerDialog");
            // The three result lists start empty, so a caller that reads them after Cancel gets
            // empty lists rather than null.
            SelectedSourcePaths = new List<string>();
            SelectedCloudSources = new List<RdoCloudSourceItem>();
            SelectedSourcesInOrder = new List<(string? filePath, RdoCloudSourceItem? cloudSource)>();
            _activeDocPath = activeDocPath;
            _openDocPaths = openDocPaths ?? new List<string>();

            Title = "GarbeRen - Select Source Files";
            Width = 600.0;
            Height = 360.0;
            MinHeight = 260.0;
            WindowStartupLocation = WindowStartupLocation.CenterScreen;
            ResizeMode = ResizeMode.CanResize;

            Grid root = new Grid();
            root.Margin = new Thickness(12.0);
            // The rows are, in order: the heading, the list box, the action buttons and the
            // OK/Cancel buttons. The star-sized list row takes whatever height the auto-sized rows
            // leave over.
            root.RowDefinitions.Add(new RowDefinition{ Height = GridLength.Auto });
            root.RowDefinitions.Add(new RowDefinition{ Height = new GridLength(1.0, GridUnitType.Star) });
            root.RowDefinitions.Add(new RowDefinition{ Height = GridLength.Auto });
            root.RowDefinitions.Add(new RowDefinition{ Height = GridLength.Auto });

            TextBlock label = new TextBlock();
            label.Text = "Source .rvt files to convert (in order):";
            label.FontWeight = FontWeights.SemiBold;
            label.Margin = new Thickness(0.0, 0.0, 0.0, 6.0);
            Grid.SetRow(label, 0);
            root.Children.Add(label);

            _listBox = new ListBox();
            _listBox.SelectionMode = SelectionMode.Single;
            _listBox.Margin = new Thickness(0.0, 0.0, 0.0, 6.0);
            ScrollViewer.SetHorizontalScrollBarVisibility(_listBox, ScrollBarVisibility.Auto);
            Grid.SetRow(_listBox, 1);
            root.Children.Add(_listBox);

            // Seed the open-in-memory document first (shown at top)
            if (((!string.IsNullOrEmpty(activeDocPath)) && File.Exists(activeDocPath)))
            {
                // The active document is added only if its path exists on disk. The suffix goes
                // into Content only; Tag keeps the raw path, so Ok_Click returns the path without
                // the suffix.
                _listBox.Items.Add(new ListBoxItem
                {
                    Content = Path.GetFileName(activeDocPath) + "  (current)",
                    Tag = activeDocPath,
                    ToolTip = activeDocPath
                });
            }
            // Seed all other already-open documents
            foreach (string openPath in _openDocPaths)
            {
                // Each open path is added as given. Its string Tag makes IsAlreadyAdded and
                // Ok_Click treat it as a file source.
                _listBox.Items.Add(new ListBoxItem
                {
                    Content = Path.GetFileName(openPath) + "  (open)",
                    Tag = openPath,
                    ToolTip = openPath
                });
            }

            StackPanel actionsRow = new StackPanel();
            actionsRow.Orientation = Orientation.Horizontal;
            actionsRow.Margin = new Thickness(0.0, 0.0, 0.0, 10.0);
            Grid.SetRow(actionsRow, 2);
            Button addBtn = new Button();
            addBtn.Content = "Add File…";
            addBtn.Width = 90.0;
            addBtn.Margin = new Thickness(0.0, 0.0, 6.0, 0.0);

            addBtn.Click += new RoutedEventHandler(AddFile_Click);
            actionsRow.Children.Add(addBtn);
            Button addCloudBtn = new Button();
            addCloudBtn.Content = "Add Cloud Model…";
            addCloudBtn.Width = 130.0;
            addCloudBtn.Margin = new Thickness(0.0, 0.0, 6.0, 0.0);
            // Whether a token exists is checked once, at construction. AddCloudModel_Click checks
            // it again on each click.
            addCloudBtn.IsEnabled = (AutoDesk_Platform_Services.TokenHandler.CurrentToken != null);

            addCloudBtn.Click += new RoutedEventHandler(AddCloudModel_Click);
            actionsRow.Children.Add(addCloudBtn);

            Button removeBtn = new Button();
            removeBtn.Content = "Remove";
            removeBtn.Width = 80.0;
            removeBtn.Margin = new Thickness(0.0, 0.0, 6.0, 0.0);

            removeBtn.Click += new RoutedEventHandler(Remove_Click);
            actionsRow.Children.Add(removeBtn);
            Button upBtn = new Button();
            upBtn.Content = "Move Up";
            upBtn.Width = 80.0;
            upBtn.Margin = new Thickness(0.0, 0.0, 6.0, 0.0);

            upBtn.Click += new RoutedEventHandler(MoveUp_Click);
            actionsRow.Children.Add(upBtn);
            Button downBtn = new Button();
            downBtn.Content = "Move Down";
            downBtn.Width = 90.0;

            downBtn.Click += new RoutedEventHandler(MoveDown_Click);
            actionsRow.Children.Add(downBtn);
            root.Children.Add(actionsRow);

            StackPanel okRow = new StackPanel();
            okRow.Orientation = Orientation.Horizontal;
            okRow.HorizontalAlignment = HorizontalAlignment.Right;
            Grid.SetRow(okRow, 3);
            Button okBtn = new Button();
            okBtn.Content = "OK";
            okBtn.Width = 80.0;
            okBtn.Margin = new Thickness(0.0, 0.0, 8.0, 0.0);
            // With IsDefault set, pressing Enter triggers Ok_Click, which still applies its
            // empty-list check.
            okBtn.IsDefault = true;

            okBtn.Click += new RoutedEventHandler(Ok_Click);
            okRow.Children.Add(okBtn);
            Button cancelBtn = new Button();
            cancelBtn.Content = "Cancel";
            cancelBtn.Width = 80.0;
            // With IsCancel set, pressing Escape triggers this button.
            cancelBtn.IsCancel = true;

            cancelBtn.Click += new RoutedEventHandler((object s, RoutedEventArgs args) =>
            {
                // Setting DialogResult to false makes ShowDialog return false; callers should then
                // ignore the result lists.
                DialogResult = new bool?(false);
                Close();
            });
            okRow.Children.Add(cancelBtn);
            root.Children.Add(okRow);

            this.Content = root;
        }
        private void AddFile_Click(object? sender, RoutedEventArgs? e)
        {
            Logger.LogDebug($"RdoSourcePickerDialog.AddFile_Click");
            OpenFileDialog openDlg = new OpenFileDialog();
            openDlg.Title = "Select Source Revit File";
            openDlg.Filter = "Revit Files (*.rvt)|*.rvt";
            openDlg.CheckFileExists = true;
            // Multiselect lets several .rvt files be added in one pass. CheckFileExists rejects
            // paths that do not exist.
            openDlg.Multiselect = true;

            bool? result = openDlg.ShowDialog();
            // A cancelled dialog returns false and leaves the list unchanged.
            if (result == false)
                return;
            string[] fileNames = openDlg.FileNames;
            for (int i = 0; i < fileNames.Length; i++)
            {
                string newPath = fileNames[i];
                // Paths are compared without regard to case, so C:\A.rvt and c:\a.rvt count as the
                // same file. A file picked again is skipped, not moved.
                if (this.IsAlreadyAdded(newPath))
                    continue;
                ListBoxItem item = new ListBoxItem();
                item.Content = Path.GetFileName(newPath);
                item.Tag = newPath;
                item.ToolTip = newPath;
                _listBox.Items.Add(item);
            }
        }

        private void AddCloudModel_Click(object? sender, RoutedEventArgs? e)
        {
            Logger.LogDebug($"RdoSourcePickerDialog.AddCloudModel_Click");
            // The token is checked again here because the button state was fixed when the dialog
            // was built.
            if (AutoDesk_Platform_Services.TokenHandler.CurrentToken == null)
            {
                MessageBox.Show("You must be signed in to ACC to pick a cloud model.", "GarbeRen - RDO Converter", MessageBoxButton.OK, MessageBoxImage.Warning);
                return;
            }

            // The browser is limited to Revit cloud models, so the user can only select items of
            // that type.
            ViewModels.HubsBrowserViewModel vm = new ViewModels.HubsBrowserViewModel(isShowItem: true);
            vm.FilterItemType = AutoDesk_Platform_Services.Models.APSFileType.Revit_CloudModel;
            Views.HubsBrowser browser = new Views.HubsBrowser(vm);

            // Giving the browser this dialog's window handle as its owner keeps it on top of this
            // dialog while it is open.
            WindowInteropHelper hbrOwner = new WindowInteropHelper(browser);
            hbrOwner.Owner = new WindowInteropHelper(this).Handle;

            bool? result = browser.ShowDialog();
            // Returns on cancel or when nothing is selected. A selection that is not an
            // APSRevitCloudModel is dropped by the cast check below.
            if (result == false || vm.SelItem == null)
                return;
            AutoDesk_Platform_Services.Models.APSRevitCloudModel cloudModel = vm.SelItem as AutoDesk_Platform_Services.Models.APSRevitCloudModel;
            if (cloudModel == null)
                return;
            RdoCloudSourceItem srcData = new RdoCloudSourceItem { DisplayName = cloudModel.NameWithoutExtension, ProjectGuid = cloudModel.ProjectGuid, ModelGuid = cloudModel.ModelGuid, ProjectId = cloudModel.ProjectId, FolderId = cloudModel.FolderId };

            // Duplicates are found by ModelGuid without regard to case. File items have string
            // Tags, so the cast gives null and they are skipped.
            foreach (object obj in _listBox.Items)
            {
                ListBoxItem item = (ListBoxItem)obj;
                RdoCloudSourceItem srctag = item.Tag as RdoCloudSourceItem;
                if (srctag != null && string.Equals(srctag.ModelGuid, srcData.ModelGuid, StringComparison.OrdinalIgnoreCase))
                    return;
            }
            ListBoxItem newItem = new ListBoxItem();
            newItem.Content = cloudModel.NameWithoutExtension + "  [ACC]";
            newItem.Tag = srcData;
            newItem.ToolTip = "ACC cloud model - Project: " + cloudModel.ProjectId;

            _listBox.Items.Add(newItem);
        }

        private bool IsAlreadyAdded(string path)
        {
            Logger.LogDebug($"RdoSourcePickerDialog.IsAlreadyAdded");
            foreach (object item in _listBox.Items)
            {
                // For cloud items the cast gives null, so the comparison with a non-null path is
                // false and only file entries can match.
                object tag = ((ListBoxItem)item).Tag as string;
                if (string.Equals((string)tag, path, StringComparison.OrdinalIgnoreCase))
                    return true;
            }
            return false;
        }

        private void Remove_Click(object? sender, RoutedEventArgs? e)
        {
            Logger.LogDebug($"RdoSourcePickerDialog.Remove_Click");
            // Single selection mode means SelectedItem is the one highlighted entry; with nothing
            // selected the handler does nothing.
            ListBoxItem selected = _listBox.SelectedItem as ListBoxItem;
            if (selected == null)
                return;
            _listBox.Items.Remove(selected);
        }

        private void MoveUp_Click(object? sender, RoutedEventArgs? e)
        {
            Logger.LogDebug($"RdoSourcePickerDialog.MoveUp_Click");
            // An index of -1 (no selection) or 0 (already at the top) leaves the list unchanged.
            int idx = _listBox.SelectedIndex;
            if (idx <= 0)
                return;
            // The item is removed and then reinserted one place higher. Selecting it again lets
            // repeated clicks keep moving the same entry; for example, [A,B,C] with B at index 1
            // becomes [B,A,C] with B selected at index 0.
            object item = _listBox.Items[idx];
            _listBox.Items.RemoveAt(idx);
            _listBox.Items.Insert(checked(idx - 1), item);
            _listBox.SelectedIndex = checked(idx - 1);
        }

        private void MoveDown_Click(object? sender, RoutedEventArgs? e)
        {
            Logger.LogDebug($"RdoSourcePickerDialog.MoveDown_Click");
            int idx = _listBox.SelectedIndex;
            // Returns when nothing is selected or the item is already last. For example, with 3
            // items the last index is 2, so only indexes 0 and 1 can move down.
            if ((idx < 0) || (idx >= checked(_listBox.Items.Count - 1)))
                return;
            object item = _listBox.Items[idx];
            _listBox.Items.RemoveAt(idx);
            _listBox.Items.Insert(checked(idx + 1), item);
            _listBox.SelectedIndex = checked(idx + 1);
        }

        private void Ok_Click(object? sender, RoutedEventArgs? e)
        {
            Logger.LogDebug($"RdoSourcePickerDialog.Ok_Click");
            // The lists are cleared first so that pressing OK again, after the empty-list warning,
            // does not add entries twice.
            SelectedSourcePaths.Clear();
            SelectedCloudSources.Clear();
            SelectedSourcesInOrder.Clear();
            foreach (object item in _listBox.Items)
            {
                ListBoxItem listBoxItem = (ListBoxItem)item;
                // The string Tag is tried first. An item whose Tag is neither a non-empty string
                // nor a cloud source goes into none of the lists.
                string path = listBoxItem.Tag as string;
                if (!string.IsNullOrEmpty(path))
                {
                    SelectedSourcePaths.Add(path);
                    // Each entry in the mixed list fills exactly one side of the tuple, which
                    // keeps files and cloud models in the order they were arranged.
                    SelectedSourcesInOrder.Add((path, null));
                    continue;
                }
                RdoCloudSourceItem srcdata = listBoxItem.Tag as RdoCloudSourceItem;
                if (srcdata != null)
                {
                    SelectedCloudSources.Add(srcdata);
                    SelectedSourcesInOrder.Add((null, srcdata));
                }
            }
            // The dialog stays open until at least one file or cloud source has been added.
            if (SelectedSourcePaths.Count == 0 && SelectedCloudSources.Count == 0)
            {
                MessageBox.Show("Please add at least one source file.", "GarbeRen - RDO Converter", MessageBoxButton.OK, MessageBoxImage.Information);
                return;
            }
            // Setting DialogResult to true makes ShowDialog return true, which tells the caller
            // the result lists are filled.
            DialogResult = new bool?(true);
            Close();
        }
    }
}
